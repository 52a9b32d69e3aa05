Option Strict On
Option Explicit On

Namespace Components.DropDownMenu

    ''' <summary>
    ''' Describes a drop-down menu row by row. Each action may carry its own handler; the executor
    ''' made by CreateCommandExecutor runs that handler for a chosen command id, or hands the id to
    ''' the fallback when the action has none.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODropDownMenuBuilder

        ''' <summary>
        ''' The top-level rows, kept in the order they were added. AddSubMenu reads a child
        ''' builder's root directly.
        ''' </summary>
        Private ReadOnly _root As DRAVOLIODropDownMenuNode = DRAVOLIODropDownMenuNode.Root()
        ''' <summary>
        ''' Keys ignore case, so "Save" and "save" share one slot, and the first handler stored for
        ''' an id wins.
        ''' </summary>
        Private ReadOnly _handlers As New Dictionary(Of String, Action)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
        End Sub

        Public Shared Function Create() As DRAVOLIODropDownMenuBuilder
            Return New DRAVOLIODropDownMenuBuilder()
        End Function

        Public Shared Function [Default]() As DRAVOLIODropDownMenuBuilder
            Return New DRAVOLIODropDownMenuBuilder()
        End Function

        Public Function AddAction(text As String,
                                  commandId As String,
                                  Optional handler As Action = Nothing,
                                  Optional enabled As Boolean = True,
                                  Optional shortcutText As String = "",
                                  Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default) As DRAVOLIODropDownMenuBuilder
            ' The node trims the command id, and AddNode registers the handler under that trimmed
            ' id.
            Return AddNode(DRAVOLIODropDownMenuNode.Action(text, commandId, False, enabled, shortcutText, handler, intent))
        End Function

        Public Function AddCheckedAction(text As String,
                                         commandId As String,
                                         handler As Action,
                                         isChecked As Boolean,
                                         Optional enabled As Boolean = True,
                                         Optional shortcutText As String = "") As DRAVOLIODropDownMenuBuilder
            ' The checked state is fixed when the row is added. The handler is required by the
            ' signature but may still be Nothing.
            Return AddNode(DRAVOLIODropDownMenuNode.Action(text, commandId, isChecked, enabled, shortcutText, handler, DRAVOLIODropDownMenuItemIntent.Default))
        End Function

        Public Function AddDangerAction(text As String,
                                        commandId As String,
                                        Optional handler As Action = Nothing,
                                        Optional enabled As Boolean = True,
                                        Optional shortcutText As String = "") As DRAVOLIODropDownMenuBuilder
            Return AddNode(DRAVOLIODropDownMenuNode.Action(text, commandId, False, enabled, shortcutText, handler, DRAVOLIODropDownMenuItemIntent.Danger))
        End Function

        Public Function AddSeparator() As DRAVOLIODropDownMenuBuilder
            ' Separators skip AddNode because they have no id or handler.
            _root.Children.Add(DRAVOLIODropDownMenuNode.Separator())
            Return Me
        End Function

        ''' <summary>
        ''' configure fills the submenu at once, on a builder of its own whose handlers join this
        ''' builder's executor.
        ''' </summary>
        Public Function AddSubMenu(text As String,
                                   configure As Action(Of DRAVOLIODropDownMenuBuilder),
                                   Optional enabled As Boolean = True) As DRAVOLIODropDownMenuBuilder
            ' The child builder serves only as a scratch collector: its rows are moved into the
            ' submenu node, and its handlers are merged here.
            Dim child As New DRAVOLIODropDownMenuBuilder()
            ' A Nothing configure gives an empty submenu.
            If configure IsNot Nothing Then configure(child)
            Dim node = DRAVOLIODropDownMenuNode.SubMenu(text, enabled)
            node.Children.AddRange(child._root.Children)
            _root.Children.Add(node)
            ' Ids already known here keep their handler. Example: if the parent added "open" with
            ' handler A before the submenu added "open" with B, A runs for both rows.
            For Each pair In child._handlers
                If Not _handlers.ContainsKey(pair.Key) Then _handlers(pair.Key) = pair.Value
            Next
            Return Me
        End Function

        Public Function Build() As DRAVOLIODropDownMenuModel
            ' The model gets its own top-level list, so rows added to this builder after Build do
            ' not appear in it. The nodes themselves are shared.
            Dim root = DRAVOLIODropDownMenuNode.Root()
            root.Children.AddRange(_root.Children)
            Return New DRAVOLIODropDownMenuModel(root)
        End Function

        ''' <summary>
        ''' The returned action runs the handler added for a command id (the first one wins when an
        ''' id repeats), else passes the id to fallback. Blank ids do nothing.
        ''' </summary>
        Friend Function CreateCommandExecutor(fallback As Action(Of String)) As Action(Of String)
            ' The executor works on a snapshot, so handlers added after this call are never seen
            ' by it.
            Dim handlers As New Dictionary(Of String, Action)(_handlers, StringComparer.OrdinalIgnoreCase)
            Return Sub(commandId As String)
                       ' Nothing and whitespace-only ids count as blank. Trimming matches the
                       ' trimming done on node ids, so " open " finds "open".
                       Dim id = If(commandId, String.Empty).Trim()
                       If id.Length = 0 Then Return
                       Dim handler As Action = Nothing
                       If handlers.TryGetValue(id, handler) AndAlso handler IsNot Nothing Then
                           handler()
                       ElseIf fallback IsNot Nothing Then
                           ' The fallback receives the trimmed id.
                           fallback(id)
                       End If
                   End Sub
        End Function

        Private Function AddNode(node As DRAVOLIODropDownMenuNode) As DRAVOLIODropDownMenuBuilder
            _root.Children.Add(node)
            ' Rows with a blank id or no handler are still shown, but choosing one only reaches
            ' the fallback. A repeated id keeps its first handler.
            If node.CommandId.Length > 0 AndAlso node.Handler IsNot Nothing AndAlso Not _handlers.ContainsKey(node.CommandId) Then
                _handlers(node.CommandId) = node.Handler
            End If
            Return Me
        End Function

    End Class

End Namespace
