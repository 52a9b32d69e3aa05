' Describes the buttons of an application panel's command bar and holds the bar's layout metrics.
' Each DRAVOLIOApplicationPanelAction carries a button's text, command id, intent, personality,
' flags and an optional callback that receives a DRAVOLIOApplicationPanelResult.
' DRAVOLIOApplicationPanelShellCommandBar keeps these actions in an ordered list and fills it
' through its Add methods, which all build actions through DRAVOLIOApplicationPanelAction.Create.
' The close-on-click flag fixed at construction is applied to every added action unless the caller
' passes an explicit value.
Imports Privarex.UI.Components
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Application
    Friend NotInheritable Class DRAVOLIOApplicationPanelAction
        ''' <summary>
        ''' Text and CommandId start as empty strings rather than Nothing, and the two-argument
        ''' constructor keeps that rule by coalescing null arguments.
        ''' </summary>
        Friend Property Text As String = String.Empty
        Friend Property CommandId As String = String.Empty
        Friend Property Intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default
        Friend Property Personality As DRAVOLIOButtonPersonality = DRAVOLIOButtonPersonality.DRAVOLIO
        Friend Property Enabled As Boolean = True
        Friend Property Visible As Boolean = True
        Friend Property IsDefaultButton As Boolean = False
        Friend Property CloseOnClick As Boolean = True
        ''' <summary>
        ''' Callback has no default and neither Create nor AddButton assigns it, so it stays Nothing
        ''' until a caller sets it.
        ''' </summary>
        Friend Property Callback As Action(Of DRAVOLIOApplicationPanelResult)

        Friend Sub New()
        End Sub

        Friend Sub New(text As String, commandId As String)
            ' If(x, String.Empty) turns Nothing into an empty string, so New("OK", Nothing) gives
            ' Text "OK" and CommandId "".
            Me.Text = If(text, String.Empty)
            Me.CommandId = If(commandId, String.Empty)
        End Sub

        Friend Shared Function Create(text As String, commandId As String, Optional intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default, Optional closeOnClick As Boolean = True) As DRAVOLIOApplicationPanelAction
            ' Only Intent and CloseOnClick are set here, so Personality, Enabled, Visible and
            ' IsDefaultButton keep their property defaults.
            Return New DRAVOLIOApplicationPanelAction(text, commandId) With {
                .Intent = intent,
                .CloseOnClick = closeOnClick
            }
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOApplicationPanelShellCommandBar
        ''' <summary>
        ''' Actions stay in the order they were added, and a repeated CommandId is not rejected.
        ''' </summary>
        Private ReadOnly _actions As New List(Of DRAVOLIOApplicationPanelAction)
        ''' <summary>
        ''' This flag is set once in the constructor and is used by every Add overload that takes no
        ''' closeOnClick argument.
        ''' </summary>
        Private ReadOnly _defaultCloseOnClick As Boolean

        Friend Sub New(visible As Boolean, defaultCloseOnClick As Boolean, alignment As DRAVOLIOApplicationPanelShellAlignment, heightPx As Single, buttonWidthPx As Single, buttonHeightPx As Single, buttonGapPx As Single, edgeInsetPx As Single, contentGapPx As Single)
            ' The constructor stores the metrics exactly as given, while ConfigureActionMetrics
            ' first runs each length through SanitizeLength.
            Me.Visible = visible
            _defaultCloseOnClick = defaultCloseOnClick
            Me.Alignment = alignment
            Me.HeightPx = heightPx
            Me.ButtonWidthPx = buttonWidthPx
            Me.ButtonHeightPx = buttonHeightPx
            Me.ButtonGapPx = buttonGapPx
            Me.EdgeInsetPx = edgeInsetPx
            Me.ContentGapPx = contentGapPx
        End Sub

        Friend Property Visible As Boolean
        Friend Property Alignment As DRAVOLIOApplicationPanelShellAlignment
        Friend Property HeightPx As Single
        Friend Property ButtonWidthPx As Single
        Friend Property ButtonHeightPx As Single
        Friend Property ButtonGapPx As Single
        Friend Property EdgeInsetPx As Single
        Friend Property ContentGapPx As Single

        Friend ReadOnly Property Actions As IList(Of DRAVOLIOApplicationPanelAction)
            Get
                ' This returns the live list itself, so callers can add or remove entries
                ' directly, skipping AddButton and the bar's default close flag.
                Return _actions
            End Get
        End Property

        ''' <summary>
        ''' EdgeInsetPx, Visible and Alignment are left unchanged by this method.
        ''' </summary>
        Friend Sub ConfigureActionMetrics(sectionHeightPx As Single, buttonWidthPx As Single, buttonHeightPx As Single, buttonGapPx As Single, contentGapPx As Single)
            Me.HeightPx = SafeNonNegative(sectionHeightPx)
            Me.ButtonWidthPx = SafeNonNegative(buttonWidthPx)
            Me.ButtonHeightPx = SafeNonNegative(buttonHeightPx)
            Me.ButtonGapPx = SafeNonNegative(buttonGapPx)
            Me.ContentGapPx = SafeNonNegative(contentGapPx)
        End Sub

        Friend Function AddButton(text As String, commandId As String, Optional intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default) As DRAVOLIOApplicationPanelAction
            ' Example: on a bar built with defaultCloseOnClick False, AddButton("Cancel",
            ' "cancel") yields CloseOnClick False, even though Create's own default would be True.
            Return AddButton(text, commandId, intent, _defaultCloseOnClick)
        End Function

        ''' <summary>
        ''' This is the only overload that takes an explicit closeOnClick, and every other Add
        ''' method routes through it.
        ''' </summary>
        Friend Function AddButton(text As String, commandId As String, intent As DRAVOLIOButtonIntent, closeOnClick As Boolean) As DRAVOLIOApplicationPanelAction
            Dim action = DRAVOLIOApplicationPanelAction.Create(text, commandId, intent, closeOnClick)
            _actions.Add(action)
            Return action
        End Function

        Friend Function AddPrimary(text As String, commandId As String) As DRAVOLIOApplicationPanelAction
            Return AddButton(text, commandId, DRAVOLIOButtonIntent.Primary, _defaultCloseOnClick)
        End Function

        Friend Function AddSecondary(text As String, commandId As String) As DRAVOLIOApplicationPanelAction
            ' A secondary button is given the Subtle intent.
            Return AddButton(text, commandId, DRAVOLIOButtonIntent.Subtle, _defaultCloseOnClick)
        End Function

        Friend Function AddDanger(text As String, commandId As String) As DRAVOLIOApplicationPanelAction
            Return AddButton(text, commandId, DRAVOLIOButtonIntent.Danger, _defaultCloseOnClick)
        End Function

        Friend Sub Clear()
            ' Only the actions are removed; the layout metrics and the default close flag stay as
            ' they were.
            _actions.Clear()
        End Sub

        Private Shared Function SafeNonNegative(value As Single) As Single
            Return DRAVOLIOIntrinsicControlSizeMetrics.SanitizeLength(value)
        End Function
    End Class
End Namespace
