' Turns a message box request into a panel shell spec, setting the title, header icon, close
' button and fixed padding, so the measure engine and the shell use the same header geometry. It
' also maps message kinds to header icon kinds.
Option Strict On
Option Explicit On

Imports Privarex.UI.Components
Imports Privarex.UI.Icons
Imports SkiaSharp

Namespace Rendering
    Friend NotInheritable Class MessageBoxShellAdapter
        Private Sub New()
        End Sub

        Friend Shared Function CreateSpec(panelRectPx As SKRect, request As MessageBoxRequest, state As MessageBoxInteractionState) As DRAVOLIOPanelShellSpec
            If request Is Nothing Then request = New MessageBoxRequest()
            ' A missing state falls back to no hover or press on the close button.
            If state Is Nothing Then state = New MessageBoxInteractionState()

            ' The header icon is shown only when the kind's underlying value is not zero. Even
            ' then, an icon kind is still resolved.
            Dim showHeaderIcon As Boolean = request.Kind <> 0

            Dim options As DRAVOLIOPanelShellDialogOptions = DRAVOLIOPanelShellDialogOptions.MessageBox(If(request.Title, String.Empty))
            options.IconKind = ResolveHeaderIconKind(request.Kind)
            options.ShowIcon = showHeaderIcon
            options.ShowCloseButton = request.AllowCloseButton
            ' Padding is fixed in dip, so every message box gets the same content inset.
            options.PaddingLeftDip = 22.0F
            options.PaddingTopDip = 12.0F
            options.PaddingRightDip = 22.0F
            options.PaddingBottomDip = 14.0F

            Return DRAVOLIOPanelShellDialogHost.CreateSpec(panelRectPx, options, state.CloseHover, state.ClosePressed)
        End Function

        ''' <summary>
        ''' Error maps to Failure. None, and any value not listed, maps to Info.
        ''' </summary>
        Friend Shared Function ResolveHeaderIconKind(kind As MessageBoxKind) As DRAVOLIOIconKind
            Select Case kind
                Case MessageBoxKind.Success
                    Return DRAVOLIOIconKind.Success
                Case MessageBoxKind.Warning
                    Return DRAVOLIOIconKind.Warning
                Case MessageBoxKind.Error
                    Return DRAVOLIOIconKind.Failure
                Case MessageBoxKind.Question
                    Return DRAVOLIOIconKind.Question
                Case MessageBoxKind.Security
                    Return DRAVOLIOIconKind.Security
                Case MessageBoxKind.Delete
                    Return DRAVOLIOIconKind.Delete
                Case MessageBoxKind.None
                    Return DRAVOLIOIconKind.Info
                Case Else
                    Return DRAVOLIOIconKind.Info
            End Select
        End Function
    End Class
End Namespace
