' Holds one window placement: bounds, window state and profile kind, defaulting to an empty
' rectangle, Normal and Standard. HasBounds is true only for positive width and height, so an
' empty or inverted rectangle counts as missing.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Application

    Friend NotInheritable Class DRAVOLIOWindowPresentationState

        Friend Sub New()
            Bounds = Rectangle.Empty
            WindowState = FormWindowState.Normal
            ProfileKind = DRAVOLIOWindowPresentationProfileKind.Standard
        End Sub

        Friend Property Bounds As Rectangle
        Friend Property WindowState As FormWindowState
        Friend Property ProfileKind As DRAVOLIOWindowPresentationProfileKind

        Friend ReadOnly Property HasBounds As Boolean
            Get
                Return Bounds.Width > 0 AndAlso Bounds.Height > 0
            End Get
        End Property

    End Class

End Namespace
