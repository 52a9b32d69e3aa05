' Maps raw panel shell inputs to usable values. Enum values outside their listed members fall back
' to a default, and non-finite or negative sizes fall back to a sentinel or a given fallback.
' Non-finite or inverted rectangles become empty, and blank keys take a fallback, all through
' shared functions that keep no state.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' Centralizes invalid-input handling for Panel Shell model values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellValueNormalizer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Sentinel returned by NormalizePaddingDip for invalid input; since every negative input
        ''' maps to it, -1 is the only negative value that function returns.
        ''' </summary>
        Friend Const ThemeDefaultPaddingDip As Single = -1.0F

        ''' <summary>
        ''' Any value outside Compact, Normal and Comfortable, such as an unlisted integer cast to
        ''' the enum, becomes Normal.
        ''' </summary>
        Friend Shared Function NormalizeDensity(value As DRAVOLIOPanelShellDensity) As DRAVOLIOPanelShellDensity
            Select Case value
                Case DRAVOLIOPanelShellDensity.Compact,
                     DRAVOLIOPanelShellDensity.Normal,
                     DRAVOLIOPanelShellDensity.Comfortable
                    Return value
                Case Else
                    Return DRAVOLIOPanelShellDensity.Normal
            End Select
        End Function

        ''' <summary>
        ''' None is a valid result here. Only values outside the six listed members become Normal,
        ''' so an unknown size turns the header on rather than hiding it.
        ''' </summary>
        Friend Shared Function NormalizeHeaderSize(value As DRAVOLIOPanelShellHeaderSize) As DRAVOLIOPanelShellHeaderSize
            Select Case value
                Case DRAVOLIOPanelShellHeaderSize.None,
                     DRAVOLIOPanelShellHeaderSize.Thin,
                     DRAVOLIOPanelShellHeaderSize.Compact,
                     DRAVOLIOPanelShellHeaderSize.Normal,
                     DRAVOLIOPanelShellHeaderSize.Comfortable,
                     DRAVOLIOPanelShellHeaderSize.Hero
                    Return value
                Case Else
                    Return DRAVOLIOPanelShellHeaderSize.Normal
            End Select
        End Function

        ''' <summary>
        ''' Unknown strengths fall back to ThemeDefault.
        ''' </summary>
        Friend Shared Function NormalizeStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellStrength
            Select Case value
                Case DRAVOLIOPanelShellStrength.ThemeDefault,
                     DRAVOLIOPanelShellStrength.Level1,
                     DRAVOLIOPanelShellStrength.Level2,
                     DRAVOLIOPanelShellStrength.Level3,
                     DRAVOLIOPanelShellStrength.Level4,
                     DRAVOLIOPanelShellStrength.Level5,
                     DRAVOLIOPanelShellStrength.Level6
                    Return value
                Case Else
                    Return DRAVOLIOPanelShellStrength.ThemeDefault
            End Select
        End Function

        ''' <summary>
        ''' NaN, infinity and every negative value map to -1, so an input of -5 returns -1, while 0
        ''' is kept as an explicit zero padding.
        ''' </summary>
        Friend Shared Function NormalizePaddingDip(value As Single) As Single
            If Single.IsNaN(value) OrElse
               Single.IsInfinity(value) Then
                Return ThemeDefaultPaddingDip
            End If

            If value < 0F Then
                Return ThemeDefaultPaddingDip
            End If

            Return value
        End Function

        ''' <summary>
        ''' The fallback is itself clamped, so a value of -3 with fallback -2 returns 0, and a NaN
        ''' value with fallback 8 returns 8.
        ''' </summary>
        Friend Shared Function NormalizeNonNegativeDip(value As Single,
                                                       fallbackDip As Single) As Single
            If Single.IsNaN(value) OrElse
               Single.IsInfinity(value) Then
                Return Math.Max(0F, fallbackDip)
            End If

            If value < 0F Then
                Return Math.Max(0F, fallbackDip)
            End If

            Return value
        End Function

        ''' <summary>
        ''' Non-finite edges, or a zero or negative width or height, give SKRect.Empty; for example,
        ''' Left = Right = 10 is empty. Callers can therefore rely on IsEmpty alone.
        ''' </summary>
        Friend Shared Function NormalizeBoundsPx(boundsPx As SKRect) As SKRect
            If Not IsFinite(boundsPx.Left) OrElse
               Not IsFinite(boundsPx.Top) OrElse
               Not IsFinite(boundsPx.Right) OrElse
               Not IsFinite(boundsPx.Bottom) Then

                Return SKRect.Empty
            End If

            If boundsPx.Right <= boundsPx.Left OrElse
               boundsPx.Bottom <= boundsPx.Top Then

                Return SKRect.Empty
            End If

            Return boundsPx
        End Function

        ''' <summary>
        ''' Null or whitespace-only input returns the fallback as given, or empty if the fallback is
        ''' null; anything else comes back trimmed, so " main " becomes "main".
        ''' </summary>
        Friend Shared Function NormalizeKey(value As String,
                                            fallback As String) As String
            Dim trimmed As String = If(value, String.Empty).Trim()
            If trimmed.Length = 0 Then Return If(fallback, String.Empty)
            Return trimmed
        End Function

        Private Shared Function IsFinite(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso
                   Not Single.IsInfinity(value)
        End Function

    End Class


End Namespace
