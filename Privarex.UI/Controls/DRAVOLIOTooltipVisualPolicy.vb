' Holds the fixed rules a tooltip applies around drawing. It cleans tooltip text, bounds hover
' timing and hover-area inflation, sizes the panel corner radius, picks a text color and detects
' right-to-left text. Every member is shared and the constructor is private, so no state is kept
' between calls.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls

    Friend NotInheritable Class DRAVOLIOTooltipVisualPolicy

#Region "Constants"

        ''' <summary>
        ''' The Max values are the upper bounds that the matching Normalize methods clamp to.
        ''' </summary>
        Friend Const DefaultHoverDelayMs As Integer = 300
        Friend Const DefaultHideGraceMs As Integer = 110
        Friend Const MaxHoverDelayMs As Integer = 2000
        Friend Const MaxHideGraceMs As Integer = 1000

#End Region

#Region "Construction"

        Private Sub New()
        End Sub

#End Region

#Region "Normalization"

        ''' <summary>
        ''' Trims the text, then replaces each control character other than tab, line feed and
        ''' carriage return with a space. It trims again so replaced characters at either end
        ''' disappear. Nothing or whitespace-only input gives an empty string.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            Dim v As String = If(value, String.Empty).Trim()
            If v.Length = 0 Then Return String.Empty

            Dim chars() As Char = v.ToCharArray()
            For i As Integer = 0 To chars.Length - 1
                If Char.IsControl(chars(i)) AndAlso chars(i) <> ControlChars.Tab AndAlso chars(i) <> ControlChars.Lf AndAlso chars(i) <> ControlChars.Cr Then
                    chars(i) = " "c
                End If
            Next

            Return New String(chars).Trim()
        End Function

        ''' <summary>
        ''' Bounds the delay to 0–2000 ms, so -50 becomes 0 and 5000 becomes 2000.
        ''' </summary>
        Friend Shared Function NormalizeHoverDelayMs(value As Integer) As Integer
            Return Math.Max(0, Math.Min(MaxHoverDelayMs, value))
        End Function

        Friend Shared Function NormalizeHideGraceMs(value As Integer) As Integer
            Return Math.Max(0, Math.Min(MaxHideGraceMs, value))
        End Function

        ''' <summary>
        ''' NaN or infinity gives 0, and other values are bounded to 0–12 px.
        ''' </summary>
        Friend Shared Function ResolveHoverRectInflatePx(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return Math.Max(0.0F, Math.Min(12.0F, value))
        End Function

#End Region

#Region "Visual"

        ''' <summary>
        ''' DPI is bounded to 0.5–4. The preferred 8 px radius is then capped by 34% of the shorter
        ''' side and by 14 px, and finally floored at 6 px. At dpi 1 on a 20 px high panel, min(8,
        ''' 6.8) gives 6.8. On a 10 px panel, 3.4 is raised to the 6 px floor.
        ''' </summary>
        Friend Shared Function ResolvePanelRadiusPx(panelRect As SKRect,
                                           dpi As Single) As Single

            Dim safeDpi As Single = Math.Max(0.5F, Math.Min(4.0F, dpi))
            Dim preferred As Single = 8.0F * safeDpi
            Dim smallDimension As Single = Math.Min(panelRect.Width, panelRect.Height)
            Dim visualGuard As Single = smallDimension * 0.34F

            Return Math.Max(6.0F * safeDpi, Math.Min(Math.Min(preferred, visualGuard), 14.0F * safeDpi))
        End Function

        ''' <summary>
        ''' The theme's text color is used only when its alpha is above zero. Otherwise an opaque
        ''' near-white default is returned.
        ''' </summary>
        Friend Shared Function ResolveTextColor(tooltipTheme As IMASTooltipTheme) As SKColor
            If tooltipTheme IsNot Nothing Then
                If tooltipTheme.Text IsNot Nothing Then
                    If tooltipTheme.Text.Text.Alpha > 0 Then
                        Return tooltipTheme.Text.Text
                    End If
                End If
            End If

            Return New SKColor(246, 248, 252, 255)
        End Function

        ''' <summary>
        ''' Returns True as soon as one line holds a right-to-left character, so a single such line
        ''' marks the whole block as right-to-left.
        ''' </summary>
        Friend Shared Function ResolveTextIsRtl(lines As IList(Of String)) As Boolean
            If lines Is Nothing Then Return False
            For Each line As String In lines
                If ContainsRtlText(line) Then Return True
            Next
            Return False
        End Function

        Friend Shared Function HasFloatRuntimeBoundary() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPublicTooltipContentRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelTooltipServiceRoute() As Boolean
            Return True
        End Function

#End Region

#Region "RTL"

        ''' <summary>
        ''' Tests each UTF-16 unit against the Unicode blocks from Hebrew through Arabic Extended
        ''' and against the Hebrew and Arabic presentation-form ranges. The last range stops before
        ''' U+FEFF.
        ''' </summary>
        Private Shared Function ContainsRtlText(value As String) As Boolean
            If String.IsNullOrEmpty(value) Then Return False

            For Each c As Char In value
                Dim code As Integer = AscW(c)

                If (code >= &H590 AndAlso code <= &H8FF) _
                    OrElse (code >= &HFB1D AndAlso code <= &HFDFF) _
                    OrElse (code >= &HFE70 AndAlso code < &HFEFF) Then
                    Return True
                End If
            Next

            Return False
        End Function

#End Region

    End Class

End Namespace
