' Shared rules that turn raw group-box inputs into usable values: title text, surface and border
' enum choices, padding, title lift and rectangles. From these it derives the header height and
' the content rectangle for layout. Each Normalize method written here maps null, NaN, infinite or
' unlisted enum values to a defined in-range result. ResolveContentBounds applies NormalizePadding
' to every edge and takes a header height such as the one ResolveHeaderHeight returns, and
' ResolveHeaderHeight itself depends on NormalizeTitle. The constant-True properties at the end
' are read by DRAVOLIOGroupBoxReadinessManifest.CreateCurrent.
Imports SkiaSharp
Imports Privarex.UI.Rendering

Namespace Controls
Friend NotInheritable Class DRAVOLIOGroupBoxSurfacePolicy
    ''' <summary>
    ''' Private and empty, so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null becomes empty, then the text is trimmed, then cut to at most 96 characters. For
    ''' example, "  Settings  " becomes "Settings". Trimming comes before the cut, so a cut title
    ''' can still end in a space.
    ''' </summary>
    Friend Shared Function NormalizeTitle(ByVal value As String) As String
        Dim title = If(value, String.Empty).Trim()
        If title.Length > 96 Then title = title.Substring(0, 96)
        Return title
    End Function

    ''' <summary>
    ''' Render-time titles follow the same null, trim and 96-character rules as NormalizeTitle.
    ''' </summary>
    Friend Shared Function ResolveRenderTitle(ByVal value As String) As String
        Return NormalizeTitle(value)
    End Function

    Friend Shared Function NormalizeSurfaceMaterial(ByVal value As String) As String
        Return DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
    End Function

    ''' <summary>
    ''' Any value outside the three listed members, such as an out-of-range integer cast to the
    ''' enum, falls back to Acrylic.
    ''' </summary>
    Friend Shared Function NormalizeSurfaceSource(ByVal value As DRAVOLIOGroupBoxSurfaceSource) As DRAVOLIOGroupBoxSurfaceSource
        Select Case value
            Case DRAVOLIOGroupBoxSurfaceSource.Acrylic,
                 DRAVOLIOGroupBoxSurfaceSource.Plain,
                 DRAVOLIOGroupBoxSurfaceSource.TransparentFrame
                Return value
            Case Else
                Return DRAVOLIOGroupBoxSurfaceSource.Acrylic
        End Select
    End Function

    ''' <summary>
    ''' Only AcrylicSurface is kept as is; every other value, including undefined ones, becomes
    ''' ListSurface.
    ''' </summary>
    Friend Shared Function NormalizeBorderRecipe(ByVal value As DRAVOLIOGroupBoxBorderRecipe) As DRAVOLIOGroupBoxBorderRecipe
        Select Case value
            Case DRAVOLIOGroupBoxBorderRecipe.AcrylicSurface
                Return DRAVOLIOGroupBoxBorderRecipe.AcrylicSurface
            Case Else
                Return DRAVOLIOGroupBoxBorderRecipe.ListSurface
        End Select
    End Function

    ''' <summary>
    ''' Level1 through Level6 pass through unchanged; any other value becomes Level5.
    ''' </summary>
    Friend Shared Function NormalizeBorderStrength(ByVal value As DRAVOLIOGroupBoxBorderStrength) As DRAVOLIOGroupBoxBorderStrength
        Select Case value
            Case DRAVOLIOGroupBoxBorderStrength.Level1,
                 DRAVOLIOGroupBoxBorderStrength.Level2,
                 DRAVOLIOGroupBoxBorderStrength.Level3,
                 DRAVOLIOGroupBoxBorderStrength.Level4,
                 DRAVOLIOGroupBoxBorderStrength.Level5,
                 DRAVOLIOGroupBoxBorderStrength.Level6
                Return value
            Case Else
                Return DRAVOLIOGroupBoxBorderStrength.Level5
        End Select
    End Function

    ''' <summary>
    ''' Clamps padding to the range 0 to 96. The first check runs before the upper cap, so positive
    ''' infinity gives 0, not 96.
    ''' </summary>
    Friend Shared Function NormalizePadding(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0F Then Return 0F
        If value > 96F Then Return 96F
        Return value
    End Function

    ''' <summary>
    ''' NaN or infinity gives the default 0.38 instead of a bound. Finite values are clamped to 0 to
    ''' 1, so -0.2 becomes 0 and 1.5 becomes 1.
    ''' </summary>
    Friend Shared Function NormalizeTitleLift(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.38F
        If value < 0F Then Return 0F
        If value > 1F Then Return 1F
        Return value
    End Function

    ''' <summary>
    ''' Any non-finite edge gives Empty. Edges are reordered, so Left 50 and Right 10 become a
    ''' rectangle from 10 to 50. A rectangle with zero width or height also gives Empty.
    ''' </summary>
    Friend Shared Function NormalizeRelativeBounds(ByVal value As SKRect) As SKRect
        If Single.IsNaN(value.Left) _
            OrElse Single.IsNaN(value.Top) _
            OrElse Single.IsNaN(value.Right) _
            OrElse Single.IsNaN(value.Bottom) _
            OrElse Single.IsInfinity(value.Left) _
            OrElse Single.IsInfinity(value.Top) _
            OrElse Single.IsInfinity(value.Right) _
            OrElse Single.IsInfinity(value.Bottom) Then
            Return SKRect.Empty
        End If

        Dim left = Math.Min(value.Left, value.Right)
        Dim top = Math.Min(value.Top, value.Bottom)
        Dim right = Math.Max(value.Left, value.Right)
        Dim bottom = Math.Max(value.Top, value.Bottom)
        If right <= left OrElse bottom <= top Then Return SKRect.Empty
        Return New SKRect(left, top, right, bottom)
    End Function

    ''' <summary>
    ''' The result is 34 or 0. The reserve flag forces 34 even for a blank title, and a
    ''' whitespace-only title counts as empty because NormalizeTitle trims it.
    ''' </summary>
    Friend Shared Function ResolveHeaderHeight(ByVal title As String, ByVal reserveHeaderWhenEmpty As Boolean) As Single
        If reserveHeaderWhenEmpty Then Return 34F
        Return If(NormalizeTitle(title).Length = 0, 0F, 34F)
    End Function

    ''' <summary>
    ''' A negative header height is treated as 0, and each padding is clamped by NormalizePadding.
    ''' Example: bounds (0,0,200,100), header 34 and padding 8 on each side give (8,42,192,92),
    ''' which is 184 wide and 50 high. Empty is returned when either the outer or the inner size is
    ''' 1 or less.
    ''' </summary>
    Friend Shared Function ResolveContentBounds(ByVal bounds As SKRect,
                                                ByVal headerHeight As Single,
                                                ByVal paddingLeft As Single,
                                                ByVal paddingTop As Single,
                                                ByVal paddingRight As Single,
                                                ByVal paddingBottom As Single) As SKRect
        If bounds.Width <= 1F OrElse bounds.Height <= 1F Then Return SKRect.Empty
        Dim contentBounds = New SKRect(
            bounds.Left + NormalizePadding(paddingLeft),
            bounds.Top + Math.Max(0F, headerHeight) + NormalizePadding(paddingTop),
            bounds.Right - NormalizePadding(paddingRight),
            bounds.Bottom - NormalizePadding(paddingBottom))
        If contentBounds.Width <= 1F OrElse contentBounds.Height <= 1F Then Return SKRect.Empty
        Return contentBounds
    End Function

    ''' <summary>
    ''' These five properties return constant True. The readiness manifest copies them, so making
    ''' any one of them False makes IsReady False.
    ''' </summary>
    Friend Shared ReadOnly Property HasSurfaceMaterialRoute As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasChildSlotPolicy As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasTitlePlatePolicy As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoNativeGroupBoxWrapper As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoParallelSurfaceRoute As Boolean
        Get
            Return True
        End Get
    End Property
End Class
End Namespace
