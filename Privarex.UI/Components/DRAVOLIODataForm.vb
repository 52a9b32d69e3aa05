' Displays a card of labeled field rows under a title, an optional description and a count
' summary, and lets the user highlight one row with the mouse or the keyboard. Fields come from a
' DRAVOLIODataForm builder snapshot or from AddField, are capped at 80, and are normalized into
' private FieldEntry objects. Every collection change clamps the focused index, requests a
' size-affecting layout refresh, raises FieldsChanged and repaints, in that order. Measurement
' estimates height in dip from the field count and compact mode, while Render takes pixel metrics
' from a layout plan chosen for the current bounds. Render stores each drawn row's rectangle so a
' later mouse hit can map a point back to a field index, and keyboard keys move that same index.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Localization
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Only the field list, the header text, compact mode and the focused row index are state of
    ''' its own; everything else is recomputed on each measure or paint.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODataForm
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type when the class is first used and shared by all instances;
        ''' Render asserts it is consumable before each frame is drawn.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODataForm))

        ''' <summary>
        ''' Ordered rows as shown on screen; index i here is also row i in _lastFieldRects and the
        ''' value stored in _focusedFieldIndex. SetFields and AddField both stop adding at 80
        ''' entries.
        ''' </summary>
        Private ReadOnly _fields As New List(Of FieldEntry)()
        ''' <summary>
        ''' Initial title; the Title setter passes the same text to NormalizeText as its fallback.
        ''' </summary>
        Private _title As String = "Data form"
        ''' <summary>
        ''' Initial description, non-empty, so the measured header includes the description line
        ''' until Description is set to something that normalizes to empty.
        ''' </summary>
        Private _description As String =
            "Application-owned fields shown through a Privarex UI visual form surface."
        Private _compact As Boolean
        ''' <summary>
        ''' -1 means no row is highlighted; otherwise it is kept between 0 and FieldCount - 1 by
        ''' NormalizeFieldIndex after every change.
        ''' </summary>
        Private _focusedFieldIndex As Integer = -1
        ''' <summary>
        ''' Pixel rectangles of the rows painted by the last DrawRows call, used by HitFieldIndex.
        ''' It can be shorter than _fields when rows were clipped, and it stays empty until the
        ''' first paint, so clicks made before that hit nothing.
        ''' </summary>
        Private _lastFieldRects As SKRect() = Array.Empty(Of SKRect)()
        ''' <summary>
        ''' Lets Dispose run its body once per instance even if called again.
        ''' </summary>
        Private _disposedLocal As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Builds a form and, when a configure callback is given, fills a fresh builder through it
        ''' and loads the result with SetFields. Without a callback no fields are set and
        ''' FieldsChanged is not raised.
        ''' </summary>
        Public Shared Function Create(Optional configure As Action(Of DRAVOLIOFormBuilder) = Nothing) As DRAVOLIODataForm
            Dim form As New DRAVOLIODataForm()

            If configure IsNot Nothing Then
                Dim builder As New DRAVOLIOFormBuilder()
                configure(builder)
                form.SetFields(builder)
            End If

            Return form
        End Function

        Public Event FieldsChanged As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' The fallback passed here is the same text as the initial title, so a value that
                ' normalizes to nothing brings back the default heading.
                Dim normalized = DRAVOLIOFormBuilder.NormalizeText(value, "Data form")

                ' An ordinal comparison means only a real text change costs a layout refresh and a
                ' repaint; setting the same title again does nothing.
                If Not String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    _title = normalized
                    ' Title height is part of CalculateDesiredHeightDip's header block, so the
                    ' change is reported as size-affecting before repainting.
                    RequestSizeLayoutRefreshForSizeAffectingChange(
                        NameOf(DRAVOLIODataForm) & "." & NameOf(Title))
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                ' Unlike Title, the fallback here is empty, and an empty description removes both
                ' its measured 25 dip and its painted line.
                Dim normalized = DRAVOLIOFormBuilder.NormalizeText(value, String.Empty)

                If Not String.Equals(_description, normalized, StringComparison.Ordinal) Then
                    _description = normalized
                    RequestSizeLayoutRefreshForSizeAffectingChange(
                        NameOf(DRAVOLIODataForm) & "." & NameOf(Description))
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Compact changes the measured row height from 48 to 40 dip and is also passed to the
        ''' layout plan on every Render.
        ''' </summary>
        Public Property Compact As Boolean
            Get
                Return _compact
            End Get
            Set(value As Boolean)
                If _compact = value Then
                    Return
                End If

                _compact = value
                RequestSizeLayoutRefreshForSizeAffectingChange(
                    NameOf(DRAVOLIODataForm) & "." & NameOf(Compact))
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        ''' <summary>
        ''' Replaces all fields with the builder's snapshot; a Nothing builder simply clears the
        ''' form. The list is cleared before the builder is read, and FieldsChanged is raised even
        ''' when both old and new lists are empty.
        ''' </summary>
        Public Function SetFields(builder As DRAVOLIOFormBuilder) As DRAVOLIODataForm
            _fields.Clear()

            If builder IsNot Nothing Then
                ' Entries past the 80th are dropped quietly; the builder itself is left unchanged.
                For Each fieldDraft In builder.Snapshot()
                    If _fields.Count >= 80 Then
                        Exit For
                    End If

                    _fields.Add(New FieldEntry(
                        fieldDraft.Label,
                        fieldDraft.ValueText,
                        fieldDraft.Kind,
                        fieldDraft.State,
                        fieldDraft.HelperText,
                        fieldDraft.Required))
                Next
            End If

            ' Must run after the list is rebuilt, since the old focused index may now be past the
            ' end; for example, focus on row 6 becomes row 2 when three fields are loaded.
            NormalizeFocusedFieldAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange(
                NameOf(DRAVOLIODataForm) & "." & NameOf(SetFields))
            RaiseFieldsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Appends one field and returns the form for chaining. When 80 fields already exist the
        ''' call returns without any change, event or repaint.
        ''' </summary>
        Public Function AddField(
                label As String,
                valueText As String,
                Optional kind As DRAVOLIODataFormFieldKind = DRAVOLIODataFormFieldKind.Text,
                Optional state As DRAVOLIODataFormFieldState = DRAVOLIODataFormFieldState.Normal,
                Optional helperText As String = "",
                Optional required As Boolean = False) As DRAVOLIODataForm

            If _fields.Count >= 80 Then
                Return Me
            End If

            ' A required field left in the Normal state is shown in the Required state; any other
            ' explicit state, such as Error, is kept as given.
            Dim normalizedState As DRAVOLIODataFormFieldState =
                If(required AndAlso state = DRAVOLIODataFormFieldState.Normal,
                   DRAVOLIODataFormFieldState.Required,
                   state)

            ' FieldEntry normalizes the values again through the field policy, so the stored state
            ' may still differ from normalizedState.
            _fields.Add(New FieldEntry(label, valueText, kind, normalizedState, helperText, required))
            NormalizeFocusedFieldAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange(
                NameOf(DRAVOLIODataForm) & "." & NameOf(AddField))
            RaiseFieldsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Returns early on an empty list, so clearing an empty form raises no FieldsChanged and
        ''' requests no layout.
        ''' </summary>
        Public Function ClearFields() As DRAVOLIODataForm
            If _fields.Count = 0 Then
                Return Me
            End If

            _fields.Clear()
            ' With no fields the focused index becomes -1 and the cached row rectangles are
            ' emptied, so old click targets cannot map to rows that are gone.
            NormalizeFocusedFieldAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange(
                NameOf(DRAVOLIODataForm) & "." & NameOf(ClearFields))
            RaiseFieldsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Out-of-range indexes return an empty string instead of throwing, so callers cannot tell
        ''' a missing field from an empty label.
        ''' </summary>
        Public Function GetFieldLabel(index As Integer) As String
            Return If(index < 0 OrElse index >= _fields.Count, String.Empty, _fields(index).Label)
        End Function

        ''' <summary>
        ''' Returns the stored value text, not the placeholder that DrawFieldRow shows for an empty
        ''' value.
        ''' </summary>
        Public Function GetFieldValue(index As Integer) As String
            Return If(index < 0 OrElse index >= _fields.Count, String.Empty, _fields(index).ValueText)
        End Function

        ''' <summary>
        ''' Fluent wrappers go through the property setters, so they get the same normalization,
        ''' change check and refresh.
        ''' </summary>
        Public Function WithTitle(title As String) As DRAVOLIODataForm
            Me.Title = title
            Return Me
        End Function

        Public Function WithDescription(description As String) As DRAVOLIODataForm
            Me.Description = description
            Return Me
        End Function

        Public Function WithCompact(Optional compact As Boolean = True) As DRAVOLIODataForm
            Me.Compact = compact
            Return Me
        End Function

        ''' <summary>
        ''' Stores the size intent that measurement and the responsive layout in Render both read
        ''' through SizeIntent.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIODataForm
            SetSize(sizeIntent)
            Return Me
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Skips the base dispose on repeated calls, so base cleanup runs at most once.
            If _disposedLocal Then
                Return
            End If

            _disposedLocal = True
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Both layout entry points run the full intrinsic measurement against the current
        ''' SizeIntent and return one part of the result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetPreferredLayoutSize

            Dim measured = MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent)
            Return measured.DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetMinLayoutSize

            Dim measured = MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent)
            Return measured.MinSize
        End Function

        ''' <summary>
        ''' The desired size is a fixed 720 dip wide by the height from CalculateDesiredHeightDip;
        ''' the minimum comes from the shared size tokens and the maximum is 920 dip wide with no
        ''' height limit. The resolver then applies the intent, context and padding and may grow
        ''' either axis.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim fallbackHeight = CalculateDesiredHeightDip()
            Dim fallbackDesiredDip = New SKSize(720.0F, fallbackHeight)
            Dim fallbackMinDip = New SKSize(DRAVOLIOControlSizeTokens.DataFormMinWidthDip,
                                            DRAVOLIOControlSizeTokens.DataFormMinHeightDip)
            ' The inset is built from 18 dip and the ring inner metric and handed to the resolver
            ' with the measured sizes.
            Dim padding = New DRAVOLIOLayoutInset(18.0F, DRAVOLIOControlMetrics.RingInnerDip, 18.0F, DRAVOLIOControlMetrics.RingInnerDip)

            Return DRAVOLIOSizeResolver.FromMeasured(
                fallbackDesiredDip,
                fallbackMinDip,
                New SKSize(920.0F, Single.PositiveInfinity),
                intent,
                sizeContext,
                canGrowWidth:=True,
                canGrowHeight:=True,
                padding:=padding)
        End Function

        ''' <summary>
        ''' Estimates height in dip from fixed pieces instead of the pixel plan Render uses. For
        ''' example, with a description, three fields and compact off: header 32+24+25+22+14 = 117,
        ''' rows 3 × 48 = 144, gaps 2 × 8 = 16, total 277.
        ''' </summary>
        Private Function CalculateDesiredHeightDip() As Single
            Dim headerHeight As Single = 32.0F
            headerHeight += 24.0F
            If _description.Length > 0 Then
                headerHeight += 25.0F
            End If

            headerHeight += 22.0F
            headerHeight += 14.0F

            ' An empty form still reserves one row, the one that shows the "No form fields" text,
            ' so with no description it measures 92 + 48 = 140.
            Dim rowCount As Integer = Math.Max(1, _fields.Count)
            Dim rowsHeight As Single = rowCount * ResolveRowHeightDip()
            Dim rowGaps As Single = Math.Max(0, rowCount - 1) * 8.0F

            ' The 96 dip floor only applies when the sum would be smaller, which the fixed header
            ' and one row already exceed.
            Return Math.Max(
                96.0F,
                headerHeight + rowsHeight + rowGaps)
        End Function

        ''' <summary>
        ''' Used only for measuring; Render takes its row height from the layout plan instead.
        ''' </summary>
        Private Function ResolveRowHeightDip() As Single
            Return If(_compact, 40.0F, 48.0F)
        End Function

        ''' <summary>
        ''' With no measure context the default from EnsureContext is used, so measuring can run
        ''' before the control is placed in a layout.
        ''' </summary>
        Private Shared Function CreateSizeContext(
                context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext

            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Paints in order: surface, header, then rows in whatever height the header leaves. Bounds
        ''' of one pixel or less, or a missing canvas or theme, skip the frame; the cached row
        ''' rectangles are then left as they were.
        ''' </summary>
        Protected Overrides Sub Render(
                canvas As SKCanvas,
                ctx As DRAVOLIOThemeContext,
                pixelBounds As SKRect)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse
                    pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then

                Return
            End If

            _contract.AssertConsumable()

            ' Snapping the bounds once here keeps the surface, header and row edges on the same
            ' pixel grid.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim snappedBounds = PixelSnap.SnapRect(pixelBounds, dpi)

            ' The plan is chosen from the snapped bounds and size intent using the plan's
            ' thresholds, so narrow or short bounds can switch off parts such as the description,
            ' summary or helper text, or stack label above value.
            Dim responsive = DRAVOLIOResponsiveLayoutResolver.FromTheme(
                ctx, snappedBounds, SizeIntent, DRAVOLIODataFormLayoutPlan.Thresholds)
            Dim layout = DRAVOLIODataFormLayoutPlan.Create(responsive, _compact)
            Dim radius = PixelSnap.SafeRadius(layout.RadiusPx)

            DrawSurface(canvas, ctx, snappedBounds, radius, dpi)

            Dim content = New SKRect(
                snappedBounds.Left + layout.PaddingHorizontalPx,
                snappedBounds.Top + layout.PaddingVerticalPx,
                snappedBounds.Right - layout.PaddingHorizontalPx,
                snappedBounds.Bottom - layout.PaddingVerticalPx)

            ' Padding can use up a small area completely; then only the surface is drawn and no
            ' rows are laid out.
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
                Return
            End If

            ' DrawHeader returns the y coordinate where rows begin, which already includes the
            ' header bottom gap.
            Dim headerBottom = DrawHeader(canvas, ctx, content, dpi, layout)
            Dim rowsBounds = New SKRect(
                content.Left,
                headerBottom,
                content.Right,
                content.Bottom)

            ' Right-to-left is read from the current localization on every paint, so a culture
            ' change shows up on the next repaint without other notice.
            DrawRows(canvas, ctx, rowsBounds, dpi, ResolveRightToLeft(), layout)
        End Sub

        Private Sub DrawSurface(
                canvas As SKCanvas,
                ctx As DRAVOLIOThemeContext,
                bounds As SKRect,
                radius As Single,
                dpi As Single)

            ' If the shared material gateway draws the card surface it returns True and the plain
            ' fill and border below are skipped.
            If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawCardViewportSurface(
                    canvas,
                    ctx,
                    bounds,
                    "auto",
                    dpi,
                    radius,
                    1.0F,
                    3,
                    2,
                    DRAVOLIOSurfaceFrameStrength.Level3) Then

                Return
            End If

            ' Fallback surface: a faint surface-colored fill at alpha 30 with an accent outline at
            ' alpha 42, the stroke never thinner than one pixel.
            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSurfaceColor(ctx).WithAlpha(30)
            }
                canvas.DrawRoundRect(bounds, radius, radius, fill)
            End Using

            Using border As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = ResolveAccentColor(ctx).WithAlpha(42)
            }
                canvas.DrawRoundRect(bounds, radius, radius, border)
            End Using
        End Sub

        ''' <summary>
        ''' Stacks title, optional description and optional summary from the top of the content
        ''' area, each placed below the previous bottom plus its plan gap, and returns the top edge
        ''' for the rows.
        ''' </summary>
        Private Function DrawHeader(
                canvas As SKCanvas,
                ctx As DRAVOLIOThemeContext,
                content As SKRect,
                dpi As Single,
                plan As DRAVOLIODataFormLayoutPlan) As Single

            ' Header lines align to the leading edge, right for right-to-left cultures and left
            ' otherwise.
            Dim textAlign = If(
                ResolveRightToLeft(),
                TypographyTextPrimitives.TextAlign.Right,
                TypographyTextPrimitives.TextAlign.Left)

            Dim titleBounds = New SKRect(
                content.Left,
                content.Top,
                content.Right,
                content.Top + plan.HeaderTitleHeightPx)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _title,
                titleBounds,
                dpi,
                DRAVOLIOTextStyle.Header,
                ResolvePrimaryTextColor(ctx).WithAlpha(226),
                textAlign)

            ' Tracks the running bottom of what has been drawn; the name stays the same even after
            ' the summary line is added.
            Dim descriptionBottom = titleBounds.Bottom

            ' The description needs both non-empty text and a plan that allows it, so the text can
            ' be set yet hidden at small sizes.
            If _description.Length > 0 AndAlso plan.ShowDescription Then
                descriptionBottom += plan.HeaderGapPx
                Dim descriptionBounds = New SKRect(
                    content.Left,
                    descriptionBottom,
                    content.Right,
                    descriptionBottom + plan.HeaderDescriptionHeightPx)

                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    _description,
                    descriptionBounds,
                    dpi,
                    DRAVOLIOTextStyle.Small,
                    ResolveMutedTextColor(ctx).WithAlpha(160),
                    textAlign)
                descriptionBottom = descriptionBounds.Bottom
            End If

            If plan.ShowSummary Then
                descriptionBottom += plan.SummaryGapPx
                Dim summaryBounds = New SKRect(
                    content.Left,
                    descriptionBottom,
                    content.Right,
                    descriptionBottom + plan.SummaryHeightPx)

                ' The summary is built again on every paint, so field changes show up without any
                ' cached text to update.
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    BuildFormSummaryText(),
                    summaryBounds,
                    dpi,
                    DRAVOLIOTextStyle.Tiny,
                    ResolveMutedTextColor(ctx).WithAlpha(160),
                    textAlign)
                descriptionBottom = summaryBounds.Bottom
            End If

            Return descriptionBottom + plan.HeaderBottomGapPx
        End Function

        ''' <summary>
        ''' Lays rows top to bottom with the plan's row height and gap and records each drawn row's
        ''' rectangle for hit testing. Rows that do not fit are not drawn and get no rectangle, so
        ''' they cannot be clicked.
        ''' </summary>
        Private Sub DrawRows(
                canvas As SKCanvas,
                ctx As DRAVOLIOThemeContext,
                rowsBounds As SKRect,
                dpi As Single,
                rtl As Boolean,
                plan As DRAVOLIODataFormLayoutPlan)

            Dim rowHeight As Single = plan.RowHeightPx
            Dim y As Single = rowsBounds.Top
            Dim rects As New List(Of SKRect)()

            ' An empty form draws one placeholder row, no taller than the available space, and
            ' clears the hit rectangles so clicks find no row.
            If _fields.Count = 0 Then
                _lastFieldRects = Array.Empty(Of SKRect)()
                Dim emptyRect = New SKRect(
                    rowsBounds.Left,
                    y,
                    rowsBounds.Right,
                    Math.Min(rowsBounds.Bottom, y + rowHeight))
                ' Passing Nothing as the field makes DrawFieldRow draw the background and the "No
                ' form fields" text; index 0 does not make it focused because focus needs a field.
                DrawFieldRow(canvas, ctx, emptyRect, Nothing, 0, dpi, rtl, plan)
                Return
            End If

            For index As Integer = 0 To _fields.Count - 1
                ' A row may overrun the bottom by at most half a pixel, which allows rounding
                ' error. For example, with bottom 200, rows of 48 and gaps of 8, rows start at 0,
                ' 56, 112; the next row at 168 would end at 216 and is not drawn.
                If y + rowHeight > rowsBounds.Bottom + 0.5F Then
                    Exit For
                End If

                Dim rowRect = New SKRect(rowsBounds.Left, y, rowsBounds.Right, y + rowHeight)
                DrawFieldRow(canvas, ctx, rowRect, _fields(index), index, dpi, rtl, plan)
                rects.Add(rowRect)
                y = rowRect.Bottom + plan.RowGapPx
            Next

            ' Replaced as a whole, so a row that no longer fits after a resize also stops taking
            ' clicks.
            _lastFieldRects = rects.ToArray()
        End Sub

        ''' <summary>
        ''' Draws one row: a rounded background, a focus border, a state-colored accent bar, then
        ''' label, value and optional helper text placed by the plan and text direction. Rows of one
        ''' pixel or less are skipped entirely.
        ''' </summary>
        Private Sub DrawFieldRow(
                canvas As SKCanvas,
                ctx As DRAVOLIOThemeContext,
                rowRect As SKRect,
                field As FieldEntry,
                rowIndex As Integer,
                dpi As Single,
                rtl As Boolean,
                plan As DRAVOLIODataFormLayoutPlan)

            If rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then
                Return
            End If

            Dim snapped = PixelSnap.SnapRect(rowRect, dpi)
            Dim radius = PixelSnap.SafeRadius(plan.RowRadiusPx)
            ' A row is shown as focused only while the control itself has keyboard focus, so the
            ' focused index survives losing focus but its highlight does not.
            Dim focused As Boolean = field IsNot Nothing AndAlso rowIndex = _focusedFieldIndex AndAlso HasKeyboardFocus
            ' Alternating alpha, 20 for even and 28 for odd rows, gives light zebra striping; a
            ' focused row is raised to at least 42.
            Dim fillAlpha As Byte = If((rowIndex Mod 2 = 0), CByte(20), CByte(28))

            If focused Then
                fillAlpha = CByte(Math.Max(CInt(fillAlpha), 42))
            End If

            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSurfaceColor(ctx).WithAlpha(fillAlpha)
            }
                canvas.DrawRoundRect(snapped, radius, radius, fill)
            End Using

            If focused Then
                Using border As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 1.4F * dpi),
                    .Color = ResolveAccentColor(ctx).WithAlpha(132)
                }
                    canvas.DrawRoundRect(snapped, radius, radius, border)
                End Using
            End If

            If field Is Nothing Then
                DrawEmptyRow(canvas, ctx, snapped, dpi)
                Return
            End If

            Dim accentColor = ResolveStateColor(ctx, field.State)

            ' The accent bar sits on the leading edge, inset 9 dpi units top and bottom. At dpi
            ' 1.0 in left-to-right it runs from left + 1.5 to left + 4, a bar 2.5 wide.
            Dim accentRect As SKRect = If(
                rtl,
                New SKRect(snapped.Right - 4.0F * dpi, snapped.Top + 9.0F * dpi, snapped.Right - 1.5F * dpi, snapped.Bottom - 9.0F * dpi),
                New SKRect(snapped.Left + 1.5F * dpi, snapped.Top + 9.0F * dpi, snapped.Left + 4.0F * dpi, snapped.Bottom - 9.0F * dpi))

            Using accentPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accentColor.WithAlpha(205)
            }
                canvas.DrawRoundRect(PixelSnap.SnapRect(accentRect, dpi), 4.0F * dpi, 4.0F * dpi, accentPaint)
            End Using

            Dim content = New SKRect(
                snapped.Left + plan.RowPaddingHorizontalPx,
                snapped.Top + plan.RowPaddingVerticalPx,
                snapped.Right - plan.RowPaddingHorizontalPx,
                snapped.Bottom - plan.RowPaddingVerticalPx)

            ' The label column is the plan width but never more than 42% of the row content. For
            ' example, content 300 wide with a plan width of 160 gives a 126 wide label.
            Dim labelWidth As Single = Math.Min(plan.LabelColumnWidthPx, content.Width * 0.42F)
            Dim labelBounds As SKRect
            Dim valueBounds As SKRect

            ' Stacked mode puts the label in a top strip of at most 18 dpi units, or 42% of the
            ' content height if less, and the value 2 dpi units below it across the full width.
            If plan.StackLabelAndValue Then
                labelBounds = New SKRect(
                    content.Left,
                    content.Top,
                    content.Right,
                    content.Top + Math.Min(18.0F * dpi, content.Height * 0.42F))
                valueBounds = New SKRect(
                    content.Left,
                    labelBounds.Bottom + 2.0F * dpi,
                    content.Right,
                    content.Bottom)
            ElseIf rtl Then
                labelBounds = New SKRect(content.Right - labelWidth, content.Top, content.Right, content.Bottom)
                valueBounds = New SKRect(content.Left, content.Top, labelBounds.Left - 10.0F * dpi, content.Bottom)
            Else
                labelBounds = New SKRect(content.Left, content.Top, content.Left + labelWidth, content.Bottom)
                valueBounds = New SKRect(labelBounds.Right + 10.0F * dpi, content.Top, content.Right, content.Bottom)
            End If

            ' Required fields show an appended asterisk; the label text itself is not changed.
            Dim labelText = field.Label & If(field.Required, " *", String.Empty)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                labelText,
                labelBounds,
                dpi,
                DRAVOLIOTextStyle.Small,
                ResolveMutedTextColor(ctx).WithAlpha(If(field.State = DRAVOLIODataFormFieldState.Disabled, CByte(110), CByte(160))),
                If(rtl,
                   TypographyTextPrimitives.TextAlign.Right,
                   TypographyTextPrimitives.TextAlign.Left))

            Dim valueTop As Single = valueBounds.Top
            ' When helper text is shown its height is taken from the value area; the value keeps
            ' at least 12 dpi units even if that pushes the helper line into a thinner space.
            Dim valueHeight As Single = If(
                field.HelperText.Length > 0 AndAlso plan.ShowHelperText,
                valueBounds.Height - plan.HelperHeightPx,
                valueBounds.Height)

            Dim valueTextBounds = New SKRect(
                valueBounds.Left,
                valueTop,
                valueBounds.Right,
                valueTop + Math.Max(12.0F * dpi, valueHeight))

            ' An empty value shows a placeholder chosen by the field policy for the field's kind,
            ' so an empty text field and an empty date, for instance, can read differently.
            Dim valueText As String = If(
                field.ValueText.Length = 0,
                ResolveKindEmptyText(field.Kind),
                field.ValueText)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                valueText,
                valueTextBounds,
                dpi,
                DRAVOLIOTextStyle.Body,
                ResolveValueColor(ctx, field.State),
                If(rtl,
                   TypographyTextPrimitives.TextAlign.Right,
                   TypographyTextPrimitives.TextAlign.Left))

            ' Helper text fills whatever remains below the value line and is tinted with the same
            ' state color as the accent bar.
            If field.HelperText.Length > 0 AndAlso plan.ShowHelperText Then
                Dim helperBounds = New SKRect(
                    valueBounds.Left,
                    valueTextBounds.Bottom,
                    valueBounds.Right,
                    valueBounds.Bottom)

                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    field.HelperText,
                    helperBounds,
                    dpi,
                    DRAVOLIOTextStyle.Tiny,
                    ResolveStateColor(ctx, field.State).WithAlpha(160),
                    If(rtl,
                       TypographyTextPrimitives.TextAlign.Right,
                       TypographyTextPrimitives.TextAlign.Left))
            End If
        End Sub

        Private Sub DrawEmptyRow(
                canvas As SKCanvas,
                ctx As DRAVOLIOThemeContext,
                rowRect As SKRect,
                dpi As Single)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                "No form fields",
                rowRect,
                dpi,
                DRAVOLIOTextStyle.Body,
                ResolveMutedTextColor(ctx).WithAlpha(160),
                TypographyTextPrimitives.TextAlign.Center)
        End Sub

        ''' <summary>
        ''' Only one button code is handled; other buttons and disabled forms return False so the
        ''' event is not consumed. A click anywhere takes focus, and a click outside every drawn row
        ''' clears the highlighted row because HitFieldIndex returns -1.
        ''' </summary>
        Protected Overrides Function OnMouseDown(
                ctx As DRAVOLIOThemeContext,
                ptPx As SKPoint,
                button As Integer) As Boolean

            If button <> 1048576 Then
                Return False
            End If

            If Not Enabled Then
                Return False
            End If

            RequestFocus()
            SetFocusedFieldInternal(HitFieldIndex(ptPx), refreshVisual:=True)
            Return True
        End Function

        ''' <summary>
        ''' Keys act only when enabled and there is at least one field; returning True marks the key
        ''' as handled, and any other key falls through with False.
        ''' </summary>
        Protected Overrides Function OnKeyDown(
                ctx As DRAVOLIOThemeContext,
                keyCode As System.Windows.Forms.Keys) As Boolean

            If Not Enabled OrElse _fields.Count = 0 Then
                Return False
            End If

            Select Case keyCode
                ' Left and Up move back one row, Right and Down forward one, and Page keys move
                ' five; MoveFocusedField clamps or clears the result through NormalizeFieldIndex.
                Case System.Windows.Forms.Keys.Left, System.Windows.Forms.Keys.Up
                    MoveFocusedField(-1)
                    Return True
                Case System.Windows.Forms.Keys.Right, System.Windows.Forms.Keys.Down
                    MoveFocusedField(1)
                    Return True
                Case System.Windows.Forms.Keys.PageUp
                    MoveFocusedField(-5)
                    Return True
                Case System.Windows.Forms.Keys.PageDown
                    MoveFocusedField(5)
                    Return True
                Case System.Windows.Forms.Keys.Home
                    SetFocusedFieldInternal(0, refreshVisual:=True)
                    Return True
                Case System.Windows.Forms.Keys.End
                    SetFocusedFieldInternal(_fields.Count - 1, refreshVisual:=True)
                    Return True
                ' Escape clears the highlight without giving up keyboard focus.
                Case System.Windows.Forms.Keys.Escape
                    SetFocusedFieldInternal(-1, refreshVisual:=True)
                    Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        ''' <summary>
        ''' Pointer focus follows the keyboard rule, so hidden or disabled forms take neither.
        ''' </summary>
        Protected Overrides Function WantsPointerFocus() As Boolean
            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Uses rectangles from the last paint, so results match what is on screen, not the current
        ''' list; the first containing rectangle wins, and -1 means no row.
        ''' </summary>
        Private Function HitFieldIndex(ptPx As SKPoint) As Integer
            If _lastFieldRects Is Nothing Then
                Return -1
            End If

            For index As Integer = 0 To _lastFieldRects.Length - 1
                If _lastFieldRects(index).Contains(ptPx.X, ptPx.Y) Then
                    Return index
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' With nothing focused, a forward move starts just before the first row and a backward
        ''' move just after the last, so Down selects row 0 and Up selects the last row. Moving back
        ''' past row 0 gives a negative index, which clears focus instead of wrapping; for example
        ''' PageUp from row 2 gives -3, then -1. Moving past the end stops at the last row.
        ''' </summary>
        Private Sub MoveFocusedField(delta As Integer)
            If _fields.Count <= 0 Then
                Return
            End If

            Dim currentIndex As Integer = If(
                _focusedFieldIndex < 0,
                If(delta >= 0, -1, _fields.Count),
                _focusedFieldIndex)

            SetFocusedFieldInternal(currentIndex + delta, refreshVisual:=True)
        End Sub

        ''' <summary>
        ''' Only a real change in the normalized index triggers a repaint, so holding a key against
        ''' the last row does not repaint.
        ''' </summary>
        Private Sub SetFocusedFieldInternal(value As Integer, refreshVisual As Boolean)
            Dim normalized = NormalizeFieldIndex(value)
            If _focusedFieldIndex = normalized Then
                Return
            End If

            _focusedFieldIndex = normalized
            If refreshVisual Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Negative values, or any value when the list is empty, map to -1 (no focus); values past
        ''' the end clamp to the last row. For example, with 3 fields, 7 becomes 2 and -4 becomes
        ''' -1.
        ''' </summary>
        Private Function NormalizeFieldIndex(value As Integer) As Integer
            If _fields.Count <= 0 OrElse value < 0 Then
                Return -1
            End If

            If value >= _fields.Count Then
                Return _fields.Count - 1
            End If

            Return value
        End Function

        ''' <summary>
        ''' Called after every list change. Cached rectangles are cleared only when the list is
        ''' empty; otherwise they are kept until the next paint replaces them.
        ''' </summary>
        Private Sub NormalizeFocusedFieldAfterCollectionChange()
            _focusedFieldIndex = NormalizeFieldIndex(_focusedFieldIndex)

            If _fields.Count = 0 Then
                _lastFieldRects = Array.Empty(Of SKRect)()
            End If
        End Sub

        ''' <summary>
        ''' Counts a field as required if either its flag or its state says so, so one field is
        ''' counted once even when both apply. Issues are whatever states the field policy reports.
        ''' For example, 4 fields with 2 required and 1 issue state give "4 fields · 2 required · 1
        ''' issues".
        ''' </summary>
        Private Function BuildFormSummaryText() As String
            If _fields.Count = 0 Then
                Return "No form fields"
            End If

            Dim requiredCount As Integer = 0
            Dim issueCount As Integer = 0

            For Each entry In _fields
                If entry.Required OrElse entry.State = DRAVOLIODataFormFieldState.Required Then
                    requiredCount += 1
                End If

                If DRAVOLIOFormBuilderFieldPolicy.IsIssueState(entry.State) Then
                    issueCount += 1
                End If
            Next

            ' Numbers are formatted with the current culture, matching the right-to-left choice
            ' taken from the current localization.
            Return String.Format(
                Globalization.CultureInfo.CurrentCulture,
                "{0} fields · {1} required · {2} issues",
                _fields.Count,
                requiredCount,
                issueCount)
        End Function

        ''' <summary>
        ''' An exception thrown by a FieldsChanged handler is passed to the exception silencer with
        ''' this source name instead of reaching the caller, so a failing handler cannot stop
        ''' SetFields, AddField or ClearFields from repainting or returning.
        ''' </summary>
        Private Sub RaiseFieldsChangedSafe()
            Try
                RaiseEvent FieldsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIODataForm.FieldsChanged",
                    NameOf(RaiseFieldsChangedSafe))
            End Try
        End Sub

        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Private Shared Function ResolveKindEmptyText(kind As DRAVOLIODataFormFieldKind) As String
            Return DRAVOLIOFormBuilderFieldPolicy.ResolveEmptyValuePlaceholder(kind)
        End Function

        ''' <summary>
        ''' Each color resolver falls back to a fixed color when the theme context or the needed
        ''' sub-theme is missing, so drawing never depends on a complete theme.
        ''' </summary>
        Private Shared Function ResolveSurfaceColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
                Return ctx.SurfaceTheme.SurfaceMid
            End If

            Return New SKColor(255, 255, 255)
        End Function

        Private Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText
            End If

            Return Privarex.UI.Values.Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.MutedText
            End If

            Return SKColors.Gray
        End Function

        ''' <summary>
        ''' The order is brand primary, then the semantic info color, then DodgerBlue.
        ''' </summary>
        Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return SKColors.DodgerBlue
        End Function

        ''' <summary>
        ''' With a semantic theme, success, warning and error map to its colors, disabled to muted
        ''' text, and everything else to the accent. Without one, fixed named colors are used for
        ''' the three outcome states and the accent chain for the rest.
        ''' </summary>
        Private Shared Function ResolveStateColor(ctx As DRAVOLIOThemeContext, state As DRAVOLIODataFormFieldState) As SKColor
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Select Case state
                    Case DRAVOLIODataFormFieldState.Success
                        Return ctx.SemanticTheme.Success
                    Case DRAVOLIODataFormFieldState.Warning
                        Return ctx.SemanticTheme.Warning
                    Case DRAVOLIODataFormFieldState.Error
                        Return ctx.SemanticTheme.Danger
                    Case DRAVOLIODataFormFieldState.Disabled
                        Return ResolveMutedTextColor(ctx)
                    Case DRAVOLIODataFormFieldState.Required
                        Return ResolveAccentColor(ctx)
                    Case Else
                        Return ResolveAccentColor(ctx)
                End Select
            End If

            Select Case state
                Case DRAVOLIODataFormFieldState.Success
                    Return SKColors.SeaGreen
                Case DRAVOLIODataFormFieldState.Warning
                    Return SKColors.Goldenrod
                Case DRAVOLIODataFormFieldState.Error
                    Return SKColors.IndianRed
                Case Else
                    Return ResolveAccentColor(ctx)
            End Select
        End Function

        ''' <summary>
        ''' Disabled values use muted text at alpha 110, the same alpha the label uses for disabled
        ''' fields, so both fade together.
        ''' </summary>
        Private Shared Function ResolveValueColor(ctx As DRAVOLIOThemeContext, state As DRAVOLIODataFormFieldState) As SKColor
            If state = DRAVOLIODataFormFieldState.Disabled Then
                Return ResolveMutedTextColor(ctx).WithAlpha(110)
            End If

            Return ResolvePrimaryTextColor(ctx).WithAlpha(226)
        End Function

        ''' <summary>
        ''' Immutable row data. Each value goes through the form builder field policy here, so every
        ''' stored field is normalized no matter whether it came from SetFields or AddField.
        ''' </summary>
        Private NotInheritable Class FieldEntry
            Friend Sub New(
                    label As String,
                    valueText As String,
                    kind As DRAVOLIODataFormFieldKind,
                    state As DRAVOLIODataFormFieldState,
                    helperText As String,
                    required As Boolean)

                ' Kind and state are normalized first because the value text and required flag are
                ' normalized against them.
                Dim normalizedKind = DRAVOLIOFormBuilderFieldPolicy.NormalizeKind(kind)
                Dim normalizedState = DRAVOLIOFormBuilderFieldPolicy.NormalizeState(state, required)

                Me.Label = DRAVOLIOFormBuilderFieldPolicy.NormalizeLabel(label)
                Me.ValueText = DRAVOLIOFormBuilderFieldPolicy.NormalizeValueText(valueText, normalizedKind)
                Me.Kind = normalizedKind
                Me.State = normalizedState
                Me.HelperText = DRAVOLIOFormBuilderFieldPolicy.NormalizeHelperText(helperText)
                ' The required flag is rechecked against the normalized state, so the flag and the
                ' state that BuildFormSummaryText counts can both be set.
                Me.Required = DRAVOLIOFormBuilderFieldPolicy.NormalizeRequired(required, normalizedState)
            End Sub

            Friend ReadOnly Property Label As String
            Friend ReadOnly Property ValueText As String
            Friend ReadOnly Property Kind As DRAVOLIODataFormFieldKind
            Friend ReadOnly Property State As DRAVOLIODataFormFieldState
            Friend ReadOnly Property HelperText As String
            Friend ReadOnly Property Required As Boolean
        End Class

    End Class

End Namespace
