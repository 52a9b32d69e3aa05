' Turns raw empty-state strings and a content rectangle into drawable pieces. Title and
' description are trimmed and replaced with fixed fallback sentences when blank. They are wrapped
' word by word against a paint's shaped width, up to a line limit, with an ellipsis on overflow,
' and are checked for right-to-left characters. BuildContentPlan takes title and description line
' counts, such as the Count of lists from BuildWrappedLines, and stacks an optional illustration
' and both text blocks centered in the content. The rectangles and line heights are packed into an
' immutable DRAVOLIOEmptyStateContentPlan, while colors come from the theme context with fixed
' fallbacks.
Imports System.Collections.Generic
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Controls
    ''' <summary>
    ''' Owns empty-state text fallback, line-limit, wrapping, RTL-aware text-box, and center-composition
    ''' decisions without creating a broader message/content system.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOEmptyStateContentPolicy
        ''' <summary>
        ''' Upper line limits exposed for callers; nothing in this class applies them itself, since
        ''' BuildWrappedLines takes its limit as a parameter.
        ''' </summary>
        Friend Const MaxTitleLines As Integer = 2
        Friend Const MaxDescriptionLines As Integer = 3

        ''' <summary>
        ''' Single ellipsis character appended to the last kept line when wrapping runs out of
        ''' lines.
        ''' </summary>
        Private Const EllipsisText As String = "…"

        ''' <summary>
        ''' Private constructor: the class only exposes Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Maps Nothing to an empty string and strips leading and trailing whitespace, so every
        ''' resolver after it works on a non-null string.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then
                value = String.Empty
            End If
            Return value.Trim()
        End Function

        ''' <summary>
        ''' Returns the trimmed title, or a fixed fallback sentence when the input is Nothing, empty
        ''' or whitespace only, so the result is never blank.
        ''' </summary>
        Friend Shared Function ResolveTitleText(value As String) As String
            Dim normalized As String = NormalizeText(value)
            If Not String.IsNullOrWhiteSpace(normalized) Then
                Return normalized
            End If

            Return "Nothing here yet"
        End Function

        ''' <summary>
        ''' Same rule as ResolveTitleText, with the description's own fallback sentence.
        ''' </summary>
        Friend Shared Function ResolveDescriptionText(value As String) As String
            Dim normalized As String = NormalizeText(value)
            If Not String.IsNullOrWhiteSpace(normalized) Then
                Return normalized
            End If

            Return "Content will appear here when it is available."
        End Function

        ''' <summary>
        ''' Returns the Search icon kind unconditionally; there is no input that could select
        ''' another illustration.
        ''' </summary>
        Friend Shared Function ResolveIllustrationKind() As DRAVOLIOIconKind
            Return DRAVOLIOIconKind.Search
        End Function

        ''' <summary>
        ''' Treats both texts as right-to-left when either one contains any code unit in
        ''' ContainsRtlText's ranges, so a single such character in the description also flips the
        ''' title.
        ''' </summary>
        Friend Shared Function ResolveTextIsRtl(titleText As String, descriptionText As String) As Boolean
            Return ContainsRtlText(titleText) OrElse ContainsRtlText(descriptionText)
        End Function

        ''' <summary>
        ''' Prefers the brand primary color, then the semantic Info color, then a fixed RGB
        ''' fallback; a context with neither theme falls through to the fallback.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return New SKColor(70, 128, 220)
        End Function

        ''' <summary>
        ''' Title and description keep fixed alphas of 245 and 210 whichever source supplies the
        ''' base color, so the description is always drawn more transparent than the title.
        ''' </summary>
        Friend Shared Function ResolveTitleColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(245)
            End If

            Return Color.Text.Primary.WithAlpha(245)
        End Function

        Friend Shared Function ResolveDescriptionColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(210)
            End If

            Return Color.Text.Secondary.WithAlpha(210)
        End Function

        ''' <summary>
        ''' Greedy word wrap: words join the current line while the shaped width of the candidate
        ''' stays within maxWidthPx, and a word that does not fit starts a new line. A word wider
        ''' than the limit on its own is still placed alone, because an empty current line accepts
        ''' anything. Returns an empty list when paint is Nothing, one empty line for blank text,
        ''' and never more lines than the limit.
        ''' </summary>
        Friend Shared Function BuildWrappedLines(text As String, paint As SKPaint, maxWidthPx As Single, maxLines As Integer) As List(Of String)
            Dim lines As New List(Of String)()
            If paint Is Nothing Then
                Return lines
            End If

            Dim safeText As String = ResolveSafeText(text)
            ' maxLines below 1 is treated as 1.
            Dim lineLimit As Integer = Math.Max(1, maxLines)
            Dim safeMaxWidth As Single
            ' NaN or infinite widths disable wrapping by using positive infinity, so all words
            ' join one line; finite widths are floored at 1 pixel.
            If Single.IsNaN(maxWidthPx) OrElse Single.IsInfinity(maxWidthPx) Then
                safeMaxWidth = Single.PositiveInfinity
            Else
                safeMaxWidth = Math.Max(1.0F, maxWidthPx)
            End If

            ' Blank input still yields one empty line, so callers always get at least one line to
            ' count.
            If String.IsNullOrWhiteSpace(safeText) Then
                lines.Add(String.Empty)
                Return lines
            End If

            ' Tabs are already spaces after ResolveSafeText; RemoveEmptyEntries collapses runs of
            ' spaces, so rebuilt lines use single spaces.
            Dim words() As String = safeText.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then
                lines.Add(safeText)
                Return lines
            End If

            Dim current As String = String.Empty
            Dim truncated As Boolean = False
            For Each word As String In words
                Dim candidate As String = If(String.IsNullOrEmpty(current), word, current & " " & word)
                ' Example with a limit of 2 and three words that each need their own line: word
                ' one becomes current; word two fails the test, so word one is added (count 1) and
                ' word two becomes current; word three fails, word two is added (count 2), the
                ' limit is hit and truncated is set, and word three is dropped.
                If DRAVOLIOTextLayoutMeasurementGateway.MeasureShapedWidth(candidate, paint) <= safeMaxWidth OrElse String.IsNullOrEmpty(current) Then
                    current = candidate
                    Continue For
                End If

                lines.Add(current)
                If lines.Count >= lineLimit Then
                    truncated = True
                    Exit For
                End If

                current = word
            Next

            ' The trailing partial line is added only while room remains; after truncation the
            ' count already equals the limit, so it is skipped.
            If lines.Count < lineLimit AndAlso Not String.IsNullOrEmpty(current) Then
                lines.Add(current)
            End If

            If lines.Count = 0 Then
                lines.Add(safeText)
            End If

            ' At the limit the last line is fitted to the width. After truncation it first gets
            ' the ellipsis appended, as with word two in the example above, and FitEllipsisShaped
            ' then shortens it if needed. Text that filled the limit exactly is only fitted, with
            ' no ellipsis added.
            If lines.Count >= lineLimit Then
                Dim finalIndex As Integer = lines.Count - 1
                lines(finalIndex) = EllipsizeToWidth(If(truncated, lines(finalIndex) & EllipsisText, lines(finalIndex)), paint, safeMaxWidth)
            End If

            Return lines
        End Function

        ''' <summary>
        ''' Stacks an optional 64 dp illustration, a 16 dp gap, 28 dp per title line, a 7 dp gap and
        ''' 22 dp per description line, scaled by the sanitized dpi and centered on content.MidY;
        ''' line counts below 1 count as 1. Example at dpi 1 with illustration, 2 title and 3
        ''' description lines: total 64+16+56+7+66 = 209, so with MidY 300 the illustration spans
        ''' 195.5–259.5, the title 275.5–331.5 and the description 338.5–404.5.
        ''' </summary>
        Friend Shared Function BuildContentPlan(content As SKRect, dpi As Single, showIllustration As Boolean, titleLineCount As Integer, descriptionLineCount As Integer) As DRAVOLIOEmptyStateContentPlan
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Dim titleLines As Integer = Math.Max(1, titleLineCount)
            Dim descriptionLines As Integer = Math.Max(1, descriptionLineCount)

            Dim illustrationSize As Single = If(showIllustration, 64.0F * safeDpi, 0.0F)
            Dim illustrationGap As Single = If(showIllustration, 16.0F * safeDpi, 0.0F)
            Dim titleStep As Single = 28.0F * safeDpi
            Dim descriptionStep As Single = 22.0F * safeDpi
            Dim textGap As Single = 7.0F * safeDpi

            Dim totalHeight As Single = illustrationSize + illustrationGap + titleStep * titleLines + textGap + descriptionStep * descriptionLines
            Dim y As Single = content.MidY - totalHeight / 2.0F
            Dim illustrationRect As SKRect = SKRect.Empty

            If showIllustration Then
                ' The illustration shrinks to the smaller content dimension, but totalHeight used
                ' the full 64 dp, so a shrunk illustration keeps the same starting y as an
                ' unshrunk one.
                Dim size As Single = Math.Min(64.0F * safeDpi, Math.Min(content.Width, content.Height))
                illustrationRect = New SKRect(content.MidX - size / 2.0F, y, content.MidX + size / 2.0F, y + size)
                y = illustrationRect.Bottom + 16.0F * safeDpi
            End If

            ' Both text rectangles share one column, capped at 420 dp and centered on
            ' content.MidX; narrower content uses its full width.
            Dim textWidth As Single = Math.Min(content.Width, 420.0F * safeDpi)
            Dim textLeft As Single = content.MidX - textWidth / 2.0F
            Dim textRight As Single = content.MidX + textWidth / 2.0F
            Dim titleRect As New SKRect(textLeft, y, textRight, y + titleStep * titleLines)
            Dim descriptionRect As New SKRect(textLeft, titleRect.Bottom + textGap, textRight, titleRect.Bottom + textGap + descriptionStep * descriptionLines)

            ' The per-line steps travel with the rectangles, so each wrapped line can be placed
            ' inside its rectangle.
            Return New DRAVOLIOEmptyStateContentPlan(illustrationRect, titleRect, descriptionRect, titleStep, descriptionStep, showIllustration)
        End Function

        ''' <summary>
        ''' These route queries return constant True and inspect no state.
        ''' </summary>
        Friend Shared Function HasNoActionSlotRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoSeparateIllustrationSystemRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasLoadingSkeletonHandoffBoundary() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Trims, then turns CR, LF and tab into spaces so the word splitter sees a single line; a
        ''' CRLF becomes two spaces, which the split collapses.
        ''' </summary>
        Private Shared Function ResolveSafeText(value As String) As String
            Dim normalized As String = NormalizeText(value)
            If String.IsNullOrEmpty(normalized) Then
                Return String.Empty
            End If

            Return normalized.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
        End Function

        ''' <summary>
        ''' Returns Nothing paint or empty strings unchanged; otherwise delegates shaping-aware
        ''' fitting to the measurement gateway.
        ''' </summary>
        Private Shared Function EllipsizeToWidth(value As String, paint As SKPaint, maxWidthPx As Single) As String
            If paint Is Nothing OrElse String.IsNullOrEmpty(value) Then
                Return value
            End If

            Return DRAVOLIOTextLayoutMeasurementGateway.FitEllipsisShaped(value, maxWidthPx, paint)
        End Function

        ''' <summary>
        ''' Scans UTF-16 code units and returns True at the first one inside any of three ranges;
        ''' the third range excludes its upper bound. Nothing or empty input returns False.
        ''' </summary>
        Private Shared Function ContainsRtlText(value As String) As Boolean
            If String.IsNullOrEmpty(value) Then
                Return False
            End If

            For Each c As Char In value
                Dim code As Integer = AscW(c)

                If code >= &H590 AndAlso code <= &H8FF Then
                    Return True
                End If

                If code >= &HFB1D AndAlso code <= &HFDFF Then
                    Return True
                End If

                If code >= &HFE70 AndAlso code < &HFEFF Then
                    Return True
                End If
            Next

            Return False
        End Function
    End Class

    ''' <summary>
    ''' Provides the resolved text/illustration geometry used by the empty-state painter.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOEmptyStateContentPlan
        ''' <summary>
        ''' Immutable snapshot built by BuildContentPlan; the illustration rectangle is SKRect.Empty
        ''' when HasIllustration is False.
        ''' </summary>
        Private ReadOnly _illustrationRect As SKRect
        Private ReadOnly _titleRect As SKRect
        Private ReadOnly _descriptionRect As SKRect
        Private ReadOnly _titleLineHeightPx As Single
        Private ReadOnly _descriptionLineHeightPx As Single
        Private ReadOnly _hasIllustration As Boolean

        Friend Sub New(illustrationRect As SKRect,
                       titleRect As SKRect,
                       descriptionRect As SKRect,
                       titleLineHeightPx As Single,
                       descriptionLineHeightPx As Single,
                       hasIllustration As Boolean)
            _illustrationRect = illustrationRect
            _titleRect = titleRect
            _descriptionRect = descriptionRect
            ' Line heights are floored at 1 pixel, so consumers never receive a zero or negative
            ' line height.
            _titleLineHeightPx = Math.Max(1.0F, titleLineHeightPx)
            _descriptionLineHeightPx = Math.Max(1.0F, descriptionLineHeightPx)
            _hasIllustration = hasIllustration
        End Sub

        Friend ReadOnly Property IllustrationRect As SKRect
            Get
                Return _illustrationRect
            End Get
        End Property

        Friend ReadOnly Property TitleRect As SKRect
            Get
                Return _titleRect
            End Get
        End Property

        Friend ReadOnly Property DescriptionRect As SKRect
            Get
                Return _descriptionRect
            End Get
        End Property

        Friend ReadOnly Property TitleLineHeightPx As Single
            Get
                Return _titleLineHeightPx
            End Get
        End Property

        Friend ReadOnly Property DescriptionLineHeightPx As Single
            Get
                Return _descriptionLineHeightPx
            End Get
        End Property

        Friend ReadOnly Property HasIllustration As Boolean
            Get
                Return _hasIllustration
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Immutable set of readiness flags, each fixed at construction and exposed through read-only
    ''' properties.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOEmptyStateReadinessManifest
        Private ReadOnly _Status As DRAVOLIOEmptyStateReadinessStatus
        Private ReadOnly _HasContentPolicy As Boolean
        Private ReadOnly _HasIllustrationPolicy As Boolean
        Private ReadOnly _HasWrappingPolicy As Boolean
        Private ReadOnly _HasRtlTextPolicy As Boolean
        Private ReadOnly _HasLoadingSkeletonHandoffBoundary As Boolean
        Private ReadOnly _ParallelEmptyStateRouteAbsent As Boolean

        Friend Sub New(status As DRAVOLIOEmptyStateReadinessStatus,
                       hasContentPolicy As Boolean,
                       hasIllustrationPolicy As Boolean,
                       hasWrappingPolicy As Boolean,
                       hasRtlTextPolicy As Boolean,
                       hasLoadingSkeletonHandoffBoundary As Boolean,
                       parallelEmptyStateRouteAbsent As Boolean)

            _Status = status
            _HasContentPolicy = hasContentPolicy
            _HasIllustrationPolicy = hasIllustrationPolicy
            _HasWrappingPolicy = hasWrappingPolicy
            _HasRtlTextPolicy = hasRtlTextPolicy
            _HasLoadingSkeletonHandoffBoundary = hasLoadingSkeletonHandoffBoundary
            _ParallelEmptyStateRouteAbsent = parallelEmptyStateRouteAbsent

        End Sub

        Friend ReadOnly Property Status As DRAVOLIOEmptyStateReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property HasContentPolicy As Boolean
            Get
                Return _HasContentPolicy
            End Get
        End Property

        Friend ReadOnly Property HasIllustrationPolicy As Boolean
            Get
                Return _HasIllustrationPolicy
            End Get
        End Property

        Friend ReadOnly Property HasWrappingPolicy As Boolean
            Get
                Return _HasWrappingPolicy
            End Get
        End Property

        Friend ReadOnly Property HasRtlTextPolicy As Boolean
            Get
                Return _HasRtlTextPolicy
            End Get
        End Property

        Friend ReadOnly Property HasLoadingSkeletonHandoffBoundary As Boolean
            Get
                Return _HasLoadingSkeletonHandoffBoundary
            End Get
        End Property

        Friend ReadOnly Property ParallelEmptyStateRouteAbsent As Boolean
            Get
                Return _ParallelEmptyStateRouteAbsent
            End Get
        End Property

        ''' <summary>
        ''' Builds the manifest with Ready status and all six flags True; nothing is measured or
        ''' checked to produce it.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOEmptyStateReadinessManifest
            Return New DRAVOLIOEmptyStateReadinessManifest(
                DRAVOLIOEmptyStateReadinessStatus.Ready,
                True,
                True,
                True,
                True,
                True,
                True)
        End Function
    End Class

End Namespace
