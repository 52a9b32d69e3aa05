' Implements a Skia-painted drop zone that checks incoming file paths, keeps a list of accepted
' paths plus a capped log of accepted and rejected attempts, and draws both inside a dashed card.
' Paths arrive only through the host API (AcceptDroppedFiles, SetFiles). Each attempt runs through
' TryAcceptFile, which either appends to the accepted list or records a rejection row. Rendering
' recomputes the drop, browse and close-button rectangles on every paint, and the mouse and
' keyboard handlers hit-test against those stored rectangles. Hit testing therefore reflects the
' most recent paint. The host is told about list changes through FilesChanged and about Browse
' activation through BrowseRequested.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components
''' <summary>
''' A neutral drop zone for application-owned files inside a clipped parent Form.
''' The control validates extensions, keeps a deterministic accepted-file list and asks
''' the application to open its own file picker when the user activates Browse.
''' </summary>
Public NotInheritable Class DRAVOLIOFileDropZone
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once for the type and shared by every instance; used for card painting and for both
    ''' focus-policy decisions.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileDropZone))

    Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter = New DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' The accepted paths in insertion order, stored as normalized by the policy. AcceptedFiles,
    ''' FileCount and removal indices all refer to this list.
    ''' </summary>
    Private ReadOnly _acceptedPaths As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Display log of every accept and reject attempt, newest last. TrimRows caps it at 68 entries
    ''' by dropping the oldest, and that trimming never touches _acceptedPaths.
    ''' </summary>
    Private ReadOnly _rows As List(Of FileDropRow) = New List(Of FileDropRow)()
    ''' <summary>
    ''' Close-button hit areas, rebuilt during each paint of the preview rows. Mouse handlers read
    ''' whatever the last paint left here.
    ''' </summary>
    Private ReadOnly _rowHits As List(Of FileDropRowHit) = New List(Of FileDropRowHit)()
    Private ReadOnly _allowedExtensions As List(Of String) = New List(Of String)()

    Private _title As String = "Drop files here"
    Private _description As String = "Add application-owned files with AcceptDroppedFile(...) or open your own picker from BrowseRequested."
    Private _browseActionText As String = "Browse files"
    Private _multipleSelection As Boolean = True
    ''' <summary>
    ''' Holds the reason from the most recent rejection. It is cleared by a successful accept,
    ''' SetFiles or ClearFiles. While it is non-empty, the dashed border and the summary line use
    ''' the rejected colour.
    ''' </summary>
    Private _lastRejectedReason As String = String.Empty
    Private _hoverBrowse As Boolean
    Private _pressedBrowse As Boolean
    ''' <summary>
    ''' Both remove indices refer to positions in _acceptedPaths, and -1 means no close button is
    ''' hovered or pressed.
    ''' </summary>
    Private _hoverRemoveIndex As Integer = -1
    Private _pressedRemoveIndex As Integer = -1
    ''' <summary>
    ''' Both rectangles are assigned during painting and stay empty until the first paint, so
    ''' pointer tests against them fail until then.
    ''' </summary>
    Private _browseRect As SKRect = SKRect.Empty
    Private _dropRect As SKRect = SKRect.Empty

    ''' <summary>
    ''' One log entry. Accepted rows carry an empty reason; rejected rows carry the text shown after
    ''' the file name.
    ''' </summary>
    Private Structure FileDropRow
        Friend Path As String
        Friend Accepted As Boolean
        Friend Reason As String

        Friend Sub New(path As String, accepted As Boolean, reason As String)
            Me.Path = path
            Me.Accepted = accepted
            ' A null reason is turned into an empty string so drawing code can test Reason.Length
            ' without a null check.
            Me.Reason = If(reason, String.Empty)
        End Sub
    End Structure

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Fields are set directly through the initializer after normalization, which bypasses the
    ''' property setters and so skips their layout and repaint requests on a fresh instance.
    ''' </summary>
    Public Shared Function Create(Optional title As String = Nothing, Optional description As String = Nothing) As DRAVOLIOFileDropZone
        Return New DRAVOLIOFileDropZone() With {
            ._title = DRAVOLIOFileDropZonePolicy.NormalizeTitle(title),
            ._description = DRAVOLIOFileDropZonePolicy.NormalizeDescription(description)
        }
    End Function

    Public Event BrowseRequested As EventHandler

    Public Event FilesChanged As EventHandler

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' The value is normalized before comparison, so assigning something that normalizes to
            ' the current title returns early with no layout or repaint request. Title changes can
            ' alter measured size, hence the layout refresh.
            Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeTitle(value)
            If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
            _title = normalized
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.Title")
            InvalidateVisual()
        End Set
    End Property

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            ' Same pattern as Title: normalize, compare ordinally, and refresh layout only on a
            ' real change.
            Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeDescription(value)
            If String.Equals(_description, normalized, StringComparison.Ordinal) Then Return
            _description = normalized
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.Description")
            InvalidateVisual()
        End Set
    End Property

    Public Property BrowseActionText As String
        Get
            Return _browseActionText
        End Get
        Set(value As String)
            ' Same normalize-compare-refresh pattern; the button text also determines the measured
            ' browse button width at paint time.
            Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeBrowseText(value)
            If String.Equals(_browseActionText, normalized, StringComparison.Ordinal) Then Return
            _browseActionText = normalized
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.BrowseActionText")
            InvalidateVisual()
        End Set
    End Property

    Public Property MultipleSelection As Boolean
        Get
            Return _multipleSelection
        End Get
        Set(value As Boolean)
            If _multipleSelection = value Then Return
            _multipleSelection = value

            ' Switching to single selection keeps only the first accepted path. The whole log,
            ' including rejected rows, is replaced by one accepted row. Remove state is reset
            ' because old indices may no longer exist.
            If Not value AndAlso _acceptedPaths.Count > 1 Then
                Dim first As String = _acceptedPaths(0)
                _acceptedPaths.Clear()
                _acceptedPaths.Add(first)
                _rows.Clear()
                _rowHits.Clear()
                _rows.Add(New FileDropRow(first, True, String.Empty))
                _hoverRemoveIndex = -1
                _pressedRemoveIndex = -1
                RaiseFilesChangedSafe()
            End If

            ' Repaint happens even when no files were dropped, because the toggle itself changes
            ' no visuals other than through later attempts.
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>Returns the accepted file paths owned by the host. The control does not read or persist them.</summary>
    Public ReadOnly Property AcceptedFiles As IReadOnlyList(Of String)
        Get
            ' ReadOnlyCollection wraps the live list instead of copying it, so a reference held by
            ' the caller shows later additions and removals.
            Return New ReadOnlyCollection(Of String)(_acceptedPaths)
        End Get
    End Property

    Public ReadOnly Property FileCount As Integer
        Get
            Return _acceptedPaths.Count
        End Get
    End Property

    Public ReadOnly Property RejectedFileCount As Integer
        Get
            ' Counts rejected rows still present in the log, so rejections trimmed by TrimRows or
            ' cleared by SetFiles or ClearFiles no longer count.
            Dim rejected As Integer = 0
            For Each row As FileDropRow In _rows
                If Not row.Accepted Then rejected += 1
            Next
            Return rejected
        End Get
    End Property

    Public ReadOnly Property LastRejectedReason As String
        Get
            Return _lastRejectedReason
        End Get
    End Property

    Public ReadOnly Property AllowedExtensionsText As String
        Get
            Return DRAVOLIOFileDropZonePolicy.BuildAllowedExtensionsText(_allowedExtensions)
        End Get
    End Property

    ''' <summary>
    ''' Replaces the whole extension set with the policy-normalized list. Files already accepted are
    ''' not rechecked; only later TryAcceptFile calls use the new set.
    ''' </summary>
    Public Function SetAllowedExtensions(ParamArray extensions() As String) As DRAVOLIOFileDropZone
        _allowedExtensions.Clear()
        _allowedExtensions.AddRange(DRAVOLIOFileDropZonePolicy.NormalizeExtensions(extensions))
        InvalidateVisual()
        Return Me
    End Function

    Public Function WithAllowedExtensions(ParamArray extensions() As String) As DRAVOLIOFileDropZone
        Return SetAllowedExtensions(extensions)
    End Function

    ''' <summary>Adds one path if the zone accepts it.</summary>
    Public Function AcceptDroppedFile(path As String) As Boolean
        ' Wraps the single path in an array so it goes through the batch logic and raises events
        ' the same way.
        Return AcceptDroppedFiles(New String() {path}) > 0
    End Function

    ''' <summary>Adds application-owned paths. Returns how many paths were accepted by the zone.</summary>
    Public Function AcceptDroppedFiles(paths As IEnumerable(Of String)) As Integer
        ' A null sequence is treated as empty and returns 0 without repainting.
        If paths Is Nothing Then Return 0
        Dim acceptedCount As Integer = 0
        For Each path As String In paths
            ' Paths are tried in order, so earlier ones decide duplicates and limits. Example in
            ' single-selection mode with batch {x, y}: x is accepted, then y is rejected with
            ' "Only one file is allowed", and the call returns 1.
            If TryAcceptFile(path) Then acceptedCount += 1
        Next

        ' FilesChanged and the layout refresh fire once per batch, and only if something was
        ' added. The repaint below always runs, so rejection rows and the red border still appear
        ' when nothing was accepted.
        If acceptedCount > 0 Then
            RaiseFilesChangedSafe()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.AcceptDroppedFiles")
        End If
        InvalidateVisual()
        Return acceptedCount
    End Function

    Public Function SetFiles(paths As IEnumerable(Of String)) As DRAVOLIOFileDropZone
        ' Resets all list, log and interaction state before delegating. FilesChanged therefore
        ' comes from AcceptDroppedFiles and fires only when at least one of the new paths is
        ' accepted.
        _acceptedPaths.Clear()
        _rows.Clear()
        _rowHits.Clear()
        _lastRejectedReason = String.Empty
        _hoverRemoveIndex = -1
        _pressedRemoveIndex = -1
        AcceptDroppedFiles(paths)
        Return Me
    End Function

    Public Function RemoveFileAt(index As Integer) As DRAVOLIOFileDropZone
        ' The index refers to _acceptedPaths, not to the row log; an out-of-range index returns
        ' without raising any event.
        If index < 0 OrElse index >= _acceptedPaths.Count Then Return Me
        Dim removedPath As String = _acceptedPaths(index)
        _acceptedPaths.RemoveAt(index)
        ' Removes accepted log rows for that path using the same case-insensitive comparison used
        ' for duplicates. Rejected rows mentioning the same path stay in the log.
        _rows.RemoveAll(Function(row) row.Accepted AndAlso String.Equals(row.Path, removedPath, StringComparison.OrdinalIgnoreCase))
        ' Hover and pressed indices are cleared because positions after the removed entry have
        ' shifted down by one.
        _hoverRemoveIndex = -1
        _pressedRemoveIndex = -1
        RaiseFilesChangedSafe()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.RemoveFileAt")
        InvalidateVisual()
        Return Me
    End Function

    Public Function ClearFiles() As DRAVOLIOFileDropZone
        ' Returning early when both lists are already empty avoids raising FilesChanged for a
        ' no-op clear.
        If _acceptedPaths.Count = 0 AndAlso _rows.Count = 0 Then Return Me
        _acceptedPaths.Clear()
        _rows.Clear()
        _rowHits.Clear()
        _lastRejectedReason = String.Empty
        _hoverRemoveIndex = -1
        _pressedRemoveIndex = -1
        RaiseFilesChangedSafe()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.ClearFiles")
        InvalidateVisual()
        Return Me
    End Function

    Public Function WithTitle(value As String) As DRAVOLIOFileDropZone
        Title = value
        Return Me
    End Function

    Public Function WithDescription(value As String) As DRAVOLIOFileDropZone
        Description = value
        Return Me
    End Function

    Public Function WithBrowseActionText(value As String) As DRAVOLIOFileDropZone
        BrowseActionText = value
        Return Me
    End Function

    Public Function WithMultipleSelection(value As Boolean) As DRAVOLIOFileDropZone
        MultipleSelection = value
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFileDropZone
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Both layout queries run the full intrinsic measurement and keep only the part they need.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' Without a measure context, measurement proceeds against an unbounded available size at
        ' default density and scale 1.
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.[Default], 1.0F, Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' The preferred height grows from 300 to 318 once any row, accepted or rejected, is in the
        ' log, leaving room for the preview list.
        Dim dropHeight As Single = If(_rows.Count > 0, 318.0F, 300.0F)
        Dim minSize As SKSize = New SKSize(340.0F, 220.0F)
        Dim preferred As SKSize = New SKSize(620.0F, dropHeight)
        Dim maxSize As SKSize = New SKSize(980.0F, Single.PositiveInfinity)
        ' Preferred 620 wide, never below 340 by 220 and never wider than 980, with an 18-unit
        ' inset on every side that matches the drop surface margin used when painting.
        Return DRAVOLIOSizeResolver.FromMeasured(
            preferred,
            minSize,
            maxSize,
            intent,
            safeContext,
            True,
            False,
            New DRAVOLIOLayoutInset(18.0F, 18.0F, 18.0F, 18.0F),
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        ' Degenerate bounds or missing inputs skip the paint entirely. Bounds are checked again
        ' after snapping, since snapping can shrink them.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        ' Order matters: DrawDropSurface sets _dropRect, which DrawContent needs for its layout
        ' and mouse handlers need for hit tests.
        _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
        DrawDropSurface(canvas, ctx, bounds, dpi)
        DrawContent(canvas, ctx, bounds, dpi)
    End Sub

    Private Sub DrawDropSurface(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, dpi As Single)
        Dim margin As Single = 18.0F * dpi
        ' The drop area is inset 18 device-independent units scaled by dpi. Example at dpi 1.5: a
        ' 27-pixel inset on each side.
        _dropRect = PixelSnap.SnapRect(New SKRect(bounds.Left + margin, bounds.Top + margin, bounds.Right - margin, bounds.Bottom - margin), dpi)
        If _dropRect.Width <= 1.0F OrElse _dropRect.Height <= 1.0F Then Return

        Dim accent As SKColor = DRAVOLIOFileDropZonePolicy.ResolveAccentColor(ctx)
        Dim rejectedColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveRejectedColor(ctx)
        Dim dashColor As SKColor = If(_lastRejectedReason.Length > 0, rejectedColor, accent)
        ' The border alpha is 142 while a rejection is showing, otherwise 110 while the browse
        ' button is hovered or pressed, and 72 when idle.
        Dim dashAlpha As Byte = If(_lastRejectedReason.Length > 0, CByte(142), If(_hoverBrowse OrElse _pressedBrowse, CByte(110), CByte(72)))
        Dim radius As Single = Math.Min(_dropRect.Width, _dropRect.Height) * 0.055F
        ' The corner radius is 5.5% of the shorter side, clamped to 12..24 scaled units. Example
        ' at dpi 1: a 400 by 200 area gives 11, which is raised to 12; 600 by 300 gives 16.5,
        ' which is kept.
        radius = Math.Max(12.0F * dpi, Math.Min(24.0F * dpi, radius))

        Using fillPaint As SKPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(CByte(38))}
            canvas.DrawRoundRect(_dropRect, radius, radius, fillPaint)
        End Using

        ' The dash pattern is 7 units on and 5 off, scaled by dpi so it looks the same at any
        ' density.
        Using strokePaint As SKPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 1.25F * dpi), .Color = dashColor.WithAlpha(dashAlpha), .PathEffect = SKPathEffect.CreateDash(New Single() {7.0F * dpi, 5.0F * dpi}, 0.0F)}
            canvas.DrawRoundRect(_dropRect, radius, radius, strokePaint)
        End Using
    End Sub

    Private Sub DrawContent(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, dpi As Single)
        If ctx.Typography Is Nothing OrElse _dropRect.IsEmpty Then Return
        ' Hit areas are cleared before any early return, so an aborted paint leaves no stale close
        ' buttons to click.
        _rowHits.Clear()
        ' The policy splits the drop area into a primary region for the prompt and an optional
        ' preview region sized for a number of rows.
        Dim layout As DRAVOLIOFileDropZonePolicy.FileDropZoneLayout = DRAVOLIOFileDropZonePolicy.ResolveLayout(_dropRect, _rows.Count, dpi)
        If layout.PrimaryRect.Width <= 1.0F OrElse layout.PrimaryRect.Height <= 1.0F Then Return

        Dim isRtl As Boolean = DRAVOLIOFileDropZonePolicy.ResolveRightToLeft()
        Dim accent As SKColor = DRAVOLIOFileDropZonePolicy.ResolveAccentColor(ctx)
        Dim textColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveTextColor(ctx)
        Dim mutedColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveMutedTextColor(ctx)
        Dim rejectedColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveRejectedColor(ctx)
        ' This paint is used only to measure the browse label width; without it nothing in the
        ' content area is drawn.
        Dim buttonPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Button, textColor)
        If buttonPaint Is Nothing Then Return

        Dim gap As Single = If(layout.IsCompact, 6.0F * dpi, 10.0F * dpi)
        Dim iconSize As Single = If(layout.IsCompact, 34.0F * dpi, 44.0F * dpi)
        Dim titleHeight As Single = 22.0F * dpi
        ' Optional lines appear only when the primary region is tall enough: the description at
        ' 122 scaled units or more, and the extensions line at 162 or more with at least 360 of
        ' width.
        Dim descriptionHeight As Single = If(layout.PrimaryRect.Height >= 122.0F * dpi, 22.0F * dpi, 0.0F)
        Dim allowedHeight As Single = If(layout.PrimaryRect.Height >= 162.0F * dpi AndAlso layout.PrimaryRect.Width >= 360.0F * dpi, 18.0F * dpi, 0.0F)
        ' The summary line always shows when there is no preview, but beside a preview it needs a
        ' height of 176 scaled units.
        Dim summaryHeight As Single = If(Not layout.HasPreview OrElse layout.PrimaryRect.Height >= 176.0F * dpi, 18.0F * dpi, 0.0F)
        Dim buttonHeight As Single = 32.0F * dpi
        ' Example, non-compact at dpi 1 with every optional line shown: 44+10+22+22+18+10+32 =
        ' 158, plus 10+18 for the summary gives 186.
        Dim contentHeight As Single = iconSize + gap + titleHeight + descriptionHeight + allowedHeight + gap + buttonHeight
        If summaryHeight > 0.0F Then contentHeight += gap + summaryHeight

        ' The block is centered vertically and clamped to the region top. When it is taller than
        ' the region, it stays pinned to the top and runs past the bottom instead of being cut at
        ' the top.
        Dim top As Single = layout.PrimaryRect.MidY - contentHeight * 0.5F
        If top < layout.PrimaryRect.Top Then top = layout.PrimaryRect.Top
        If top + contentHeight > layout.PrimaryRect.Bottom Then top = Math.Max(layout.PrimaryRect.Top, layout.PrimaryRect.Bottom - contentHeight)
        Dim centerX As Single = layout.PrimaryRect.MidX
        Dim iconRect As SKRect = New SKRect(centerX - iconSize * 0.5F, top, centerX + iconSize * 0.5F, top + iconSize)
        DRAVOLIOIconPainter.Draw(canvas, PixelSnap.SnapRect(iconRect, dpi), dpi, DRAVOLIOIconKind.[Upload], accent.WithAlpha(CByte(220)), DRAVOLIOIconStyle.Outline, Nothing)

        top = iconRect.Bottom + gap
        ' Horizontal text padding is 8% of the region width but at least 8 scaled units. Example:
        ' a 500-wide region pads 40 on each side.
        Dim contentPadding As Single = Math.Max(8.0F * dpi, layout.PrimaryRect.Width * 0.08F)
        Dim textRect As SKRect = New SKRect(layout.PrimaryRect.Left + contentPadding, top, layout.PrimaryRect.Right - contentPadding, top + titleHeight)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, textColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        top += titleHeight
        If descriptionHeight > 0.0F Then
            textRect = New SKRect(layout.PrimaryRect.Left + contentPadding, top, layout.PrimaryRect.Right - contentPadding, top + descriptionHeight)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _description, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, mutedColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            top += descriptionHeight
        End If
        If allowedHeight > 0.0F Then
            textRect = New SKRect(layout.PrimaryRect.Left + contentPadding, top, layout.PrimaryRect.Right - contentPadding, top + allowedHeight)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, AllowedExtensionsText, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, mutedColor.WithAlpha(CByte(145)), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            top += allowedHeight
        End If

        top += gap
        Dim browseWidth As Single = ResolveBrowseButtonWidth(buttonPaint, dpi)
        Dim browseRect As SKRect = New SKRect(centerX - browseWidth * 0.5F, top, centerX + browseWidth * 0.5F, top + buttonHeight)
        DrawBrowseButton(canvas, ctx, PixelSnap.SnapRect(browseRect, dpi), dpi, buttonPaint)
        ' Continues from the snapped rectangle that DrawBrowseButton stored, so the summary
        ' spacing matches what was actually drawn.
        top = _browseRect.Bottom
        If summaryHeight > 0.0F Then
            top += gap
            ' The summary is built from the accepted count and the latest rejection reason, and is
            ' coloured red while a rejection is pending.
            Dim summaryText As String = DRAVOLIOFileDropZonePolicy.BuildSummaryText(_acceptedPaths.Count, _lastRejectedReason)
            Dim summaryColor As SKColor = If(_lastRejectedReason.Length > 0, rejectedColor, mutedColor)
            Dim summaryRect As SKRect = New SKRect(layout.PrimaryRect.Left + contentPadding, top, layout.PrimaryRect.Right - contentPadding, top + summaryHeight)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, summaryText, summaryRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, summaryColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End If

        If layout.HasPreview Then
            DrawRows(canvas, ctx, layout.PreviewRect, layout.RowCapacity, dpi, isRtl)
        End If
    End Sub

    Private Function ResolveBrowseButtonWidth(buttonTextPaint As SKPaint, dpi As Single) As Single
        Dim textWidth As Single = If(buttonTextPaint Is Nothing, 0.0F, buttonTextPaint.MeasureText(_browseActionText))
        ' The button is the label width plus 28 scaled units of padding, but at least 108. Example
        ' at dpi 1: a 70-wide label gives 108, and a 100-wide label gives 128.
        Return Math.Max(108.0F * dpi, textWidth + 28.0F * dpi)
    End Function

    Private Sub DrawBrowseButton(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, buttonTextPaint As SKPaint)
        ' The rectangle is stored before the size check so hover and click tests always use the
        ' latest layout, even when it is too small to draw.
        _browseRect = rect
        If _browseRect.Width <= 1.0F OrElse _browseRect.Height <= 1.0F Then Return

        Dim fillAlpha As Byte = 36
        ' Pressed takes precedence over hover, giving fill alphas of 82 pressed, 58 hovered and 36
        ' idle.
        If _pressedBrowse Then
            fillAlpha = 82
        ElseIf _hoverBrowse Then
            fillAlpha = 58
        End If
        Dim accent As SKColor = DRAVOLIOFileDropZonePolicy.ResolveAccentColor(ctx)
        ' The radius is half the height, capped at 12 scaled units; the default 32-unit height
        ' gives min(16, 12) = 12.
        Dim radius As Single = Math.Min(_browseRect.Height * 0.5F, 12.0F * dpi)
        Using surface As SKPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(fillAlpha)}
            canvas.DrawRoundRect(_browseRect, radius, radius, surface)
        End Using
        Using border As SKPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(CByte(90))}
            canvas.DrawRoundRect(_browseRect, radius, radius, border)
        End Using
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _browseActionText, _browseRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.[Button], DRAVOLIOFileDropZonePolicy.ResolveTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
    End Sub

    Private Sub DrawRows(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, previewRect As SKRect, rowCapacity As Integer, dpi As Single, isRtl As Boolean)
        _rowHits.Clear()
        If ctx.Typography Is Nothing OrElse _rows.Count = 0 OrElse rowCapacity <= 0 OrElse previewRect.IsEmpty Then Return

        Dim rowHeight As Single = 24.0F * dpi
        Dim rowGap As Single = 4.0F * dpi
        ' Only the newest rows are shown, taken from the end of the log.
        Dim visibleRows As Integer = Math.Min(rowCapacity, _rows.Count)
        If visibleRows <= 0 Then Return

        Dim hiddenCount As Integer = Math.Max(0, _rows.Count - visibleRows)
        Dim y As Single = previewRect.Top
        ' When rows are hidden, the first slot becomes a "+N more" row. N counts the displaced
        ' slot too. Example: 10 rows with capacity 4 gives hidden 6, the label "+7 more", then
        ' rows 7 to 9. With capacity 1 no overflow row is drawn and only the newest row shows.
        If hiddenCount > 0 AndAlso visibleRows > 1 Then
            DrawOverflowRow(canvas, ctx, previewRect, y, hiddenCount + 1, dpi, isRtl)
            y += rowHeight + rowGap
            visibleRows = visibleRows - 1
        End If

        Dim start As Integer = Math.Max(0, _rows.Count - visibleRows)
        For i As Integer = 0 To visibleRows - 1
            Dim index As Integer = start + i
            If index < 0 OrElse index >= _rows.Count Then Continue For
            DrawFileRow(canvas, ctx, previewRect, y, _rows(index), dpi, isRtl)
            y += rowHeight + rowGap
            ' Rows advance by 28 scaled units, and the loop stops once the next row would start
            ' past the preview bottom plus one gap.
            If y > previewRect.Bottom + rowGap Then Exit For
        Next
    End Sub

    Private Sub DrawOverflowRow(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, previewRect As SKRect, y As Single, hiddenCount As Integer, dpi As Single, isRtl As Boolean)
        ' Built with the invariant culture so the count does not pick up locale digit formatting.
        Dim text As String = "+" & hiddenCount.ToString(CultureInfo.InvariantCulture) & " more"
        Dim rowRect As SKRect = PixelSnap.SnapRect(New SKRect(previewRect.Left, y, previewRect.Right, y + 24.0F * dpi), dpi)
        ' Overflow rows use the muted tone and are never hovered, and they register no hit area.
        DrawPreviewRowSurface(canvas, rowRect, DRAVOLIOFileDropZonePolicy.ResolveMutedTextColor(ctx), dpi, False)
        Dim textRect As SKRect = New SKRect(previewRect.Left + 10.0F * dpi, y, previewRect.Right - 10.0F * dpi, y + 24.0F * dpi)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOFileDropZonePolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
    End Sub

    Private Sub DrawFileRow(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, previewRect As SKRect, y As Single, row As FileDropRow, dpi As Single, isRtl As Boolean)
        Dim rowRect As SKRect = PixelSnap.SnapRect(New SKRect(previewRect.Left, y, previewRect.Right, y + 24.0F * dpi), dpi)
        If rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then Return

        Dim accent As SKColor = DRAVOLIOFileDropZonePolicy.ResolveAccentColor(ctx)
        Dim rejectedColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveRejectedColor(ctx)
        Dim mutedColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveMutedTextColor(ctx)
        Dim tone As SKColor = If(row.Accepted, accent, rejectedColor)
        ' The row's position in the accepted list is looked up on every paint. Because indices
        ' shift after removals, recomputing them keeps the close buttons pointing at the right
        ' file. Rejected rows get -1 and have no close button.
        Dim acceptedIndex As Integer = If(row.Accepted, FindAcceptedPathIndex(row.Path), -1)
        Dim hovered As Boolean = acceptedIndex >= 0 AndAlso acceptedIndex = _hoverRemoveIndex
        DrawPreviewRowSurface(canvas, rowRect, tone, dpi, hovered)

        Dim leadingPadding As Single = 10.0F * dpi
        Dim iconSize As Single = 16.0F * dpi
        Dim removeSize As Single = 18.0F * dpi
        Dim sideGap As Single = 8.0F * dpi
        ' In right-to-left mode the status icon moves to the right edge and the close button to
        ' the left, and the text region fills the space between them.
        Dim fileIconLeft As Single = If(isRtl, rowRect.Right - leadingPadding - iconSize, rowRect.Left + leadingPadding)
        Dim iconRect As SKRect = New SKRect(fileIconLeft, rowRect.MidY - iconSize * 0.5F, fileIconLeft + iconSize, rowRect.MidY + iconSize * 0.5F)
        DRAVOLIOIconPainter.Draw(canvas, PixelSnap.SnapRect(iconRect, dpi), dpi, If(row.Accepted, DRAVOLIOIconKind.Check, DRAVOLIOIconKind.Close), tone.WithAlpha(CByte(205)), DRAVOLIOIconStyle.Outline, Nothing)

        Dim closeRect As SKRect = SKRect.Empty
        Dim textLeft As Single
        Dim textRight As Single
        If isRtl Then
            textRight = iconRect.Left - sideGap
            textLeft = rowRect.Left + leadingPadding
            If acceptedIndex >= 0 Then
                closeRect = PixelSnap.SnapRect(New SKRect(rowRect.Left + leadingPadding, rowRect.MidY - removeSize * 0.5F, rowRect.Left + leadingPadding + removeSize, rowRect.MidY + removeSize * 0.5F), dpi)
                textLeft = closeRect.Right + sideGap
            End If
        Else
            textLeft = iconRect.Right + sideGap
            textRight = rowRect.Right - leadingPadding
            If acceptedIndex >= 0 Then
                closeRect = PixelSnap.SnapRect(New SKRect(rowRect.Right - leadingPadding - removeSize, rowRect.MidY - removeSize * 0.5F, rowRect.Right - leadingPadding, rowRect.MidY + removeSize * 0.5F), dpi)
                textRight = closeRect.Left - sideGap
            End If
        End If

        If acceptedIndex >= 0 Then
            DrawCloseGlyph(canvas, closeRect, dpi, tone, acceptedIndex = _pressedRemoveIndex, acceptedIndex = _hoverRemoveIndex)
            ' A hit area is registered only for accepted rows, pairing the accepted index with the
            ' snapped close rectangle later read by HitTestRemoveIndex.
            _rowHits.Add(New FileDropRowHit(acceptedIndex, rowRect, closeRect))
        End If

        Dim text As String = DRAVOLIOFileDropZonePolicy.FileName(row.Path)
        ' Rejected rows append their reason after the file name so the cause is visible in the
        ' list.
        If Not row.Accepted AndAlso row.Reason.Length > 0 Then text = text & " — " & row.Reason
        ' The right edge is kept at or after the left edge so a crowded row produces an empty text
        ' rectangle, never an inverted one.
        Dim textRect As SKRect = New SKRect(textLeft, rowRect.Top, Math.Max(textLeft, textRight), rowRect.Bottom)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, If(row.Accepted, mutedColor, rejectedColor), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
    End Sub

    Private Shared Sub DrawPreviewRowSurface(canvas As SKCanvas, rowRect As SKRect, tone As SKColor, dpi As Single, hovered As Boolean)
        Dim radius As Single = 9.0F * dpi
        ' Hovered rows use fill alpha 44 instead of 26; the border alpha is fixed at 54.
        Dim fillAlpha As Byte = If(hovered, CByte(44), CByte(26))
        Using surface As SKPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = tone.WithAlpha(fillAlpha)}
            canvas.DrawRoundRect(rowRect, radius, radius, surface)
        End Using
        Using border As SKPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = tone.WithAlpha(CByte(54))}
            canvas.DrawRoundRect(rowRect, radius, radius, border)
        End Using
    End Sub

    Private Shared Sub DrawCloseGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, tone As SKColor, pressed As Boolean, hovered As Boolean)
        If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
        Dim alpha As Byte = If(pressed OrElse hovered, CByte(76), CByte(42))
        Using surface As SKPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = tone.WithAlpha(alpha)}
            canvas.DrawOval(rect, surface)
        End Using

        ' The cross is inset 5.4 scaled units on each side. On the 18-unit remove button that
        ' leaves a 7.2-unit cross centered on the circle.
        Dim stroke As Single = 5.4F * dpi
        Using glyph As SKPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 1.15F * dpi), .StrokeCap = SKStrokeCap.Round, .Color = tone.WithAlpha(CByte(218))}
            canvas.DrawLine(rect.Left + stroke, rect.Top + stroke, rect.Right - stroke, rect.Bottom - stroke, glyph)
            canvas.DrawLine(rect.Right - stroke, rect.Top + stroke, rect.Left + stroke, rect.Bottom - stroke, glyph)
        End Using
    End Sub

    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        Dim nextHover As Boolean = _browseRect.Contains(ptPx.X, ptPx.Y)
        Dim nextRemove As Integer = HitTestRemoveIndex(ptPx)
        ' Repaints only when the hovered target actually changes, so ordinary pointer motion does
        ' not trigger redraws.
        If nextHover = _hoverBrowse AndAlso nextRemove = _hoverRemoveIndex Then Return
        _hoverBrowse = nextHover
        _hoverRemoveIndex = nextRemove
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then Return False
        ' Close buttons are tested before the browse button, so a press on a row's remove control
        ' never also arms Browse.
        _pressedRemoveIndex = HitTestRemoveIndex(ptPx)
        If _pressedRemoveIndex >= 0 Then
            _pressedBrowse = False
            InvalidateVisual()
            Return True
        End If

        _pressedBrowse = _browseRect.Contains(ptPx.X, ptPx.Y)
        If _pressedBrowse Then
            InvalidateVisual()
            Return True
        End If
        ' Presses in the empty drop area still return True, while points outside it return False.
        Return _dropRect.Contains(ptPx.X, ptPx.Y)
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then Return False
        Dim pressedRemove As Integer = _pressedRemoveIndex
        ' Pressed state is cleared before acting, so a removal or a Browse event handler sees a
        ' settled control.
        _pressedRemoveIndex = -1
        If pressedRemove >= 0 Then
            ' The file is removed only if the release lands on the same close button it was
            ' pressed on; dragging off cancels the removal.
            If HitTestRemoveIndex(ptPx) = pressedRemove Then RemoveFileAt(pressedRemove)
            InvalidateVisual()
            Return True
        End If

        Dim pressed As Boolean = _pressedBrowse
        _pressedBrowse = False
        If pressed AndAlso _browseRect.Contains(ptPx.X, ptPx.Y) Then
            RaiseBrowseRequestedSafe()
            InvalidateVisual()
            Return True
        End If
        ' A press that started on Browse but ended elsewhere still repaints, to clear the pressed
        ' look, and is reported as handled.
        If pressed Then
            InvalidateVisual()
            Return True
        End If
        Return False
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        ' Returns early when nothing is highlighted or pressed, avoiding a needless repaint on
        ' every leave.
        If Not _hoverBrowse AndAlso Not _pressedBrowse AndAlso _hoverRemoveIndex < 0 AndAlso _pressedRemoveIndex < 0 Then Return
        _hoverBrowse = False
        _pressedBrowse = False
        _hoverRemoveIndex = -1
        _pressedRemoveIndex = -1
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        _hoverBrowse = False
        _pressedBrowse = False
        _hoverRemoveIndex = -1
        _pressedRemoveIndex = -1
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Losing focus cancels pending presses but keeps hover, since the pointer may still be over
    ''' the control.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        _pressedBrowse = False
        _pressedRemoveIndex = -1
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        If Not Enabled Then Return False
        Select Case keyCode
            ' Keyboard activation asks the host to open its picker, the same as clicking Browse.
            Case Keys.Enter, Keys.Space
                RaiseBrowseRequestedSafe()
                Return True
            Case Keys.Back, Keys.Delete
                ' Backspace or Delete removes the most recently accepted file. With no files the
                ' key falls through and returns False.
                If _acceptedPaths.Count > 0 Then
                    RemoveFileAt(_acceptedPaths.Count - 1)
                    Return True
                End If
        End Select
        Return False
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
    End Function

    Private Function HitTestRemoveIndex(point As SKPoint) As Integer
        ' Tests against rectangles from the last paint, and the first matching close button wins.
        If _rowHits.Count = 0 Then Return -1
        For Each hit As FileDropRowHit In _rowHits
            If hit IsNot Nothing AndAlso hit.FileIndex >= 0 AndAlso hit.CloseRect.Contains(point.X, point.Y) Then Return hit.FileIndex
        Next
        Return -1
    End Function

    Private Function FindAcceptedPathIndex(path As String) As Integer
        ' Normalizes with the same policy used on accept, so stored paths and row paths compare on
        ' equal terms.
        Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeFilePath(path)
        If normalized.Length = 0 Then Return -1
        For i As Integer = 0 To _acceptedPaths.Count - 1
            If String.Equals(_acceptedPaths(i), normalized, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Private Function TryAcceptFile(path As String) As Boolean
        ' Checks run in a fixed order, and the first failure gives the reason: empty path,
        ' single-selection limit, the 64-file cap, duplicate, then extension. Example: in single
        ' mode with one file present, a duplicate is reported as "Only one file is allowed", not
        ' "Already added".
        Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeFilePath(path)
        If normalized.Length = 0 Then
            RememberRejected(path, "Empty path")
            Return False
        End If
        If Not _multipleSelection AndAlso _acceptedPaths.Count >= 1 Then
            RememberRejected(normalized, "Only one file is allowed")
            Return False
        End If
        If _acceptedPaths.Count >= 64 Then
            RememberRejected(normalized, "File limit reached")
            Return False
        End If
        For Each existing As String In _acceptedPaths
            ' The duplicate check ignores case, so two normalized paths that differ only in letter
            ' case count as the same file.
            If String.Equals(existing, normalized, StringComparison.OrdinalIgnoreCase) Then
                RememberRejected(normalized, "Already added")
                Return False
            End If
        Next
        If Not DRAVOLIOFileDropZonePolicy.IsExtensionAllowed(normalized, _allowedExtensions) Then
            RememberRejected(normalized, "File type not allowed")
            Return False
        End If

        _acceptedPaths.Add(normalized)
        _rows.Add(New FileDropRow(normalized, True, String.Empty))
        ' A successful accept clears the pending rejection, which returns the border and summary
        ' to their normal colours.
        _lastRejectedReason = String.Empty
        TrimRows()
        Return True
    End Function

    Private Sub RememberRejected(path As String, reason As String)
        ' The normalized path is shown when available; otherwise a fixed placeholder label is used
        ' so the row is never blank.
        Dim display As String = DRAVOLIOFileDropZonePolicy.NormalizeFilePath(path)
        If display.Length = 0 Then display = "Rejected file"
        _lastRejectedReason = If(reason, String.Empty)
        _rows.Add(New FileDropRow(display, False, _lastRejectedReason))
        TrimRows()
    End Sub

    Private Sub TrimRows()
        ' A 68-row log leaves room for all 64 possible accepted files plus a few recent rejections
        ' before the oldest rows are dropped.
        Dim maxRows As Integer = 68
        While _rows.Count > maxRows
            _rows.RemoveAt(0)
        End While
    End Sub

    Private Sub RaiseBrowseRequestedSafe()
        ' Handlers run synchronously on the calling thread; when no handler is attached,
        ' RaiseEvent does nothing.
        RaiseEvent BrowseRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub RaiseFilesChangedSafe()
        RaiseEvent FilesChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Hit record built during painting. FileIndex is a position in _acceptedPaths at paint time,
    ''' and CloseRect is the snapped remove-button area.
    ''' </summary>
    Private NotInheritable Class FileDropRowHit
        Friend Sub New(fileIndex As Integer, rowRect As SKRect, closeRect As SKRect)
            Me.FileIndex = fileIndex
            Me.RowRect = rowRect
            Me.CloseRect = closeRect
        End Sub

        Friend ReadOnly Property FileIndex As Integer
        Friend ReadOnly Property RowRect As SKRect
        Friend ReadOnly Property CloseRect As SKRect
    End Class
End Class
End Namespace
