Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Application
''' <summary>
''' Everything a panel shell float needs: size limits within the available area, shell chrome,
''' input policy, the body builder and the optional toolbar and footer command bars. Toolbar buttons
''' keep the panel open by default; footer buttons close it.
''' </summary>
Friend NotInheritable Class DRAVOLIOApplicationPanelShellOptions
    Friend Property Name As String
    Friend Property AvailableBoundsPx As SKRect = SKRect.Empty
    Friend Property ShellOptions As DRAVOLIOPanelShellDialogOptions

    ''' <summary>
    ''' Ratios of the available area; 0 selects the builder's default.
    ''' </summary>
    Friend Property WidthRatio As Single
    Friend Property HeightRatio As Single
    Friend Property MinWidthPx As Single
    Friend Property MaxWidthPx As Single
    Friend Property MinHeightPx As Single
    Friend Property MaxHeightPx As Single
    Friend Property VisualPadPx As Single
    Friend Property TopVisualPadPx As Single

    Friend Property AcceptsTextInput As Boolean
    Friend Property CloseOnEscape As Boolean = True
    Friend Property CloseOnOutsidePointer As Boolean
    Friend Property SwallowOutsidePointer As Boolean = True

    Friend ReadOnly Property Content As New DRAVOLIOApplicationPanelShellContentSection()
    Friend ReadOnly Property Toolbar As New DRAVOLIOApplicationPanelShellCommandBar(False, False, DRAVOLIOApplicationPanelShellAlignment.Start, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F)
    Friend ReadOnly Property Footer As New DRAVOLIOApplicationPanelShellCommandBar(True, True, DRAVOLIOApplicationPanelShellAlignment.End, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F)

    ''' <summary>
    ''' Builds the body; receives the content host and the body size (logical, origin 0,0).
    ''' </summary>
    Friend Property ContentBuilder As Action(Of DRAVOLIOPanelShellContentHost, SKRect)
    Friend Property Completed As Action(Of DRAVOLIOApplicationPanelResult)
    Friend Property UserState As Object
End Class
End Namespace
