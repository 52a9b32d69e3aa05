' Stateless normalization helpers for the image viewer. They clamp caption text, rotation, zoom
' and export quality into fixed ranges, map the export format enum to a SkiaSharp encoder format,
' and expose fixed capability flags.
Namespace Components
Friend NotInheritable Class DRAVOLIOImageViewerVisualPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Blank input takes the fallback, which is not trimmed; either result is cut to its first 220
    ''' characters, and a Nothing fallback gives an empty string.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String, fallback As String) As String
        Dim normalized As String = If(value, String.Empty).Trim()
        If normalized.Length = 0 Then
            normalized = If(fallback, String.Empty)
        End If
        If normalized.Length > 220 Then
            normalized = normalized.Substring(0, 220)
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Wraps into 0–359, then snaps to the nearest quarter turn with halves rounded away from zero.
    ''' For example, -450 becomes 270, 45 becomes 90, and 315 rounds to 360, which the second Mod
    ''' turns into 0.
    ''' </summary>
    Friend Shared Function NormalizeRotation(degrees As Integer) As Integer
        Dim normalized As Integer = degrees Mod 360
        If normalized < 0 Then
            normalized += 360
        End If
        normalized = CInt(Math.Round(normalized / 90.0R, MidpointRounding.AwayFromZero)) * 90
        normalized = normalized Mod 360
        If normalized < 0 Then
            normalized += 360
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' A NaN or infinite zoom becomes 1 before clamping. The lower bound is at least 0.02, and the
    ''' upper bound is at most 8 but never below the lower bound; with minimum 0.1 and maximum 20, a
    ''' value of 12 yields 8.
    ''' </summary>
    Friend Shared Function NormalizeZoom(value As Single, minimum As Single, maximum As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            value = 1.0F
        End If
        Dim safeMinimum As Single = Math.Max(0.02F, minimum)
        Dim safeMaximum As Single = Math.Max(safeMinimum, Math.Min(maximum, 8.0F))
        Return Math.Max(safeMinimum, Math.Min(safeMaximum, value))
    End Function

    ''' <summary>
    ''' Quality is kept in 1–100, so 0 gives 1 and 150 gives 100.
    ''' </summary>
    Friend Shared Function NormalizeExportQuality(value As Integer) As Integer
        If value < 1 Then
            Return 1
        End If

        If value > 100 Then
            Return 100
        End If

        Return value
    End Function

    ''' <summary>
    ''' Any format other than Jpeg or Webp, including values the enum does not declare, encodes as
    ''' Png.
    ''' </summary>
    Friend Shared Function MapExportFormat(value As DRAVOLIOImageExportFormat) As SkiaSharp.SKEncodedImageFormat
        Select Case value
            Case DRAVOLIOImageExportFormat.Jpeg
                Return SkiaSharp.SKEncodedImageFormat.Jpeg
            Case DRAVOLIOImageExportFormat.Webp
                Return SkiaSharp.SKEncodedImageFormat.Webp
            Case Else
                Return SkiaSharp.SKEncodedImageFormat.Png
        End Select
    End Function

    Friend Shared Function ResolveRightToLeft() As Boolean
        Return Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
    End Function

    ''' <summary>
    ''' These flags and the two functions below return a constant True regardless of any state.
    ''' </summary>
    Friend Shared ReadOnly Property HasDedicatedImageSurface As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasDRAVOLIOOwnedSurfaceMaterials As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoParallelImageServicePath As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoRunnerOrBackgroundJobPath As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function

    Friend Shared Function HasPremiumDashboardComposition() As Boolean
        Return True
    End Function
End Class
End Namespace
