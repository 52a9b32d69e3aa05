Option Strict On
Option Explicit On

Namespace Components.DropDownMenu

    ''' <summary>
    ''' One row of a drop-down menu: an action (optionally checked), a submenu with children, a
    ''' separator, or the invisible root that holds the top level.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODropDownMenuNode

        Friend ReadOnly Property Kind As DRAVOLIODropDownMenuNodeKind
        Friend ReadOnly Property Text As String
        Friend ReadOnly Property CommandId As String
        Friend ReadOnly Property Enabled As Boolean
        Friend ReadOnly Property IsChecked As Boolean
        Friend ReadOnly Property ShortcutText As String
        Friend ReadOnly Property Intent As DRAVOLIODropDownMenuItemIntent
        Friend ReadOnly Property Handler As Action
        ''' <summary>
        ''' Only root and submenu nodes fill this list, and the builder adds to it after
        ''' construction. The property is read-only, but the list itself is not.
        ''' </summary>
        Friend ReadOnly Property Children As New List(Of DRAVOLIODropDownMenuNode)()

        ''' <summary>
        ''' The constructor is private, so nodes come only from the four factories below, each of
        ''' which fixes the kind.
        ''' </summary>
        Private Sub New(kind As DRAVOLIODropDownMenuNodeKind,
                        text As String,
                        commandId As String,
                        enabled As Boolean,
                        isChecked As Boolean,
                        shortcutText As String,
                        handler As Action,
                        intent As DRAVOLIODropDownMenuItemIntent)
            Me.Kind = kind
            ' Nothing becomes an empty string here and for the shortcut, so readers never see a
            ' null text.
            Me.Text = If(text, String.Empty)
            ' Trimmed so that " save " and "save" name the same command. Nothing becomes empty,
            ' which the builder treats as having no command.
            Me.CommandId = If(commandId, String.Empty).Trim()
            Me.Enabled = enabled
            Me.IsChecked = isChecked
            Me.ShortcutText = If(shortcutText, String.Empty)
            Me.Handler = handler
            Me.Intent = intent
        End Sub

        Friend Shared Function Root() As DRAVOLIODropDownMenuNode
            Return New DRAVOLIODropDownMenuNode(DRAVOLIODropDownMenuNodeKind.Root, String.Empty, String.Empty, True, False, String.Empty, Nothing, DRAVOLIODropDownMenuItemIntent.Default)
        End Function

        Friend Shared Function Action(text As String,
                                      commandId As String,
                                      isChecked As Boolean,
                                      enabled As Boolean,
                                      shortcutText As String,
                                      handler As Action,
                                      intent As DRAVOLIODropDownMenuItemIntent) As DRAVOLIODropDownMenuNode
            ' Action rows are the only kind that carry a command id, a handler, a checked state
            ' and an intent.
            Return New DRAVOLIODropDownMenuNode(DRAVOLIODropDownMenuNodeKind.ActionItem, text, commandId, enabled, isChecked, shortcutText, handler, intent)
        End Function

        Friend Shared Function SubMenu(text As String, enabled As Boolean) As DRAVOLIODropDownMenuNode
            ' A submenu has no command id, so it never enters the builder's handler table.
            Return New DRAVOLIODropDownMenuNode(DRAVOLIODropDownMenuNodeKind.SubMenu, text, String.Empty, enabled, False, String.Empty, Nothing, DRAVOLIODropDownMenuItemIntent.Default)
        End Function

        Friend Shared Function Separator() As DRAVOLIODropDownMenuNode
            ' Separators are disabled and have no text. The model's IsEmpty does not count them as
            ' choosable rows.
            Return New DRAVOLIODropDownMenuNode(DRAVOLIODropDownMenuNodeKind.Separator, String.Empty, String.Empty, False, False, String.Empty, Nothing, DRAVOLIODropDownMenuItemIntent.Default)
        End Function

    End Class

End Namespace
