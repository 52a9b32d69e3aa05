' Bundles the canvas, image info and theme context handed to one render pass, and derives pixel
' size, bounds, DPI and theme from them. Every value is fixed at construction. The theme-related
' getters fall back to neutral results when no theme context was supplied, so callers can read
' them without null checks.
Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Application

    ''' <summary>
    ''' Host context rysowania: canvas + metadata, bez ingerencji w Canvas.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationRenderContext

        ''' <summary>
        ''' Any of the three fields may be Nothing; HasCanvas lets callers test for a canvas before
        ''' drawing.
        ''' </summary>
        Private ReadOnly _canvas As SKCanvas
        Private ReadOnly _info As SKImageInfo
        Private ReadOnly _ctx As DRAVOLIOThemeContext

        Friend Sub New(ByVal canvas As SKCanvas, ByVal info As SKImageInfo, ByVal ctx As DRAVOLIOThemeContext)
            Me._canvas = canvas
            Me._info = info
            Me._ctx = ctx
        End Sub

        Friend ReadOnly Property Canvas() As SKCanvas
            Get
                Return Me._canvas
            End Get
        End Property

        Friend ReadOnly Property ImageInfo() As SKImageInfo
            Get
                Return Me._info
            End Get
        End Property

        Friend ReadOnly Property WidthPx() As Integer
            Get
                Return Me._info.Width
            End Get
        End Property

        Friend ReadOnly Property HeightPx() As Integer
            Get
                Return Me._info.Height
            End Get
        End Property

        Friend ReadOnly Property BoundsPx() As SKRect
            Get
                ' Negative dimensions are clamped to zero, so a width of -5 and a height of 300
                ' give a rectangle from (0,0) to (0,300) rather than an inverted one.
                Return New SKRect(0F, 0F, Math.Max(0, Me._info.Width), Math.Max(0, Me._info.Height))
            End Get
        End Property

        Friend ReadOnly Property Dpi() As Single
            Get
                ' Without a theme context the scale falls back to 1, so logical units equal
                ' pixels.
                If Me._ctx Is Nothing Then
                    Return 1F
                End If

                Return Me._ctx.Dpi
            End Get
        End Property

        Friend ReadOnly Property Theme() As IMASAppTheme
            Get
                If Me._ctx Is Nothing Then
                    Return Nothing
                End If

                Return Me._ctx.Theme
            End Get
        End Property

        Friend ReadOnly Property ThemeId() As String
            Get
                ' Goes through Theme, so a missing context and a missing theme both yield an empty
                ' id.
                Dim currentTheme = Me.Theme
                If currentTheme Is Nothing Then
                    Return String.Empty
                End If

                Return currentTheme.Id
            End Get
        End Property

        Friend Function HasCanvas() As Boolean
            Return Me._canvas IsNot Nothing
        End Function

        Friend ReadOnly Property ThemeContext() As DRAVOLIOThemeContext
            Get
                Return Me._ctx
            End Get
        End Property

    End Class

End Namespace
