Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' A completed click on the top bar's menu button, with the bar and button rectangles in
    ''' device pixels for anchoring the menu.
    ''' </summary>
    Friend NotInheritable Class TopBarMenuButtonClickEventArgs
        Inherits EventArgs

        Friend Sub New(barRectPx As SKRect, buttonRectPx As SKRect)
            Me.BarRectPx = barRectPx
            Me.ButtonRectPx = buttonRectPx
        End Sub

        Friend ReadOnly Property BarRectPx As SKRect
        Friend ReadOnly Property ButtonRectPx As SKRect
    End Class
End Namespace
