' Builds the progress bar theme recipe, mostly from fixed values: the metrics are literal sizes,
' the track and fill colors are parsed from hex strings, and only the text colors come from the
' foundation. Create delegates the fills to CreateFill, which takes no foundation and can
' therefore be called on its own.
Namespace Theming
Friend NotInheritable Class DRAVOLIOSignatureProgressThemeRecipeFactory
    Private Sub New()
    End Sub

    Friend Shared Function Create(foundation As IMASThemeFoundation) As ProgressThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        ' Only TextColors is checked because no other part of the foundation is read here; if it
        ' is Nothing, InvalidOperationException is thrown.
        Dim textColors As IMASTextColorTheme = foundation.TextColors

        If textColors Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        ' Three literal sizes passed positionally; they do not depend on the foundation.
        Dim metricsTheme As New DRAVOLIOProgressMetricsTheme(
            22.0F,
            10.0F,
            24.0F
        )

        ' SKColor.Parse reads each string's own alpha, but WithAlpha then replaces it, so the two
        ' track colors end up with alpha 58 and 88 out of 255.
        Dim trackTheme As New DRAVOLIOProgressTrackTheme(
            SkiaSharp.SKColor.Parse("#FFA6B2BF").WithAlpha(58),
            SkiaSharp.SKColor.Parse("#FF76889C").WithAlpha(88)
        )

        ' The fills are the same for every foundation because CreateFill reads nothing from it.
        Dim fillTheme As DRAVOLIOProgressFillTheme = CreateFill()

        ' Both text colors pass through without blending.
        Dim textTheme As New DRAVOLIOProgressTextTheme(
            textColors.PrimaryText,
            textColors.SecondaryText
        )

        Return New ProgressThemeRecipe(
            metricsTheme,
            trackTheme,
            fillTheme,
            textTheme
        )
    End Function

    ''' <summary>The fills of the four states; ThemeColorSeed's status seeds come from them.</summary>
    Friend Shared Function CreateFill() As DRAVOLIOProgressFillTheme
        ' Every fill stop is forced to alpha 255, fully opaque. Each state has three stops, and
        ' the four states must keep the order normal, success, warning, error that
        ' DRAVOLIOProgressFillTheme receives.
        Dim normalFill As New ProgressFillStateTheme(
            SkiaSharp.SKColor.Parse("#FF7CB1FF").WithAlpha(255),
            SkiaSharp.SKColor.Parse("#FF5490EF").WithAlpha(255),
            SkiaSharp.SKColor.Parse("#FF427EDB").WithAlpha(255)
        )

        Dim successFill As New ProgressFillStateTheme(
            SkiaSharp.SKColor.Parse("#FF7AD4A0").WithAlpha(255),
            SkiaSharp.SKColor.Parse("#FF54B884").WithAlpha(255),
            SkiaSharp.SKColor.Parse("#FF3C9C6C").WithAlpha(255)
        )

        Dim warningFill As New ProgressFillStateTheme(
            SkiaSharp.SKColor.Parse("#FFFFCE6E").WithAlpha(255),
            SkiaSharp.SKColor.Parse("#FFF3B048").WithAlpha(255),
            SkiaSharp.SKColor.Parse("#FFE09230").WithAlpha(255)
        )

        Dim errorFill As New ProgressFillStateTheme(
            SkiaSharp.SKColor.Parse("#FFFF9494").WithAlpha(255),
            SkiaSharp.SKColor.Parse("#FFEF6C6C").WithAlpha(255),
            SkiaSharp.SKColor.Parse("#FFD64E4E").WithAlpha(255)
        )

        Return New DRAVOLIOProgressFillTheme(
            normalFill,
            successFill,
            warningFill,
            errorFill
        )
    End Function
End Class
End Namespace
