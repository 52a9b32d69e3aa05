' Shows a short validation message as wrapped text with an optional round state icon, and fades
' and slides the content into place whenever it changes. The Text, State and ShowIcon setters
' normalize input through the policy class, restart the reveal motion, request a size-affecting
' layout refresh and invalidate. Layout calls MeasureIntrinsicSize, which uses the same dip
' constants as Render: a 2/3 inset and a 20-dip icon slot. The motion runner's frame callbacks
' update _revealProgress, and Render reads it for alpha and vertical offset. The policy class
' holds the shared static rules for normalizing text and state, mapping state to color and icon,
' and wrapping to at most three lines.
Imports System.Text
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.TextInput
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports Privarex.UI.Controls.Governance

Namespace Controls

  ''' <summary>
  ''' Holds the message, its state, the icon flag and the reveal animation state. Render is a pure
  ''' reader of these fields, and only the setters, motion callbacks and Dispose write them.
  ''' </summary>
  Public NotInheritable Class DRAVOLIOValidationMessage
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once for the type when the class is first initialized, and shared by all instances.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOValidationMessage))
    Private _text As String = String.Empty
    Private _state As DRAVOLIOTextValidationState = DRAVOLIOTextValidationState.Information
    Private _showIcon As Boolean = True
    Private _revealMotionRunner As DRAVOLIOMotionTimelineRunner
    ''' <summary>
    ''' 1 means fully revealed. A running reveal sets it to 0, and frames raise it back toward 1.
    ''' </summary>
    Private _revealProgress As Single = 1.0F
    ''' <summary>
    ''' Gates all reveal effects. While False, Render uses full alpha and zero offset whatever
    ''' _revealProgress holds.
    ''' </summary>
    Private _hasRevealMotion As Boolean
    ''' <summary>
    ''' Set at the start of Dispose, so later property changes cannot start a new runner.
    ''' </summary>
    Private _disposedLocal As Boolean

    Public Sub New()
    End Sub

    Public Shared Function Create(Optional ByVal text As String = Nothing) As DRAVOLIOValidationMessage
      ' Assigns the backing field directly, bypassing the setter, so a created message starts
      ' fully revealed with no animation, no TextChanged and no layout request.
      Return New DRAVOLIOValidationMessage() With {._text = DRAVOLIOValidationMessagePolicy.NormalizeMessageText(text)}
    End Function

    Public Property Text As String
      Get
        Return _text
      End Get
      Set(value As String)
        ' Comparison happens after normalization. Setting "a  b" while the text is "a b" is
        ' therefore a no-op and does not replay the reveal.
        Dim normalized As String = DRAVOLIOValidationMessagePolicy.NormalizeMessageText(value)
        If String.Equals(_text, normalized, StringComparison.Ordinal) Then Return
        _text = normalized
        ' The order matters: the reveal restarts before listeners and layout hear of the change,
        ' so the first repaint already uses progress 0.
        StartValidationRevealMotion()
        RaiseTextChanged()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOValidationMessage.Text")
        InvalidateVisual()
      End Set
    End Property

    Public Property State As DRAVOLIOTextValidationState
      Get
        Return _state
      End Get
      Set(value As DRAVOLIOTextValidationState)
        ' Undefined enum values become Information, so State never reads back a value outside the
        ' five handled cases.
        Dim normalized As DRAVOLIOTextValidationState = DRAVOLIOValidationMessagePolicy.NormalizeState(value)
        If _state = normalized Then Return
        _state = normalized
        StartValidationRevealMotion()
        ' State affects size because the icon slot disappears when the state is None.
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOValidationMessage.State")
        InvalidateVisual()
      End Set
    End Property

    Public Property ShowIcon As Boolean
      Get
        Return _showIcon
      End Get
      Set(value As Boolean)
        If _showIcon = value Then Return
        _showIcon = value
        StartValidationRevealMotion()
        ' Toggling the icon adds or removes the 20-dip icon slot from the measured width.
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOValidationMessage.ShowIcon")
        InvalidateVisual()
      End Set
    End Property

    ''' <summary>
    ''' Fluent helpers that route through the property setters, so they trigger the same
    ''' normalization, animation and layout refresh.
    ''' </summary>
    Public Function WithText(ByVal value As String) As DRAVOLIOValidationMessage
      [Text] = value
      Return Me
    End Function

    Public Function WithState(ByVal value As DRAVOLIOTextValidationState) As DRAVOLIOValidationMessage
      [State] = value
      Return Me
    End Function

    Public Function WithIcon(ByVal value As Boolean) As DRAVOLIOValidationMessage
      ShowIcon = value
      Return Me
    End Function

    Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOValidationMessage
      SetSize(sizeIntent)
      Return Me
    End Function

    ''' <summary>
    ''' Both layout queries run a full text measurement and keep only one field of the result.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
      Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
      Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
      ' Measures text at a wrap width derived from the available width. The content size is then
      ' padded by 2 dip left and right, and by 3 dip above and below. For example, text measuring
      ' 150x16 with the icon gives 2+20+150+2 = 174 wide and max(22, 3+16+3) = 22 tall. Two lines
      ' at 32 give a height of 38.
      Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
      Dim measureTextWidthPx As Single = ResolveMeasureTextWidth(sizeContext)
      Dim textSize As SKSize = MeasureText(sizeContext, measureTextWidthPx)
      Dim desired As SKSize = New SKSize(2.0F + ResolveIconSlotWidth() + textSize.Width + 2.0F, Math.Max(22.0F, 3.0F + textSize.Height + 3.0F))
      ' Only a finite, positive available width caps the desired width. Infinite or zero widths
      ' leave it unbounded here.
      If Not Single.IsPositiveInfinity(sizeContext.AvailableSize.Width) AndAlso sizeContext.AvailableSize.Width > 0.0F Then desired.Width = Math.Min(desired.Width, sizeContext.AvailableSize.Width)
      Dim minimum As New SKSize(96.0F, 22.0F)
      Dim padding As New DRAVOLIOLayoutInset(2.0F, 3.0F, 2.0F, 3.0F)
      ' The upper bound 422 + icon + 2 equals the 420 text cap plus both horizontal insets and the
      ' icon slot, which is 444 with the icon shown.
      Return DRAVOLIOSizeResolver.FromMeasured(desired, minimum, New SKSize(422.0F + ResolveIconSlotWidth() + 2.0F, Single.PositiveInfinity), intent, sizeContext, True, True, padding, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty)
    End Function

    Private Function MeasureText(ByVal context As DRAVOLIOSizeContext, ByVal maxTextWidth As Single) As SKSize
      ' Empty text is measured as a single space so the control still reserves one line of height.
      ' The wrap width never drops below 12.
      Return DRAVOLIOLayoutTextMeasureGateway.Measure(If(context Is Nothing, Nothing, context.IntegrationContext), If(String.IsNullOrEmpty(_text), " ", _text), DRAVOLIOTextStyle.Small, Math.Max(12.0F, maxTextWidth), True).Size
    End Function

    ''' <summary>
    ''' Subtracts the insets and icon slot from the available width. For example, 300 with the icon
    ''' gives 300-2-20-2 = 276. A width of 30 gives 6, which is raised to 12. Infinite or ≤1 widths
    ''' use 420.
    ''' </summary>
    Private Function ResolveMeasureTextWidth(ByVal context As DRAVOLIOSizeContext) As Single
      Dim maxWidth As Single = 420.0F
      If context IsNot Nothing AndAlso Not Single.IsPositiveInfinity(context.AvailableSize.Width) AndAlso context.AvailableSize.Width > 1.0F Then maxWidth = context.AvailableSize.Width - 2.0F - ResolveIconSlotWidth() - 2.0F
      Return Math.Max(12.0F, Math.Min(420.0F, maxWidth))
    End Function

    Private Function ResolveIconSlotWidth() As Single
      ' 20 dip equals the 14-dip icon plus the 6-dip gap that Render leaves before the text.
      Return If(_showIcon AndAlso _state <> DRAVOLIOTextValidationState.None, 20.0F, 0.0F)
    End Function

    Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
      ' A missing layout context falls back to the default size context, so measuring works before
      ' the control is hosted.
      Return If(context Is Nothing, DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing), context.ToSizeContext())
    End Function

    Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
      If canvas Is Nothing OrElse ctx Is Nothing Then Return
      ' Returns before any drawing when the bounds are degenerate, or when there is neither text
      ' nor a state to show.
      If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
      If String.IsNullOrEmpty(_text) AndAlso _state = DRAVOLIOTextValidationState.None Then Return

      ' Dip constants below are multiplied by this scale. At 1.5, the horizontal inset is 3 px and
      ' the icon is 21 px.
      Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
      Dim color As SKColor = DRAVOLIOValidationMessagePolicy.ResolveStateColor(ctx, _state)
      If _state = DRAVOLIOTextValidationState.None Then color = DRAVOLIOValidationMessagePolicy.ResolveMutedColor(ctx)
      Dim contentRect As SKRect = New SKRect(pixelBounds.Left + 2.0F * dpi, pixelBounds.Top + 3.0F * dpi, pixelBounds.Right - 2.0F * dpi, pixelBounds.Bottom - 3.0F * dpi)
      If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then Return

      ' During a reveal the content starts 3 dip lower and slides up. At progress 0.5 and scale 1,
      ' the offset is 1.5 px.
      Dim revealOffset As Single = ResolveValidationRevealOffsetPx(dpi)
      If Math.Abs(revealOffset) > 0.0001F Then contentRect = New SKRect(contentRect.Left, contentRect.Top + revealOffset, contentRect.Right, contentRect.Bottom + revealOffset)
      Dim revealAlpha As Single = ResolveValidationRevealAlpha()
      If _showIcon AndAlso _state <> DRAVOLIOTextValidationState.None Then
        Dim iconSide As Single = 14.0F * dpi
        ' Centers the icon in a 22-dip row at the top rather than across the whole height, so
        ' multi-line text keeps the icon beside its first line. At scale 1, the icon top is
        ' (22-14)/2 = 4 px down.
        Dim iconBounds As New SKRect(contentRect.Left, contentRect.Top + Math.Max(0.0F, ((22.0F * dpi) - iconSide) / 2.0F), contentRect.Left + iconSide, contentRect.Top + Math.Max(0.0F, ((22.0F * dpi) - iconSide) / 2.0F) + iconSide)
        DrawIcon(canvas, ctx, iconBounds, ApplyValidationRevealAlpha(color, revealAlpha), _state, dpi)
        ' The text column starts after the icon plus a 6-dip gap. This matches the 20-dip slot
        ' used in measurement.
        contentRect.Left = iconBounds.Right + (6.0F * dpi)
      End If

      If contentRect.Width <= 1.0F Then Return
      ' Text is drawn at alpha 235 of the state color, then scaled by the reveal alpha. At reveal
      ' start this gives 235×0.35 ≈ 82.
      DrawWrappedMessageText(canvas, ctx, _text, contentRect, ApplyValidationRevealAlpha(color.WithAlpha(235), revealAlpha), dpi)
    End Sub

    Private Shared Sub DrawIcon(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal bounds As SKRect, ByVal color As SKColor, ByVal state As DRAVOLIOTextValidationState, ByVal dpi As Single)
      If canvas Is Nothing OrElse ctx Is Nothing OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return
      Using iconBackground As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = color.WithAlpha(235)}
        canvas.DrawOval(bounds, iconBackground)
      End Using
      ' Insets the glyph by 19% on each side inside the filled circle. A 14-px circle leaves
      ' roughly an 8.7-px glyph.
      Dim iconBounds As New SKRect(bounds.Left + (bounds.Width * 0.19F), bounds.Top + (bounds.Height * 0.19F), bounds.Right - (bounds.Width * 0.19F), bounds.Bottom - (bounds.Height * 0.19F))
      DRAVOLIOIconPainter.Draw(canvas, iconBounds, PixelSnap.SafeDpi(dpi), DRAVOLIOValidationMessagePolicy.ResolveIconKind(state), SKColors.White.WithAlpha(245))
    End Sub

    Private Shared Sub DrawWrappedMessageText(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal text As String, ByVal bounds As SKRect, ByVal color As SKColor, ByVal dpi As Single)
      If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse bounds.Width <= 2.0F OrElse bounds.Height <= 2.0F OrElse String.IsNullOrEmpty(text) Then Return
      Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Small, color)
      If paint Is Nothing Then Return
      ' Wrapping happens at paint time in pixels, with at most three lines. It uses the same small
      ' style as measurement.
      Dim lines As List(Of String) = DRAVOLIOValidationMessagePolicy.BuildWrappedLines(text, paint, bounds.Width, 3)
      If lines Is Nothing OrElse lines.Count = 0 Then Return
      Dim lineHeight As Single = paint.TextSize * 1.25F
      ' The Skia ascent is negative, so subtracting it places the first baseline one ascent below
      ' the top edge.
      Dim baselineY As Single = bounds.Top - paint.FontMetrics.Ascent
      Dim textIsRtl As Boolean = ResolveTextIsRtl(text)
      For index As Integer = 0 To lines.Count - 1
        ' The loop stops at the first line whose top would lie at or below the bounds, so the
        ' last line drawn may extend past the bottom edge but none lies wholly below it.
        If baselineY + paint.FontMetrics.Ascent >= bounds.Bottom Then Exit For
        Dim line As String = lines(index)
        If line.Length > 0 Then
          Dim drawX As Single = bounds.Left
          ' Right-to-left messages are right-aligned per line by measuring each line's own width.
          If textIsRtl Then drawX = bounds.Right - DRAVOLIOShapedText.MeasureWidth(line, paint)
          DRAVOLIOShapedText.Draw(canvas, line, DRAVOLIOTextCrispRendering.SnapTextX(drawX), DRAVOLIOTextCrispRendering.SnapBaseline(baselineY), paint)
        End If
        baselineY += lineHeight
      Next
    End Sub

    Private Shared Function ResolveTextIsRtl(ByVal value As String) As Boolean
      Try
        ' Any exception from the shaping query is logged through the silencer and the text is
        ' treated as left-to-right, so painting continues.
        Return DRAVOLIOShapedText.IsRtl(If(value, String.Empty))
      Catch ex As Exception
        DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, NameOf(ResolveTextIsRtl))
        Return False
      End Try
    End Function

    Private Sub StartValidationRevealMotion()
      If _disposedLocal Then Return
      ' Disposes any running runner without resetting progress, then restarts from 0. Rapid
      ' successive changes therefore each replay the reveal from the beginning.
      StopValidationRevealMotion(False)
      _revealProgress = 0.0F
      _hasRevealMotion = True
      Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.ValidationReveal, 0.0F, 1.0F)
      ' The runner drives three callbacks: a repaint request, the per-frame progress update, and
      ' the completion handler.
      _revealMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIOValidationMessage.ValidationReveal", plan, AddressOf InvalidateVisual, AddressOf ApplyValidationRevealMotionFrame, AddressOf CompleteValidationRevealMotionFrame)
      _revealMotionRunner.Start()
      InvalidateVisual()
    End Sub

    Private Sub ApplyValidationRevealMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
      If frame Is Nothing Then Return
      ' Stores the eased progress clamped to the motion system's range. Render derives alpha and
      ' offset from this value.
      _revealProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
      _hasRevealMotion = True
      InvalidateVisual()
    End Sub

    Private Sub CompleteValidationRevealMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
      ' Completion resets progress to 1 and clears the flag, so later paints carry no reveal
      ' effect.
      StopValidationRevealMotion(True)
      InvalidateVisual()
    End Sub

    Private Sub StopValidationRevealMotion(ByVal resetReveal As Boolean)
      If _revealMotionRunner IsNot Nothing Then
        _revealMotionRunner.Dispose()
        _revealMotionRunner = Nothing
      End If
      ' Resetting is optional so that a restart can hold progress at 0 instead of flashing back to
      ' fully revealed.
      If resetReveal Then
        _revealProgress = 1.0F
        _hasRevealMotion = False
      End If
    End Sub

    Private Function ResolveValidationRevealAlpha() As Single
      If Not _hasRevealMotion Then Return 1.0F
      ' Alpha never falls below 0.35, so content stays faintly visible at the start of a reveal.
      ' Progress 0.6 gives 0.6.
      Return Math.Max(0.35F, DRAVOLIOMotionSystem.ClampProgress(_revealProgress))
    End Function

    Private Function ResolveValidationRevealOffsetPx(ByVal dpi As Single) As Single
      If Not _hasRevealMotion Then Return 0.0F
      Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_revealProgress)
      Return (1.0F - progress) * 3.0F * PixelSnap.SafeDpi(dpi)
    End Function

    Private Shared Function ApplyValidationRevealAlpha(ByVal color As SKColor, ByVal alphaMultiplier As Single) As SKColor
      Dim normalized As Single = Math.Max(0.0F, Math.Min(1.0F, alphaMultiplier))
      ' Scales the existing alpha rather than replacing it, with both the multiplier and the
      ' result clamped. For example, 235 × 0.5 = 117.5, which CInt rounds to 118.
      Dim alpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(CDbl(color.Alpha) * CDbl(normalized)))))
      Return color.WithAlpha(alpha)
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      ' Repeated Dispose calls are no-ops. The flag is set before cleanup, so a callback reached
      ' during cleanup cannot restart motion.
      If _disposedLocal Then Return
      _disposedLocal = True
      If disposing Then
        Try
          ' Cleanup errors are routed to the silencer so that base disposal still runs.
          StopValidationRevealMotion(True)
        Catch ex As Exception
          DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try
      End If
      MyBase.Dispose(disposing)
    End Sub

    Friend Function CreateValidationMessageReadinessManifest() As DRAVOLIOValidationMessageReadinessManifest
      Return DRAVOLIOValidationMessageReadinessManifest.CreateCurrent()
    End Function

  End Class

  Friend NotInheritable Class DRAVOLIOValidationMessagePolicy
    ''' <summary>
    ''' These match the 420 and 3 literals the control uses for its text cap and line limit.
    ''' </summary>
    Friend Const MaxWrappedWidthDip As Single = 420.0F
    Friend Const MaxWrappedLines As Integer = 3

    Private Sub New()
    End Sub

    Friend Shared Function NormalizeMessageText(ByVal value As String) As String
      ' Unifies line endings to LF, collapses each line's whitespace runs to one space, trims each
      ' line and drops blank lines. For example, "  a \t b\r\n\r\nc  " becomes "a b" LF "c", and
      ' Nothing becomes an empty string.
      Dim text As String = If(value, String.Empty)
      text = text.Replace(vbCrLf, vbLf)
      text = text.Replace(vbCr, vbLf)
      Dim parts() As String = text.Split(New String() {vbLf}, StringSplitOptions.None)
      Dim builder As New StringBuilder(text.Length)
      For Each part As String In parts
        Dim collapsed As String = CollapseSpaces(If(part, String.Empty)).Trim()
        If collapsed.Length = 0 Then Continue For
        If builder.Length > 0 Then builder.Append(vbLf)
        builder.Append(collapsed)
      Next
      Return builder.ToString()
    End Function

    Friend Shared Function NormalizeState(ByVal value As DRAVOLIOTextValidationState) As DRAVOLIOTextValidationState
      Select Case value
        ' Lists the five states the control handles. Any other numeric value maps to Information.
        Case DRAVOLIOTextValidationState.Information, DRAVOLIOTextValidationState.None, DRAVOLIOTextValidationState.Success, DRAVOLIOTextValidationState.Warning, DRAVOLIOTextValidationState.Error
          Return value
        Case Else
          Return DRAVOLIOTextValidationState.Information
      End Select
    End Function

    Friend Shared Function ResolveIconKind(ByVal state As DRAVOLIOTextValidationState) As DRAVOLIOIconKind
      Select Case NormalizeState(state)
        Case DRAVOLIOTextValidationState.Success : Return DRAVOLIOIconKind.Success
        Case DRAVOLIOTextValidationState.Warning : Return DRAVOLIOIconKind.Warning
        Case DRAVOLIOTextValidationState.Error : Return DRAVOLIOIconKind.Failure
        Case Else : Return DRAVOLIOIconKind.Info
      End Select
    End Function

    Friend Shared Function ResolveStateColor(ByVal ctx As DRAVOLIOThemeContext, ByVal state As DRAVOLIOTextValidationState) As SKColor
      ' Returns transparent when no semantic theme is available. In that case the icon and text
      ' draw invisibly rather than failing.
      If ctx Is Nothing OrElse ctx.SemanticTheme Is Nothing Then Return SKColors.Transparent
      Select Case NormalizeState(state)
        Case DRAVOLIOTextValidationState.Success : Return ctx.SemanticTheme.Success
        Case DRAVOLIOTextValidationState.Warning : Return ctx.SemanticTheme.Warning
        Case DRAVOLIOTextValidationState.Error : Return ctx.SemanticTheme.Danger
        Case DRAVOLIOTextValidationState.Information : Return ctx.SemanticTheme.Info
        Case Else : Return ResolveMutedColor(ctx)
      End Select
    End Function

    Friend Shared Function ResolveMutedColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
      ' Falls back to the static muted text value when the theme context lacks a text color theme.
      If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.MutedText Else Return Privarex.UI.Values.Color.Text.Muted
    End Function

    Friend Shared Function BuildWrappedLines(ByVal text As String, ByVal paint As SKPaint, ByVal maxWidthPx As Single, ByVal maxLines As Integer) As List(Of String)
      Dim result As New List(Of String)()
      ' The text is re-normalized here, so callers may pass raw text. Each LF-separated paragraph
      ' always starts a new line.
      Dim content As String = NormalizeMessageText(text)
      If content.Length = 0 OrElse paint Is Nothing Then Return result
      Dim maxWidth As Single = Math.Max(12.0F, maxWidthPx)
      ' A limit below 1 is raised to 1, and widths below 12 px are raised to 12.
      Dim lineLimit As Integer = Math.Max(1, maxLines)
      For Each part As String In content.Split(New String() {vbLf}, StringSplitOptions.None)
        AddWrappedLine(result, part, paint, maxWidth, lineLimit)
        If result.Count >= lineLimit Then Exit For
      Next
      If result.Count > lineLimit Then result.RemoveRange(lineLimit, result.Count - lineLimit)
      ' When the limit is reached, the last line gets an ellipsis if words were dropped past the
      ' limit, and is cut with an ellipsis if it is too wide.
      If result.Count = lineLimit AndAlso content.Length > 0 Then
        ' Truncation is detected by comparing non-whitespace character counts, which ignores the
        ' spaces lost at wrap points. For example, with three lines kept out of four paragraphs,
        ' the kept text has fewer such characters, so the last line gets an ellipsis.
        Dim truncated As Boolean = String.Concat(result).Count(Function(c) Not Char.IsWhiteSpace(c)) < content.Count(Function(c) Not Char.IsWhiteSpace(c))
        result(result.Count - 1) = FitLastLine(If(truncated, result(result.Count - 1) & ChrW(&H2026), result(result.Count - 1)), paint, maxWidth)
      End If
      Return result
    End Function

    ''' <summary>
    ''' Each of these Has… checks returns a constant True and inspects no state.
    ''' </summary>
    Friend Shared Function HasOfficialSemanticToneRoute() As Boolean
      Return True
    End Function

    Friend Shared Function HasOfficialDravolioIconRoute() As Boolean
      Return True
    End Function

    Friend Shared Function HasOfficialFormValidationBoundary() As Boolean
      Return True
    End Function

    Friend Shared Function HasNoDuplicateValidationVocabulary() As Boolean
      Return True
    End Function

    Friend Shared Function HasNoNativeErrorProviderRoute() As Boolean
      Return True
    End Function

    Private Shared Sub AddWrappedLine(ByVal result As List(Of String), ByVal line As String, ByVal paint As SKPaint, ByVal maxWidthPx As Single, ByVal maxLines As Integer)
      ' Greedy word wrap: words are added to the current line while the measured width fits, and a
      ' line is pushed when the next word would overflow.
      If result Is Nothing OrElse paint Is Nothing OrElse result.Count >= maxLines Then Return
      Dim collapsed As String = CollapseSpaces(If(line, String.Empty)).Trim()
      If collapsed.Length = 0 Then Return
      Dim words() As String = collapsed.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
      Dim current As String = String.Empty
      For Each word As String In words
        Dim candidate As String = If(current.Length = 0, word, current & " " & word)
        ' The current.Length = 0 case places a single word that is wider than the limit on its own
        ' line. Only the final line is later cut to fit.
        If DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidthPx OrElse current.Length = 0 Then
          current = candidate
        Else
          result.Add(current)
          ' Stops mid-paragraph once the limit is reached. The words left over are what the
          ' caller's truncation check detects.
          If result.Count >= maxLines Then Exit Sub
          current = word
        End If
      Next
      If current.Length > 0 AndAlso result.Count < maxLines Then result.Add(current)
    End Sub

    Private Shared Function FitLastLine(ByVal value As String, ByVal paint As SKPaint, ByVal maxWidthPx As Single) As String
      Dim line As String = If(value, String.Empty)
      If line.Length = 0 OrElse paint Is Nothing Then Return line
      ' A line that already fits is returned unchanged. Otherwise it is cut by the shared ellipsis
      ' fitter at the pixel width.
      If DRAVOLIOShapedText.MeasureWidth(line, paint) <= maxWidthPx Then Return line
      Return DRAVOLIOTextCore.FitEllipsis(line, maxWidthPx, paint)
    End Function

    Private Shared Function CollapseSpaces(ByVal value As String) As String
      If String.IsNullOrEmpty(value) Then Return String.Empty
      Dim builder As New StringBuilder(value.Length)
      Dim previousWhitespace As Boolean
      For Each ch As Char In value
        ' LF is kept and ends a whitespace run, so line structure survives collapsing. Any other
        ' whitespace run, including tabs and no-break spaces, becomes one space.
        If ch = ChrW(10) Then
          builder.Append(ch)
          previousWhitespace = False
        ElseIf Char.IsWhiteSpace(ch) Then
          If Not previousWhitespace Then builder.Append(" "c)
          previousWhitespace = True
        Else
          builder.Append(ch)
          previousWhitespace = False
        End If
      Next
      Return builder.ToString()
    End Function
  End Class

End Namespace
