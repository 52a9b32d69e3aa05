' Paints a data grid onto a SkiaSharp canvas from geometry the caller has already worked out: the
' column layout, the visible row range, the row height and the vertical start offset. It covers
' the grid's surface, header, rows, row-selector column, summary footer, resize guide and empty
' state. Each Friend entry point takes its colours from the theme's frame surface and falls back
' to fixed colours when there is no theme or frame. Most entry points save the canvas, clip to
' their own rectangle and restore it in a Finally block. DrawRows builds one DataGridCellPaintSet
' per pass and hands it to the cell helpers, and each helper sets a paint's colour right before
' drawing with it. During a selection motion the from and to endpoints are left out of the static
' highlight and are drawn again as an interpolated overlay once every row is painted.
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.TextInput
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
    ' Low-level DataGrid drawing helpers.
    ' The renderer only paints what layout already resolved.
    Friend NotInheritable Class DRAVOLIODataGridRenderer

        ''' <summary>
        ''' The private constructor means the class is never instantiated. Every member is Shared
        ''' and is called through the type name.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' One shadow painter instance is shared by every DrawSurface call. It is the only static
        ''' state in the renderer, so concurrent surface draws use the same painter object.
        ''' </summary>
        Private Shared ReadOnly _surfaceShadow As New DRAVOLIOShadowPainter()

        ' Draws the main grid surface with elevation.
        Friend Shared Sub DrawSurface(canvas As SKCanvas,
                                      ctx As DRAVOLIOThemeContext,
                                      rect As SKRect,
                                      contract As DRAVOLIOResolvedComponentContract)
            ' A missing canvas or theme context, or a rectangle with no area, makes the call
            ' return quietly before the contract is checked. A null contract only throws once
            ' those cheap guards have passed.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rect.Width <= 0 OrElse rect.Height <= 0 Then Return
            ' The contract feeds the render scope, the radius resolver and the shadow decision
            ' below, so a null contract is treated as a caller error rather than something to
            ' skip.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' A render scope is opened for the DataGrid component with this renderer's name, and
            ' the scope is asked to require at least one of the Surface, Shadow and Border layers.
            ' The same three layers are passed to both calls, so adding a layer that this method
            ' paints means updating both arrays.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIODataGrid)(NameOf(DRAVOLIODataGridRenderer), contract,
                New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface,
                                      DRAVOLIORenderLayer.Shadow,
                                      DRAVOLIORenderLayer.Border}).
                RequireAnyLayer(New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface,
                                                      DRAVOLIORenderLayer.Shadow,
                                                      DRAVOLIORenderLayer.Border})

            ' SafeDpi falls back to 1.0 when the context is missing. Every DataGridTokens.ToPx
            ' conversion in this method goes through this value.
            Dim dpi As Single = SafeDpi(ctx)
            Dim theme As IMASAppTheme = ctx.Theme
            ' Frame and foundation surface stay Nothing when there is no theme. Every later colour
            ' and the shadow both test them before use, so a theme-less grid still paints with the
            ' fixed fallback colours.
            Dim frame = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface)
            Dim foundationSurface = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Foundation(theme).Surface)

            ' Fallback fill and border are fixed RGB values, and the border carries partial alpha
            ' 160. Frame colours replace both whenever a frame surface exists.
            Dim bg As SKColor = If(frame IsNot Nothing, frame.FallbackFill, New SKColor(248, 250, 252))
            Dim border As SKColor = If(frame IsNot Nothing, frame.BorderHairline, New SKColor(190, 200, 214, 160))
            ' Corner radius comes from the contract and the rectangle, so the shadow, the material
            ' surface and the fallback fill and border all share the same rounded shape.
            Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, rect, dpi)
            ' Border width is at least one pixel, so the hairline never vanishes at low DPI.
            Dim borderW As Single = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))
            ' The shadow is painted before any surface so it sits underneath. It needs both the
            ' contract's shadow request and a foundation surface, and it is skipped silently when
            ' either is missing.
            If contract.RequiresShadowConsumption AndAlso foundationSurface IsNot Nothing Then
                _surfaceShadow.DrawLayeredShadow(canvas, rect, contract, dpi, foundationSurface)
            End If
            ' When the material gateway manages to draw the card viewport surface, the method
            ' returns here. The shadow stays in place, but the fallback fill and border below are
            ' not drawn, so the two kinds of surface never stack.
            If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawCardViewportSurface(canvas, ctx, rect, "auto", dpi, radiusPx, 1.0F, 3, 2,
                                                                             DRAVOLIOSurfaceFrameStrength.Level3) Then
                Return
            End If

            ' Fallback path: an antialiased filled rounded rectangle in the resolved background
            ' colour.
            Using bgFill As New SKPaint() With {.IsAntialias = True, .Color = bg, .Style = SKPaintStyle.Fill}
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, bgFill)
            End Using

            ' The border is stroked on the same rounded rectangle. A Skia stroke is centred on the
            ' path, so half of its width falls outside rect.
            Using b As New SKPaint() With {
                .IsAntialias = True,
                .Color = border,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = borderW
            }
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, b)
            End Using
        End Sub

        ''' <summary>
        ''' Tells whether a cell is the one being edited inline. It needs a valid edit presentation
        ''' whose row and column both match, and DrawRows uses it to choose the editor over the
        ''' normal value.
        ''' </summary>
        Private Shared Function IsEditCell(editPresentation As DRAVOLIODataGridCellEditPresentation,
                                           rowIndex As Integer,
                                           columnIndex As Integer) As Boolean
            ' A null presentation or one that is not valid yields False. In that case every cell
            ' falls through to DrawCellValue.
            Return editPresentation IsNot Nothing AndAlso editPresentation.IsValid AndAlso
                   editPresentation.RowIndex = rowIndex AndAlso
                   editPresentation.ColumnIndex = columnIndex
        End Function

        ''' <summary>
        ''' Picks primary text or the muted secondary text. When there is no theme or the foundation
        ''' has no text colours, it uses two fixed dark greys, and the muted one is the lighter of
        ''' the two.
        ''' </summary>
        Private Shared Function ResolveTextColor(theme As IMASAppTheme, isMuted As Boolean) As SKColor
            ' The foundation lookup runs once for the Nothing check and again for the return, so
            ' both reads go against the same theme.
            If theme Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Foundation(theme).TextColors Is Nothing Then
                Return If(isMuted, New SKColor(88, 98, 114), New SKColor(38, 46, 60))
            End If

            Return If(isMuted,
                      DRAVOLIOAppThemeContracts.Foundation(theme).TextColors.SecondaryText,
                      DRAVOLIOAppThemeContracts.Foundation(theme).TextColors.PrimaryText)
        End Function

        ''' <summary>
        ''' Gives the danger colour from the theme's semantics, or a fixed red when there is no
        ''' theme or no semantics. The inline editor uses it for its validation fill, border, caret
        ''' and message.
        ''' </summary>
        Private Shared Function ResolveValidationColor(theme As IMASAppTheme) As SKColor
            If theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Foundation(theme).Semantics Is Nothing Then
                Return New SKColor(210, 60, 72)
            End If

            Return DRAVOLIOAppThemeContracts.Foundation(theme).Semantics.Danger
        End Function

        ''' <summary>
        ''' Central DPI guard. A null context yields 1.0, and otherwise the raw context DPI goes
        ''' through PixelSnap.SafeDpi before any token conversion uses it.
        ''' </summary>
        Private Shared Function SafeDpi(ctx As DRAVOLIOThemeContext) As Single
            Return If(ctx Is Nothing, 1.0F, PixelSnap.SafeDpi(ctx.Dpi))
        End Function

        ''' <summary>
        ''' Keeps the red, green and blue channels and swaps in the given alpha. The code also calls
        ''' SKColor.WithAlpha, which has the same effect; this helper is the local form used with
        ''' the frame accent.
        ''' </summary>
        Private Shared Function WithAlpha(color As SKColor, alpha As Byte) As SKColor
            Return New SKColor(color.Red, color.Green, color.Blue, alpha)
        End Function

        ' Draws visible rows and the cells that layout already resolved for realization.
        Friend Shared Sub DrawRows(canvas As SKCanvas,
                                   ctx As DRAVOLIOThemeContext,
                                   view As DRAVOLIODataView,
                                   layout As DRAVOLIODataGridColumnLayout,
                                   rowsRect As SKRect,
                                   firstVisibleRow As Integer,
                                   lastVisibleRow As Integer,
                                   startYPx As Single,
                                   rowHeightPx As Single,
                                   selectedRowIndex As Integer,
                                   selectedColumnIndex As Integer,
                                   selectionAnchorRowIndex As Integer,
                                   selectionAnchorColumnIndex As Integer,
                                   hoverRowIndex As Integer,
                                   selectionMode As DRAVOLIODataGridSelectionMode,
                                   hasKeyboardFocus As Boolean,
                                   editPresentation As DRAVOLIODataGridCellEditPresentation,
                                   horizontalOverflowBefore As Boolean,
                                   horizontalOverflowAfter As Boolean,
                                   Optional selectionMotionActive As Boolean = False,
                                   Optional selectionMotionFromRowIndex As Integer = -1,
                                   Optional selectionMotionFromColumnIndex As Integer = -1,
                                   Optional selectionMotionToRowIndex As Integer = -1,
                                   Optional selectionMotionToColumnIndex As Integer = -1,
                                   Optional selectionMotionProgress As Single = 1.0F)
            ' Paints the visible rows from firstVisibleRow to lastVisibleRow inclusive, and within
            ' each row only the columns the layout marked as realized. Row top is startYPx + (row
            ' - firstVisibleRow) * rowHeightPx. A null canvas, context, view or layout draws
            ' nothing.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse view Is Nothing OrElse layout Is Nothing Then Return
            If rowsRect.Width <= 0 OrElse rowsRect.Height <= 0 Then Return
            ' A negative first row or an inverted range draws nothing. When first and last are
            ' equal, exactly one row is drawn.
            If firstVisibleRow < 0 OrElse lastVisibleRow < firstVisibleRow Then Return

            Dim dpi As Single = SafeDpi(ctx)
            Dim theme As IMASAppTheme = ctx.Theme
            Dim frame = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface)
            ' Grid lines use the separator hairline. Every selection, hover and stripe tint below
            ' is the accent at a different alpha, so changing the accent restyles all of them
            ' together.
            Dim grid As SKColor = If(frame IsNot Nothing, frame.SeparatorHairline, New SKColor(182, 190, 204, 120))
            Dim accent As SKColor = If(frame IsNot Nothing, frame.BorderAccent, New SKColor(70, 128, 220))
            ' Alpha ladder on the accent: striped rows 8, hover 24, selected row 44, selected cell
            ' 54, active cell 86. The active cell, where row and column equal the selected
            ' indexes, is the strongest so it stands out inside a cell range.
            Dim selected As SKColor = WithAlpha(accent, 44)
            Dim selectedCell As SKColor = WithAlpha(accent, 54)
            Dim activeCell As SKColor = WithAlpha(accent, 86)
            Dim hover As SKColor = WithAlpha(accent, 24)
            Dim alternate As SKColor = WithAlpha(accent, 8)
            ' Primary text is used for values and edit text. The muted colour is used for empty,
            ' read-only and false-boolean cells.
            Dim text As SKColor = ResolveTextColor(theme, False)
            Dim secondaryText As SKColor = ResolveTextColor(theme, True)

            Dim selectionRowStart As Integer
            Dim selectionRowEnd As Integer
            Dim selectionColumnStart As Integer
            Dim selectionColumnEnd As Integer
            ' Turns the anchor and the current selection into inclusive ranges. For example,
            ' anchor row 7 and selected row 3 give rows 3 to 7. In Row mode the column range comes
            ' back as -1 to -1.
            ResolveSelectionRange(selectionMode,
                                  selectedRowIndex,
                                  selectedColumnIndex,
                                  selectionAnchorRowIndex,
                                  selectionAnchorColumnIndex,
                                  selectionRowStart,
                                  selectionRowEnd,
                                  selectionColumnStart,
                                  selectionColumnEnd)

            ' The canvas is saved before clipping and restored in Finally, so the rows clip never
            ' leaks into what the caller draws next, even if a helper throws.
            Dim state As Integer = canvas.Save()
            Try
                ' Antialiased intersect clip to the rows area. Cells and overlays that reach past
                ' it, such as partly scrolled rows, are cut at its edge.
                canvas.ClipRect(rowsRect, SKClipOperation.Intersect, True)

                ' One paint set serves the whole pass and is disposed when the Using block ends.
                ' Each helper sets the colour and, where needed, the stroke width on the shared
                ' paints before drawing.
                Using paints As New DataGridCellPaintSet(grid, accent, dpi)
                    For row As Integer = firstVisibleRow To lastVisibleRow
                        ' Example: startYPx 12, rowHeightPx 28, firstVisibleRow 10. Row 13 then
                        ' gets y = 12 + 3 * 28 = 96, so its rect runs from 96 to 124.
                        Dim y As Single = startYPx + (row - firstVisibleRow) * rowHeightPx
                        Dim rowRect As New SKRect(rowsRect.Left, y, rowsRect.Right, y + rowHeightPx)
                        ' When a selection motion is running, rows at its from or to index are
                        ' left out of the static selection fill and marker. The overlay drawn
                        ' after the loop paints the moving highlight in their place instead.
                        Dim motionAffectsRow = selectionMotionActive AndAlso
                            IsSelectionMotionEndpointRow(row,
                                                         selectionMotionFromRowIndex,
                                                         selectionMotionToRowIndex)

                        ' Background priority runs selected row, then hover, then odd-row stripe,
                        ' and only one of them is painted. The selected fill applies only in Row
                        ' mode, so in Cell mode a selected row can still show hover or stripe
                        ' colour under its cell fills.
                        If selectionMode = DRAVOLIODataGridSelectionMode.Row AndAlso
                           IsRowInsideSelection(row, selectionRowStart, selectionRowEnd) AndAlso
                           Not motionAffectsRow Then
                            paints.RowFill.Color = selected
                            canvas.DrawRect(rowRect, paints.RowFill)
                        ElseIf row = hoverRowIndex Then
                            paints.RowFill.Color = hover
                            canvas.DrawRect(rowRect, paints.RowFill)
                        ElseIf (row Mod 2) = 1 Then
                            paints.RowFill.Color = alternate
                            canvas.DrawRect(rowRect, paints.RowFill)
                        End If

                        ' The bottom grid line is drawn for every row, whatever its background.
                        canvas.DrawLine(rowRect.Left, rowRect.Bottom, rowRect.Right, rowRect.Bottom, paints.GridLine)

                        ' The left selection marker uses the row range in both modes. In Cell mode
                        ' every row inside the selected cell block therefore gets a marker too.
                        If IsRowInsideSelection(row, selectionRowStart, selectionRowEnd) AndAlso
                           Not motionAffectsRow Then
                            DrawSelectionRowMarker(canvas, rowRect, accent, dpi, paints)
                        End If

                        ' Row state may be Nothing. It is passed to the cell visual-state resolver
                        ' as it is, and it drives the modified-row strip drawn just after the
                        ' selection marker on the same left edge.
                        Dim rowState = view.GetVisibleRow(row)
                        If rowState IsNot Nothing AndAlso rowState.HasModifiedCells Then
                            DrawModifiedRowMarker(canvas, rowRect, accent, dpi, paints)
                        End If

                        ' Only the columns the layout realized are visited, in the layout's own
                        ' order. Any other column takes no work in this pass.
                        For Each columnIndex As Integer In layout.RealizedColumnIndexes
                            ' The index must fall inside both the view's column list and the
                            ' layout's rectangle list. An index the two disagree on is skipped
                            ' instead of throwing.
                            If columnIndex < 0 OrElse columnIndex >= view.Columns.Count OrElse columnIndex >= layout.ColumnRects.Count Then Continue For

                            Dim column As DRAVOLIODataGridColumn = view.Columns(columnIndex)
                            If column Is Nothing OrElse Not column.IsVisible Then Continue For

                            ' The column rectangle gives the horizontal extent, and its top and
                            ' bottom are replaced by the current row's. SKRect is a structure, so
                            ' changing this copy leaves the layout's list untouched.
                            Dim cellRect As SKRect = layout.ColumnRects(columnIndex)
                            cellRect.Top = rowRect.Top
                            cellRect.Bottom = rowRect.Bottom

                            ' The layout clips the cell to the viewport, presumably so that
                            ' scrolled columns do not paint under pinned ones. A result with no
                            ' width means the column is not visible in this row and the cell is
                            ' skipped.
                            Dim visibleCellRect As SKRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, rowsRect)
                            If visibleCellRect.Width <= 0 Then Continue For

                            ' The visual state combines row state, column and the view's culture
                            ' snapshot. It yields the display text and the empty, read-only,
                            ' boolean and modified flags used by the steps that follow.
                            Dim cellState = DRAVOLIODataGridCellVisualState.Resolve(rowState, column, view.CultureSnapshot)
                            ' Read-only tint goes first so that selection fills, text and markers
                            ' all paint over it.
                            DrawCellStateBackground(canvas, cellState, visibleCellRect, secondaryText, paints)

                            ' Cell fills apply only in Cell mode and only inside the inclusive
                            ' row-by-column block produced by ResolveSelectionRange.
                            If selectionMode = DRAVOLIODataGridSelectionMode.Cell AndAlso
                               IsCellInsideSelection(row,
                                                     columnIndex,
                                                     selectionRowStart,
                                                     selectionRowEnd,
                                                     selectionColumnStart,
                                                     selectionColumnEnd) Then
                                ' A cell at either end of a running motion gets no static fill or
                                ' focus ring. The interpolated overlay stands in for it.
                                Dim motionAffectsCell = selectionMotionActive AndAlso
                                    IsSelectionMotionEndpointCell(row,
                                                                  columnIndex,
                                                                  selectionMotionFromRowIndex,
                                                                  selectionMotionFromColumnIndex,
                                                                  selectionMotionToRowIndex,
                                                                  selectionMotionToColumnIndex)

                                If Not motionAffectsCell Then
                                    ' The active cell, where the row and column are the selected
                                    ' ones, gets alpha 86. Every other cell of the range gets 54.
                                    paints.RowFill.Color = If(row = selectedRowIndex AndAlso columnIndex = selectedColumnIndex,
                                                              activeCell,
                                                              selectedCell)
                                    canvas.DrawRect(visibleCellRect, paints.RowFill)

                                    ' The focus ring appears only on the active cell and only
                                    ' while the grid has keyboard focus.
                                    If hasKeyboardFocus AndAlso
                                       row = selectedRowIndex AndAlso
                                       columnIndex = selectedColumnIndex Then
                                        DrawFocusRing(canvas, paints.FocusRing, visibleCellRect, dpi)
                                    End If
                                End If
                            End If

                            ' The right divider is drawn after the fills so it stays visible on
                            ' selected cells. It follows the clipped edge, so a cell cut off by
                            ' the viewport gets its divider at the cut.
                            canvas.DrawLine(visibleCellRect.Right, visibleCellRect.Top, visibleCellRect.Right, visibleCellRect.Bottom, paints.GridLine)

                            ' Inline editing wins over the normal value: the edited cell shows the
                            ' editor surface, caret and selection instead of its display text.
                            If IsEditCell(editPresentation, row, columnIndex) Then
                                DrawInlineEditCell(canvas, ctx, visibleCellRect, editPresentation, accent, text, paints)
                            Else
                                DrawCellValue(canvas,
                                              ctx,
                                              cellState,
                                              visibleCellRect,
                                              column.TextAlignment,
                                              text,
                                              secondaryText,
                                              accent,
                                              dpi,
                                              paints)
                            End If

                            ' The modified marker is drawn last among the cell steps, so it sits
                            ' over the fill, the text and the editor.
                            If cellState IsNot Nothing AndAlso cellState.IsModified Then
                                DrawModifiedCellMarker(canvas, visibleCellRect, accent, dpi, paints)
                            End If
                        Next
                    Next

                    ' The overlay is painted after every row and cell, so the moving highlight
                    ' lies above cell text. It draws nothing unless a motion is active.
                    DrawSelectionMotionOverlay(canvas,
                                               rowsRect,
                                               layout,
                                               firstVisibleRow,
                                               lastVisibleRow,
                                               startYPx,
                                               rowHeightPx,
                                               selectionMode,
                                               selectionMotionActive,
                                               selectionMotionFromRowIndex,
                                               selectionMotionFromColumnIndex,
                                               selectionMotionToRowIndex,
                                               selectionMotionToColumnIndex,
                                               selectionMotionProgress,
                                               selected,
                                               activeCell,
                                               accent,
                                               dpi,
                                               hasKeyboardFocus,
                                               paints)

                    ' The pinned divider and overflow fades come last so they lie over every cell.
                    ' The fades start at the pinned width so they do not cover the pinned columns.
                    DrawPinnedColumnDivider(canvas, rowsRect, layout, accent, dpi)
                    DrawHorizontalOverflowFades(canvas, rowsRect, accent, horizontalOverflowBefore, horizontalOverflowAfter, dpi, layout.PinnedWidthPx)
                End Using
            Finally
                ' Restores to the count saved before the clip, which also undoes any Save left
                ' behind by nested helpers.
                canvas.RestoreToCount(state)
            End Try
        End Sub

        ''' <summary>
        ''' Paints the corner cell above the row-selector column: a flat background, a centred
        ''' accent dot, and separators on the right and bottom edges. Rectangles of one pixel or
        ''' less in either direction are skipped.
        ''' </summary>
        Friend Shared Sub DrawRowSelectorHeader(canvas As SKCanvas,
                                                ctx As DRAVOLIOThemeContext,
                                                headerRect As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse headerRect.Width <= 1 OrElse headerRect.Height <= 1 Then Return

            Dim dpi As Single = SafeDpi(ctx)
            Dim theme As IMASAppTheme = ctx.Theme
            Dim frame = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface)
            Dim bg As SKColor = If(frame IsNot Nothing, frame.SurfaceTop, New SKColor(235, 240, 248))
            Dim grid As SKColor = If(frame IsNot Nothing, frame.SeparatorHairline, New SKColor(174, 184, 198, 160))
            Dim accent As SKColor = If(frame IsNot Nothing, frame.BorderAccent, New SKColor(70, 128, 220))

            Using fill As New SKPaint() With {.IsAntialias = False, .Color = bg, .Style = SKPaintStyle.Fill}
                canvas.DrawRect(headerRect, fill)
            End Using

            ' Dot diameter is four token units with a two-pixel minimum. The circle radius is half
            ' of it.
            Dim markerSize As Single = Math.Max(2.0F, DataGridTokens.ToPx(4.0F, dpi))
            Using marker As New SKPaint() With {.IsAntialias = True, .Color = accent.WithAlpha(90), .Style = SKPaintStyle.Fill}
                canvas.DrawCircle(headerRect.MidX, headerRect.MidY, markerSize * 0.5F, marker)
            End Using

            ' One hairline paint draws both separators, with width at least one pixel, to match
            ' the grid lines in the rows.
            Using separator As New SKPaint() With {.IsAntialias = False, .Color = grid, .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))}
                canvas.DrawLine(headerRect.Right, headerRect.Top, headerRect.Right, headerRect.Bottom, separator)
                canvas.DrawLine(headerRect.Left, headerRect.Bottom, headerRect.Right, headerRect.Bottom, separator)
            End Using
        End Sub

        ''' <summary>
        ''' Paints the row-selector column for the same visible rows that DrawRows uses, with the
        ''' same y formula so the markers line up with the data rows. Only rows are resolved here,
        ''' so the column arguments to ResolveSelectionRange are -1.
        ''' </summary>
        Friend Shared Sub DrawRowSelectorRows(canvas As SKCanvas,
                                              ctx As DRAVOLIOThemeContext,
                                              selectorRect As SKRect,
                                              firstVisibleRow As Integer,
                                              lastVisibleRow As Integer,
                                              startYPx As Single,
                                              rowHeightPx As Single,
                                              selectedRowIndex As Integer,
                                              selectionAnchorRowIndex As Integer,
                                              hoverRowIndex As Integer,
                                              selectionMode As DRAVOLIODataGridSelectionMode,
                                              Optional selectionMotionActive As Boolean = False,
                                              Optional selectionMotionFromRowIndex As Integer = -1,
                                              Optional selectionMotionToRowIndex As Integer = -1,
                                              Optional selectionMotionProgress As Single = 1.0F)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse selectorRect.Width <= 1 OrElse selectorRect.Height <= 1 Then Return
            If firstVisibleRow < 0 OrElse lastVisibleRow < firstVisibleRow Then Return

            Dim dpi As Single = SafeDpi(ctx)
            Dim theme As IMASAppTheme = ctx.Theme
            Dim frame = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface)
            Dim bg As SKColor = If(frame IsNot Nothing, frame.SurfaceMid, New SKColor(242, 247, 252))
            Dim grid As SKColor = If(frame IsNot Nothing, frame.SeparatorHairline, New SKColor(174, 184, 198, 150))
            Dim accent As SKColor = If(frame IsNot Nothing, frame.BorderAccent, New SKColor(70, 128, 220))

            Dim selectionRowStart As Integer
            Dim selectionRowEnd As Integer
            Dim selectionColumnStart As Integer
            Dim selectionColumnEnd As Integer
            ' Passing -1 for both column indexes leaves the column range at -1. Only the row range
            ' is read in this method.
            ResolveSelectionRange(selectionMode,
                                  selectedRowIndex,
                                  -1,
                                  selectionAnchorRowIndex,
                                  -1,
                                  selectionRowStart,
                                  selectionRowEnd,
                                  selectionColumnStart,
                                  selectionColumnEnd)

            ' Save, clip to the selector column and restore in Finally, as in DrawRows, so the
            ' pills cannot spill into the data area.
            Dim state As Integer = canvas.Save()
            Try
                canvas.ClipRect(selectorRect, SKClipOperation.Intersect, True)

                Using fill As New SKPaint() With {.IsAntialias = False, .Color = bg, .Style = SKPaintStyle.Fill}
                    canvas.DrawRect(selectorRect, fill)
                End Using

                ' The indicator paint is shared by the static pills, the hover dots and the motion
                ' pill. Its colour is set before every draw.
                Using indicator As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill},
                      separator As New SKPaint() With {.IsAntialias = False, .Color = grid, .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))}
                    For row As Integer = firstVisibleRow To lastVisibleRow
                        Dim y As Single = startYPx + (row - firstVisibleRow) * rowHeightPx
                        Dim rowRect As New SKRect(selectorRect.Left, y, selectorRect.Right, y + rowHeightPx)
                        Dim isSelected = IsRowInsideSelection(row, selectionRowStart, selectionRowEnd)
                        Dim isCurrent = row = selectedRowIndex
                        Dim isHovered = row = hoverRowIndex
                        Dim motionAffectsRow = selectionMotionActive AndAlso
                            IsSelectionMotionEndpointRow(row,
                                                         selectionMotionFromRowIndex,
                                                         selectionMotionToRowIndex)

                        ' A selected row shows a pill, and a hovered row that is not selected
                        ' shows a small dot. Motion endpoints skip the static pill so the moving
                        ' pill drawn after the loop stands in for them.
                        If isSelected AndAlso Not motionAffectsRow Then
                            ' The current row's pill gets alpha 185 and other selected rows get
                            ' 143, so the row holding the cursor stands out inside a multi-row
                            ' range.
                            indicator.Color = accent.WithAlpha(If(isCurrent, CByte(185), CByte(Math.Max(90, 143))))
                            ' The pill is 12 by 18 token units, limited so that at least four
                            ' pixels of the row remain. Its corner radius is half its width, which
                            ' makes it a capsule.
                            Dim width As Single = Math.Min(rowRect.Width - 4.0F, DataGridTokens.ToPx(12.0F, dpi))
                            Dim height As Single = Math.Min(rowRect.Height - 4.0F, DataGridTokens.ToPx(18.0F, dpi))
                            Dim marker As New SKRect(rowRect.MidX - width * 0.5F, rowRect.MidY - height * 0.5F, rowRect.MidX + width * 0.5F, rowRect.MidY + height * 0.5F)
                            canvas.DrawRoundRect(marker, width * 0.5F, width * 0.5F, indicator)
                        ElseIf isHovered Then
                            indicator.Color = accent.WithAlpha(58)
                            Dim dot As Single = Math.Max(2.0F, DataGridTokens.ToPx(5.0F, dpi))
                            canvas.DrawCircle(rowRect.MidX, rowRect.MidY, dot * 0.5F, indicator)
                        End If

                        ' Every row gets a bottom separator in the selector column, matching the
                        ' grid lines in the data rows.
                        canvas.DrawLine(rowRect.Left, rowRect.Bottom, rowRect.Right, rowRect.Bottom, separator)
                    Next

                    ' Drawn after all rows so the moving pill lies over the static markers. It
                    ' returns at once when no motion is active.
                    DrawRowSelectorSelectionMotion(canvas,
                                                   selectorRect,
                                                   firstVisibleRow,
                                                   lastVisibleRow,
                                                   startYPx,
                                                   rowHeightPx,
                                                   selectionMotionActive,
                                                   selectionMotionFromRowIndex,
                                                   selectionMotionToRowIndex,
                                                   selectionMotionProgress,
                                                   accent,
                                                   dpi,
                                                   indicator)

                    ' The right edge separator is drawn last and divides the selector column from
                    ' the data cells.
                    canvas.DrawLine(selectorRect.Right, selectorRect.Top, selectorRect.Right, selectorRect.Bottom, separator)
                End Using
            Finally
                canvas.RestoreToCount(state)
            End Try
        End Sub

        ''' <summary>
        ''' Tells whether a row is the from or the to endpoint of a selection motion. Only those two
        ''' rows are left out of static highlighting.
        ''' </summary>
        Private Shared Function IsSelectionMotionEndpointRow(rowIndex As Integer,
                                                             fromRowIndex As Integer,
                                                             toRowIndex As Integer) As Boolean
            Return rowIndex = fromRowIndex OrElse rowIndex = toRowIndex
        End Function

        ''' <summary>
        ''' The cell version needs the row and column to match together, so a cell that shares only
        ''' a row or a column with an endpoint is still highlighted normally.
        ''' </summary>
        Private Shared Function IsSelectionMotionEndpointCell(rowIndex As Integer,
                                                              columnIndex As Integer,
                                                              fromRowIndex As Integer,
                                                              fromColumnIndex As Integer,
                                                              toRowIndex As Integer,
                                                              toColumnIndex As Integer) As Boolean
            Return (rowIndex = fromRowIndex AndAlso columnIndex = fromColumnIndex) OrElse
                (rowIndex = toRowIndex AndAlso columnIndex = toColumnIndex)
        End Function

        ''' <summary>
        ''' Gives the full-width row rectangle for a row index using the same y formula as the draw
        ''' loops. Rows outside the visible range come back as SKRect.Empty, which the interpolation
        ''' treats as a missing endpoint.
        ''' </summary>
        Private Shared Function ResolveSelectionMotionRowRect(rowIndex As Integer,
                                                              firstVisibleRow As Integer,
                                                              lastVisibleRow As Integer,
                                                              startYPx As Single,
                                                              rowHeightPx As Single,
                                                              rowsRect As SKRect) As SKRect
            ' Both bounds are inclusive, matching the For loops in DrawRows and
            ' DrawRowSelectorRows.
            If rowIndex < firstVisibleRow OrElse rowIndex > lastVisibleRow Then Return SKRect.Empty

            Dim y As Single = startYPx + (rowIndex - firstVisibleRow) * rowHeightPx
            Return New SKRect(rowsRect.Left, y, rowsRect.Right, y + rowHeightPx)
        End Function

        ''' <summary>
        ''' Gives the viewport-clipped rectangle of one cell for the motion overlay, or SKRect.Empty
        ''' when the column index is out of range, the row is not visible or the clipped cell has no
        ''' area.
        ''' </summary>
        Private Shared Function ResolveSelectionMotionCellRect(rowIndex As Integer,
                                                               columnIndex As Integer,
                                                               firstVisibleRow As Integer,
                                                               lastVisibleRow As Integer,
                                                               startYPx As Single,
                                                               rowHeightPx As Single,
                                                               rowsRect As SKRect,
                                                               layout As DRAVOLIODataGridColumnLayout) As SKRect
            ' Only the layout's rectangle list is checked here. View columns and visibility are
            ' not, unlike in the draw loops.
            If layout Is Nothing OrElse
               columnIndex < 0 OrElse
               columnIndex >= layout.ColumnRects.Count Then
                Return SKRect.Empty
            End If

            Dim rowRect = ResolveSelectionMotionRowRect(rowIndex,
                                                        firstVisibleRow,
                                                        lastVisibleRow,
                                                        startYPx,
                                                        rowHeightPx,
                                                        rowsRect)
            If rowRect.IsEmpty Then Return SKRect.Empty

            Dim cellRect As SKRect = layout.ColumnRects(columnIndex)
            cellRect.Top = rowRect.Top
            cellRect.Bottom = rowRect.Bottom

            ' Uses the same clipping call as DrawRows, so the overlay lands exactly on the cell
            ' the static pass would have filled.
            Dim visibleCellRect As SKRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, rowsRect)
            If visibleCellRect.Width <= 0.0F OrElse visibleCellRect.Height <= 0.0F Then Return SKRect.Empty
            Return visibleCellRect
        End Function

        ''' <summary>
        ''' Interpolates each edge straight between the two rectangles. Example: tops 40 and 80 at
        ''' progress 0.25 give 40 + 40 * 0.25 = 50.
        ''' </summary>
        Private Shared Function InterpolateRect(fromRect As SKRect,
                                                toRect As SKRect,
                                                progress As Single) As SKRect
            ' Progress is clamped to the range 0 to 1, so overshooting easing values never push
            ' the highlight beyond either endpoint.
            progress = Math.Max(0.0F, Math.Min(1.0F, progress))
            ' When one endpoint is scrolled out of view, the highlight jumps straight to the other
            ' one. When both are empty, the empty to-rect comes back and callers draw nothing.
            If fromRect.IsEmpty Then Return toRect
            If toRect.IsEmpty Then Return fromRect

            Return New SKRect(fromRect.Left + (toRect.Left - fromRect.Left) * progress,
                              fromRect.Top + (toRect.Top - fromRect.Top) * progress,
                              fromRect.Right + (toRect.Right - fromRect.Right) * progress,
                              fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * progress)
        End Function

        ''' <summary>
        ''' Paints the moving selection highlight between the motion's from and to endpoints at the
        ''' given progress. Row mode moves a selected-row fill with its left marker, and Cell mode
        ''' moves an active-cell fill with an optional focus ring.
        ''' </summary>
        Private Shared Sub DrawSelectionMotionOverlay(canvas As SKCanvas,
                                                      rowsRect As SKRect,
                                                      layout As DRAVOLIODataGridColumnLayout,
                                                      firstVisibleRow As Integer,
                                                      lastVisibleRow As Integer,
                                                      startYPx As Single,
                                                      rowHeightPx As Single,
                                                      selectionMode As DRAVOLIODataGridSelectionMode,
                                                      selectionMotionActive As Boolean,
                                                      selectionMotionFromRowIndex As Integer,
                                                      selectionMotionFromColumnIndex As Integer,
                                                      selectionMotionToRowIndex As Integer,
                                                      selectionMotionToColumnIndex As Integer,
                                                      selectionMotionProgress As Single,
                                                      selectedFill As SKColor,
                                                      activeCellFill As SKColor,
                                                      accent As SKColor,
                                                      dpi As Single,
                                                      hasKeyboardFocus As Boolean,
                                                      paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse paints Is Nothing OrElse Not selectionMotionActive Then Return

            ' Each row endpoint is resolved to a full-width rectangle. Rows outside the visible
            ' range become empty rectangles that the interpolation passes over.
            If selectionMode = DRAVOLIODataGridSelectionMode.Row Then
                Dim fromRowRect = ResolveSelectionMotionRowRect(selectionMotionFromRowIndex,
                                                                firstVisibleRow,
                                                                lastVisibleRow,
                                                                startYPx,
                                                                rowHeightPx,
                                                                rowsRect)
                Dim toRowRect = ResolveSelectionMotionRowRect(selectionMotionToRowIndex,
                                                              firstVisibleRow,
                                                              lastVisibleRow,
                                                              startYPx,
                                                              rowHeightPx,
                                                              rowsRect)
                ' At progress 0 the fill sits on the from row and at 1 it sits on the to row,
                ' which is where the static pass left a gap for it.
                Dim rowRect = InterpolateRect(fromRowRect, toRowRect, selectionMotionProgress)
                If Not rowRect.IsEmpty Then
                    paints.RowFill.Color = selectedFill
                    canvas.DrawRect(rowRect, paints.RowFill)
                    DrawSelectionRowMarker(canvas, rowRect, accent, dpi, paints)
                End If
            ElseIf selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                Dim fromCellRect = ResolveSelectionMotionCellRect(selectionMotionFromRowIndex,
                                                                  selectionMotionFromColumnIndex,
                                                                  firstVisibleRow,
                                                                  lastVisibleRow,
                                                                  startYPx,
                                                                  rowHeightPx,
                                                                  rowsRect,
                                                                  layout)
                Dim toCellRect = ResolveSelectionMotionCellRect(selectionMotionToRowIndex,
                                                                selectionMotionToColumnIndex,
                                                                firstVisibleRow,
                                                                lastVisibleRow,
                                                                startYPx,
                                                                rowHeightPx,
                                                                rowsRect,
                                                                layout)
                ' Interpolates the clipped cell rectangles, so size changes between columns of
                ' different widths are animated as well.
                Dim cellRect = InterpolateRect(fromCellRect, toCellRect, selectionMotionProgress)
                If Not cellRect.IsEmpty Then
                    paints.RowFill.Color = activeCellFill
                    canvas.DrawRect(cellRect, paints.RowFill)
                    If hasKeyboardFocus Then
                        DrawFocusRing(canvas, paints.FocusRing, cellRect, dpi)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Selector-column version of the motion overlay: a single capsule pill at the current
        ''' row's alpha 185, moved between the endpoint rows of the selector strip.
        ''' </summary>
        Private Shared Sub DrawRowSelectorSelectionMotion(canvas As SKCanvas,
                                                          selectorRect As SKRect,
                                                          firstVisibleRow As Integer,
                                                          lastVisibleRow As Integer,
                                                          startYPx As Single,
                                                          rowHeightPx As Single,
                                                          selectionMotionActive As Boolean,
                                                          selectionMotionFromRowIndex As Integer,
                                                          selectionMotionToRowIndex As Integer,
                                                          selectionMotionProgress As Single,
                                                          accent As SKColor,
                                                          dpi As Single,
                                                          indicatorPaint As SKPaint)
            If canvas Is Nothing OrElse indicatorPaint Is Nothing OrElse Not selectionMotionActive Then Return

            Dim fromRowRect = ResolveSelectionMotionRowRect(selectionMotionFromRowIndex,
                                                            firstVisibleRow,
                                                            lastVisibleRow,
                                                            startYPx,
                                                            rowHeightPx,
                                                            selectorRect)
            Dim toRowRect = ResolveSelectionMotionRowRect(selectionMotionToRowIndex,
                                                          firstVisibleRow,
                                                          lastVisibleRow,
                                                          startYPx,
                                                          rowHeightPx,
                                                          selectorRect)
            ' The endpoints are resolved against selectorRect, so the pill stays within the
            ' selector column's width.
            Dim rowRect = InterpolateRect(fromRowRect, toRowRect, selectionMotionProgress)
            If rowRect.IsEmpty Then Return

            indicatorPaint.Color = accent.WithAlpha(185)
            Dim width As Single = Math.Min(rowRect.Width - 4.0F, DataGridTokens.ToPx(12.0F, dpi))
            Dim height As Single = Math.Min(rowRect.Height - 4.0F, DataGridTokens.ToPx(18.0F, dpi))
            ' The pill is skipped when the row is too small to hold more than a one-pixel shape,
            ' because of the minus four pixels in the size limits.
            If width <= 1.0F OrElse height <= 1.0F Then Return

            Dim marker As New SKRect(rowRect.MidX - width * 0.5F,
                                     rowRect.MidY - height * 0.5F,
                                     rowRect.MidX + width * 0.5F,
                                     rowRect.MidY + height * 0.5F)
            canvas.DrawRoundRect(marker, width * 0.5F, width * 0.5F, indicatorPaint)
        End Sub

        ''' <summary>
        ''' Paints the selector column's footer cell, only when the grid shows a summary:
        ''' background, a two-unit accent strip at the top, and right and top separators.
        ''' </summary>
        Friend Shared Sub DrawRowSelectorFooter(canvas As SKCanvas,
                                                ctx As DRAVOLIOThemeContext,
                                                footerRect As SKRect,
                                                hasSummary As Boolean)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse Not hasSummary Then Return
            If footerRect.Width <= 1 OrElse footerRect.Height <= 1 Then Return

            Dim dpi As Single = SafeDpi(ctx)
            Dim theme As IMASAppTheme = ctx.Theme
            Dim frame = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface)
            Dim bg As SKColor = If(frame IsNot Nothing, frame.SurfaceTop, New SKColor(238, 243, 250))
            Dim grid As SKColor = If(frame IsNot Nothing, frame.SeparatorHairline, New SKColor(174, 184, 198, 160))
            Dim accent As SKColor = If(frame IsNot Nothing, frame.BorderAccent, New SKColor(70, 128, 220))

            Using fill As New SKPaint() With {.IsAntialias = False, .Color = bg, .Style = SKPaintStyle.Fill}
                canvas.DrawRect(footerRect, fill)
            End Using

            ' The accent strip at alpha 135 matches the one DrawSummaryFooter draws, so the footer
            ' reads as one band across the selector column and the data columns.
            Using markerFill As New SKPaint() With {.IsAntialias = False, .Color = WithAlpha(accent, 135), .Style = SKPaintStyle.Fill}
                canvas.DrawRect(New SKRect(footerRect.Left, footerRect.Top, footerRect.Right, footerRect.Top + Math.Max(1.0F, DataGridTokens.ToPx(2.0F, dpi))), markerFill)
            End Using

            Using separator As New SKPaint() With {.IsAntialias = False, .Color = grid, .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))}
                canvas.DrawLine(footerRect.Right, footerRect.Top, footerRect.Right, footerRect.Bottom, separator)
                canvas.DrawLine(footerRect.Left, footerRect.Top, footerRect.Right, footerRect.Top, separator)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a cell's value inside its rectangle. Boolean cells become a chip, and all other
        ''' cells become single-line clipped body text. Cells of two pixels or less in either
        ''' direction are skipped.
        ''' </summary>
        Private Shared Sub DrawCellValue(canvas As SKCanvas,
                                         ctx As DRAVOLIOThemeContext,
                                         cellState As DRAVOLIODataGridCellVisualState,
                                         cellRect As SKRect,
                                         alignment As DRAVOLIOHorizontalAlignment,
                                         textColor As SKColor,
                                         secondaryText As SKColor,
                                         accent As SKColor,
                                         dpi As Single,
                                         paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse cellState Is Nothing OrElse
               cellRect.Width <= 2 OrElse cellRect.Height <= 2 Then
                Return
            End If

            ' The boolean check comes before the text colour choice, so boolean cells never use
            ' the empty or read-only colours from below.
            If cellState.IsBoolean Then
                DrawBooleanChip(canvas, ctx, cellState, cellRect, alignment, textColor, secondaryText, accent, dpi, paints)
                Return
            End If

            Dim cellColor As SKColor = textColor
            ' Empty goes before read-only: an empty read-only cell gets the faded secondary colour
            ' at alpha 150 rather than the plain secondary colour.
            If cellState.IsEmpty Then
                cellColor = WithAlpha(secondaryText, 150)
            ElseIf cellState.IsReadOnly Then
                cellColor = secondaryText
            End If

            ' Alignment comes from the column, so numeric or centred columns keep their alignment
            ' inside the clipped text rectangle.
            DrawTextClipped(canvas, ctx, cellState.DisplayText, cellColor, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, cellRect, alignment)
        End Sub

        ''' <summary>
        ''' Draws a boolean value as a rounded chip whose label is the display text. Fill and border
        ''' use the accent for True and the muted text colour for False.
        ''' </summary>
        Private Shared Sub DrawBooleanChip(canvas As SKCanvas,
                                           ctx As DRAVOLIOThemeContext,
                                           cellState As DRAVOLIODataGridCellVisualState,
                                           cellRect As SKRect,
                                           alignment As DRAVOLIOHorizontalAlignment,
                                           textColor As SKColor,
                                           secondaryText As SKColor,
                                           accent As SKColor,
                                           dpi As Single,
                                           paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse cellState Is Nothing Then Return

            ' The chip is placed inside the same padded rectangle as cell text (eight units
            ' across, one unit down), so it lines up with text in the neighbouring cells.
            Dim clip As SKRect = ResolveTextClip(cellRect, dpi)
            If clip.Width <= 1 OrElse clip.Height <= 1 Then Return

            ' When the display text is empty or the em dash placeholder, the label falls back to
            ' Boolean.TrueString or Boolean.FalseString, so the chip always shows a word.
            Dim value As String = If(cellState.DisplayText, String.Empty)
            If value.Length = 0 OrElse String.Equals(value, "—", StringComparison.Ordinal) Then
                value = If(cellState.BooleanValue, Boolean.TrueString, Boolean.FalseString)
            End If

            Dim padding As Single = DataGridTokens.ToPx(10.0F, dpi)
            ' Width is the label width plus ten units of padding on each side, but never less than
            ' 46 units. The clip width caps it, so a narrow column shrinks the chip instead of
            ' overflowing.
            Dim desiredWidth As Single = Math.Max(DataGridTokens.ToPx(46.0F, dpi),
                                                  MeasureEditTextWidth(ctx, value, 0, value.Length) + padding * 2.0F)
            Dim chipWidth As Single = Math.Min(clip.Width, desiredWidth)
            Dim chipHeight As Single = Math.Min(clip.Height, DataGridTokens.ToPx(20.0F, dpi))
            If chipWidth <= 1 OrElse chipHeight <= 1 Then Return

            ' Horizontal position follows the column alignment. The chip is centred vertically
            ' inside the clip rectangle.
            Dim left As Single = ResolveAlignedLeft(clip, chipWidth, alignment)
            Dim top As Single = clip.Top + (clip.Height - chipHeight) * 0.5F
            Dim chipRect As New SKRect(left, top, left + chipWidth, top + chipHeight)

            ' True chips get accent alpha 42 for the fill and 140 for the border. False chips use
            ' the muted text colour at 24 and 140, so the two states differ in hue rather than
            ' only in strength.
            Dim fill As SKColor = If(cellState.BooleanValue,
                                     WithAlpha(accent, 42),
                                     WithAlpha(secondaryText, 24))
            Dim border As SKColor = If(cellState.BooleanValue,
                                       WithAlpha(accent, 140),
                                       WithAlpha(secondaryText, 140))

            ' A ten-unit radius against a chip at most 20 units tall makes the ends fully round.
            Dim radius As Single = DataGridTokens.ToPx(10.0F, dpi)
            paints.BooleanChipFill.Color = fill
            canvas.DrawRoundRect(chipRect, radius, radius, paints.BooleanChipFill)

            paints.BooleanChipBorder.Color = border
            paints.BooleanChipBorder.StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))
            canvas.DrawRoundRect(chipRect, radius, radius, paints.BooleanChipBorder)

            ' The label is centred in the chip in Micro style. Read-only cells use the muted
            ' colour.
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        value,
                                                        chipRect,
                                                        dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                        If(cellState.IsReadOnly, secondaryText, textColor),
                                                        TypographyTextPrimitives.TextAlign.Center)
        End Sub

        ''' <summary>
        ''' Gives the left x for content of widthPx inside clip. Example: clip left 100, width 80,
        ''' content 46 centred gives 100 + 34 * 0.5 = 117. Left, and any alignment not listed,
        ''' starts at clip.Left.
        ''' </summary>
        Private Shared Function ResolveAlignedLeft(clip As SKRect,
                                                   widthPx As Single,
                                                   alignment As DRAVOLIOHorizontalAlignment) As Single
            Select Case alignment
                Case DRAVOLIOHorizontalAlignment.Center
                    Return clip.Left + (clip.Width - widthPx) * 0.5F
                Case DRAVOLIOHorizontalAlignment.Right
                    Return clip.Right - widthPx
                Case Else
                    Return clip.Left
            End Select
        End Function

        ''' <summary>
        ''' Draws a rounded three-unit bar on the left edge of a selected row, inset five units from
        ''' the top and bottom. It uses the ModifiedRowFill paint with its own colour set first.
        ''' </summary>
        Private Shared Sub DrawSelectionRowMarker(canvas As SKCanvas,
                                                  rowRect As SKRect,
                                                  accent As SKColor,
                                                  dpi As Single,
                                                  paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse rowRect.Width <= 1 OrElse rowRect.Height <= 1 Then Return

            Dim markerWidth As Single = Math.Max(1.0F, DataGridTokens.ToPx(3.0F, dpi))
            ' The inset clamps keep markerTop no lower than the row bottom and markerBottom no
            ' higher than markerTop, so a very short row gives a degenerate bar rather than an
            ' inverted one.
            Dim verticalInset As Single = Math.Max(0.0F, DataGridTokens.ToPx(5.0F, dpi))
            Dim markerTop As Single = Math.Min(rowRect.Bottom, rowRect.Top + verticalInset)
            Dim markerBottom As Single = Math.Max(markerTop, rowRect.Bottom - verticalInset)

            ' The selection marker uses accent alpha 205. DrawModifiedRowMarker uses 185 on the
            ' same paint, and each call sets the colour before drawing.
            paints.ModifiedRowFill.Color = WithAlpha(accent, 205)
            canvas.DrawRoundRect(New SKRect(rowRect.Left,
                                            markerTop,
                                            Math.Min(rowRect.Right, rowRect.Left + markerWidth),
                                            markerBottom),
                                 markerWidth * 0.5F,
                                 markerWidth * 0.5F,
                                 paints.ModifiedRowFill)
        End Sub

        ''' <summary>
        ''' Draws a full-height three-unit strip on the row's left edge for rows with modified
        ''' cells. DrawRows paints it after the selection marker, on the same strip.
        ''' </summary>
        Private Shared Sub DrawModifiedRowMarker(canvas As SKCanvas,
                                                 rowRect As SKRect,
                                                 accent As SKColor,
                                                 dpi As Single,
                                                 paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse rowRect.Width <= 1 OrElse rowRect.Height <= 1 Then Return

            Dim markerWidth As Single = Math.Max(1.0F, DataGridTokens.ToPx(3.0F, dpi))
            paints.ModifiedRowFill.Color = WithAlpha(accent, 185)
            canvas.DrawRect(New SKRect(rowRect.Left,
                                       rowRect.Top,
                                       Math.Min(rowRect.Right, rowRect.Left + markerWidth),
                                       rowRect.Bottom),
                            paints.ModifiedRowFill)
        End Sub

        ''' <summary>
        ''' Draws a two-unit accent line across the top of a modified cell.
        ''' </summary>
        Private Shared Sub DrawModifiedCellMarker(canvas As SKCanvas,
                                                  cellRect As SKRect,
                                                  accent As SKColor,
                                                  dpi As Single,
                                                  paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse cellRect.Width <= 1 OrElse cellRect.Height <= 1 Then Return

            Dim strokeWidth As Single = Math.Max(1.0F, DataGridTokens.ToPx(2.0F, dpi))
            paints.ModifiedCellStroke.Color = WithAlpha(accent, 210)
            paints.ModifiedCellStroke.StrokeWidth = strokeWidth
            ' The line is offset half the stroke width below the top edge, so the whole stroke
            ' lies inside the cell and is not cut by the clip or by the previous row.
            canvas.DrawLine(cellRect.Left,
                            cellRect.Top + strokeWidth * 0.5F,
                            cellRect.Right,
                            cellRect.Top + strokeWidth * 0.5F,
                            paints.ModifiedCellStroke)
        End Sub

        ''' <summary>
        ''' Paints the inline editor over a cell: an inset rounded surface, the selection band, the
        ''' text, the caret and, when validation fails, a message near the bottom. Colours change
        ''' with the dirty and validation states.
        ''' </summary>
        Private Shared Sub DrawInlineEditCell(canvas As SKCanvas,
                                              ctx As DRAVOLIOThemeContext,
                                              cellRect As SKRect,
                                              editPresentation As DRAVOLIODataGridCellEditPresentation,
                                              accent As SKColor,
                                              textColor As SKColor,
                                              paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse editPresentation Is Nothing OrElse
               cellRect.Width <= 2 OrElse cellRect.Height <= 2 Then
                Return
            End If

            Dim dpi As Single = SafeDpi(ctx)
            Dim theme As IMASAppTheme = ctx.Theme
            Dim frame = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface)
            Dim editRect As SKRect = cellRect
            ' The editor is inset two units on each side so the cell's grid lines and selection
            ' fill stay visible around it.
            editRect.Inflate(-DataGridTokens.ToPx(2.0F, dpi), -DataGridTokens.ToPx(2.0F, dpi))
            If editRect.Width <= 2 OrElse editRect.Height <= 2 Then Return

            Dim validationColor As SKColor = ResolveValidationColor(theme)
            ' The normal fill is the frame's top surface, or white, at alpha 235. A validation
            ' error swaps in the danger colour at alpha 30.
            Dim fill As SKColor = If(frame IsNot Nothing, frame.SurfaceTop, New SKColor(255, 255, 255)).WithAlpha(235)
            If editPresentation.HasValidationError Then
                fill = validationColor.WithAlpha(30)
            End If

            ' A dirty edit gets a softer border (170) than a clean one (210). A validation error
            ' overrides both with the danger colour at alpha 230.
            Dim border As SKColor = accent.WithAlpha(If(editPresentation.IsDirty, CByte(170), CByte(210)))
            If editPresentation.HasValidationError Then
                border = validationColor.WithAlpha(230)
            End If

            Dim radius As Single = DataGridTokens.ToPx(6.0F, dpi)
            Dim strokeWidth As Single = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))

            paints.EditSurfaceFill.Color = fill
            canvas.DrawRoundRect(editRect, radius, radius, paints.EditSurfaceFill)

            paints.EditSurfaceBorder.Color = border
            paints.EditSurfaceBorder.StrokeWidth = strokeWidth
            canvas.DrawRoundRect(editRect, radius, radius, paints.EditSurfaceBorder)

            Dim textClip As SKRect = ResolveTextClip(editRect, dpi)
            If textClip.Width <= 1 OrElse textClip.Height <= 1 Then Return

            ' The text clip is saved and restored around the selection, text and caret, so long
            ' edit text or a caret past the end cannot paint outside the editor padding.
            Dim state As Integer = canvas.Save()
            Try
                canvas.ClipRect(textClip, SKClipOperation.Intersect, True)
                If editPresentation.HasSelection Then
                    DrawInlineEditSelection(canvas, ctx, textClip, editPresentation, accent, dpi, paints)
                End If

                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                            ctx,
                                                            editPresentation.Text,
                                                            textClip,
                                                            dpi,
                                                            DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                                            textColor)

                ' The caret takes the validation colour when there is an error and the accent
                ' otherwise.
                DrawInlineEditCaret(canvas, ctx, textClip, editPresentation, If(editPresentation.HasValidationError, validationColor, accent), dpi, paints)
            Finally
                canvas.RestoreToCount(state)
                ' The message is drawn after the text clip is restored, so it can use the editor's
                ' bottom area outside the padded text rectangle. It is still inside the rows clip
                ' set by DrawRows.
                If editPresentation.HasValidationError Then
                    DrawInlineEditValidationMessage(canvas, ctx, editRect, editPresentation, validationColor, dpi)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Draws the trimmed validation message in Micro style along the bottom of the editor
        ''' rectangle. It draws nothing when there is no error or the trimmed message is empty.
        ''' </summary>
        Private Shared Sub DrawInlineEditValidationMessage(canvas As SKCanvas,
                                                           ctx As DRAVOLIOThemeContext,
                                                           editRect As SKRect,
                                                           editPresentation As DRAVOLIODataGridCellEditPresentation,
                                                           validationColor As SKColor,
                                                           dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse editPresentation Is Nothing OrElse
               Not editPresentation.HasValidationError Then
                Return
            End If

            ' A null message is treated as empty, and a message of only whitespace is dropped
            ' after the trim.
            Dim message As String = If(editPresentation.ValidationMessage, String.Empty).Trim()
            If message.Length = 0 Then
                Return
            End If

            ' The message band is the bottom six units of the editor, inset eight units on each
            ' side to match the text padding.
            Dim messageRect As New SKRect(editRect.Left + DataGridTokens.ToPx(8.0F, dpi),
                                          editRect.Bottom - DataGridTokens.ToPx(6.0F, dpi),
                                          editRect.Right - DataGridTokens.ToPx(8.0F, dpi),
                                          editRect.Bottom)
            If messageRect.Width <= 1 OrElse messageRect.Height <= 1 Then Return

            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        message,
                                                        messageRect,
                                                        dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                        validationColor.WithAlpha(230),
                                                        TypographyTextPrimitives.TextAlign.Left)
        End Sub

        ''' <summary>
        ''' Paints the text selection band as a translucent accent rectangle the full height of the
        ''' clip. Its x range comes from the widths of text prefixes.
        ''' </summary>
        Private Shared Sub DrawInlineEditSelection(canvas As SKCanvas,
                                                   ctx As DRAVOLIOThemeContext,
                                                   clip As SKRect,
                                                   editPresentation As DRAVOLIODataGridCellEditPresentation,
                                                   accent As SKColor,
                                                   dpi As Single,
                                                   paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse editPresentation Is Nothing OrElse
               Not editPresentation.HasSelection Then
                Return
            End If

            ' Both edges are prefix widths measured from the start of the text. Example:
            ' SelectionStart 2 and SelectionLength 3 measure the first 2 and the first 5
            ' characters, and the band lies between those widths.
            Dim selectionLeft As Single = clip.Left + MeasureEditTextWidth(ctx,
                                                                           editPresentation.Text,
                                                                           0,
                                                                           editPresentation.SelectionStart)
            Dim selectionRight As Single = clip.Left + MeasureEditTextWidth(ctx,
                                                                            editPresentation.Text,
                                                                            0,
                                                                            editPresentation.SelectionStart + editPresentation.SelectionLength)
            ' Both edges are clamped to the clip. A selection that begins or ends beyond the
            ' visible width is cut at the edge, and one that collapses to zero width draws
            ' nothing.
            selectionLeft = Math.Max(clip.Left, Math.Min(clip.Right, selectionLeft))
            selectionRight = Math.Max(clip.Left, Math.Min(clip.Right, selectionRight))
            If selectionRight <= selectionLeft Then Return

            paints.EditSelectionFill.Color = accent.WithAlpha(72)
            canvas.DrawRect(New SKRect(selectionLeft, clip.Top, selectionRight, clip.Bottom), paints.EditSelectionFill)
        End Sub

        ''' <summary>
        ''' Draws the caret as a vertical line at the caret index's prefix width, inset five units
        ''' from the top and bottom.
        ''' </summary>
        Private Shared Sub DrawInlineEditCaret(canvas As SKCanvas,
                                               ctx As DRAVOLIOThemeContext,
                                               clip As SKRect,
                                               editPresentation As DRAVOLIODataGridCellEditPresentation,
                                               accent As SKColor,
                                               dpi As Single,
                                               paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse editPresentation Is Nothing Then Return

            ' The caret x is the width of the text before CaretIndex. MeasureEditTextWidth clamps
            ' the index, so an index past the end puts the caret after the last character.
            Dim caretX As Single = clip.Left + MeasureEditTextWidth(ctx,
                                                                    editPresentation.Text,
                                                                    0,
                                                                    editPresentation.CaretIndex)
            ' The caret is clamped to the clip first and then snapped with the crisp-text helper,
            ' so a one-pixel caret does not blur across two device pixels.
            caretX = DRAVOLIOTextCrispRendering.SnapTextX(Math.Max(clip.Left, Math.Min(clip.Right, caretX)))

            ' When the clip is too short for the five-unit insets, the caret falls back to the
            ' full clip height instead of disappearing.
            Dim top As Single = clip.Top + DataGridTokens.ToPx(5.0F, dpi)
            Dim bottom As Single = clip.Bottom - DataGridTokens.ToPx(5.0F, dpi)
            If bottom <= top Then
                top = clip.Top
                bottom = clip.Bottom
            End If

            paints.EditCaretStroke.Color = accent
            paints.EditCaretStroke.StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.2F, dpi))
            canvas.DrawLine(caretX, top, caretX, bottom, paints.EditCaretStroke)
        End Sub

        ''' <summary>
        ''' Measures the width of text from startIndex up to but not including endIndex, using the
        ''' Body style paint. The selection band, the caret and the boolean chip width all use it.
        ''' </summary>
        Private Shared Function MeasureEditTextWidth(ctx As DRAVOLIOThemeContext,
                                                     text As String,
                                                     startIndex As Integer,
                                                     endIndex As Integer) As Single
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return 0.0F

            Dim value As String = If(text, String.Empty)
            ' Indexes are clamped to the text, and finish is never below start. Example: "abc"
            ' with start 0 and end 10 gives finish 3. Negative or inverted ranges measure zero.
            Dim start As Integer = Math.Max(0, Math.Min(value.Length, startIndex))
            Dim finish As Integer = Math.Max(start, Math.Min(value.Length, endIndex))
            If finish <= start Then Return 0.0F

            ' The colour is irrelevant to width, so black is passed only to obtain the style's
            ' paint. A missing typography service or a missing paint gives zero width.
            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black)
            If paint Is Nothing Then Return 0.0F

            Return Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(value.Substring(start, finish - start), paint))
        End Function

        ''' <summary>
        ''' Gives the padded content rectangle for a cell: eight units in from left and right, one
        ''' unit from top and bottom. DrawTextClipped applies the same insets by itself.
        ''' </summary>
        Private Shared Function ResolveTextClip(rect As SKRect, dpi As Single) As SKRect
            Dim left As Single = DataGridTokens.ToPx(8.0F, dpi)
            Dim right As Single = DataGridTokens.ToPx(8.0F, dpi)
            Dim verticalInset As Single = DataGridTokens.ToPx(1.0F, dpi)
            Return New SKRect(rect.Left + left,
                              rect.Top + verticalInset,
                              rect.Right - right,
                              rect.Bottom - verticalInset)
        End Function

        ''' <summary>
        ''' Paints the summary footer row: background, accent strip, a tint and text for each
        ''' summary cell, column dividers, then the pinned divider and overflow fades. Columns go
        ''' through the same realized-index and clipping steps as DrawRows, so footer cells line up
        ''' with the data cells above.
        ''' </summary>
        Friend Shared Sub DrawSummaryFooter(canvas As SKCanvas,
                                            ctx As DRAVOLIOThemeContext,
                                            view As DRAVOLIODataView,
                                            layout As DRAVOLIODataGridColumnLayout,
                                            summaryRow As DRAVOLIODataGridSummaryRow,
                                            footerRect As SKRect,
                                            horizontalOverflowBefore As Boolean,
                                            horizontalOverflowAfter As Boolean)
            ' A missing summary row, or one with no content, draws nothing, not even the
            ' background. An empty summary therefore leaves the footer area as the surface
            ' beneath.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse view Is Nothing OrElse layout Is Nothing OrElse
               summaryRow Is Nothing OrElse Not summaryRow.HasContent OrElse
               footerRect.Width <= 0 OrElse footerRect.Height <= 0 Then
                Return
            End If

            Dim dpi As Single = SafeDpi(ctx)
            Dim theme As IMASAppTheme = ctx.Theme
            Dim frame = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface)
            Dim bg As SKColor = If(frame IsNot Nothing, frame.SurfaceTop, New SKColor(238, 243, 250))
            Dim grid As SKColor = If(frame IsNot Nothing, frame.SeparatorHairline, New SKColor(174, 184, 198, 160))
            Dim accent As SKColor = If(frame IsNot Nothing, frame.BorderAccent, New SKColor(70, 128, 220))
            Dim text As SKColor = ResolveTextColor(theme, False)
            Dim secondaryText As SKColor = ResolveTextColor(theme, True)
            Dim strokeWidth As Single = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))

            Dim state As Integer = canvas.Save()
            Try
                canvas.ClipRect(footerRect, SKClipOperation.Intersect, True)

                Using fill As New SKPaint() With {.IsAntialias = False, .Color = bg, .Style = SKPaintStyle.Fill}
                    canvas.DrawRect(footerRect, fill)
                End Using

                ' A two-unit accent strip at alpha 135 runs along the top edge.
                ' DrawRowSelectorFooter draws the same strip for the selector column.
                Using topAccent As New SKPaint() With {.IsAntialias = False, .Color = WithAlpha(accent, 135), .Style = SKPaintStyle.Fill}
                    Dim accentRect As New SKRect(footerRect.Left, footerRect.Top, footerRect.Right, footerRect.Top + Math.Max(1.0F, DataGridTokens.ToPx(2.0F, dpi)))
                    canvas.DrawRect(accentRect, topAccent)
                End Using

                ' The paint named separator is used here as the fill for summary cell tints. The
                ' divider paint draws the lines.
                Using separator As New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                    Using divider As New SKPaint() With {.IsAntialias = False, .Color = grid, .StrokeWidth = strokeWidth}
                        canvas.DrawLine(footerRect.Left, footerRect.Top, footerRect.Right, footerRect.Top, divider)

                        For Each columnIndex As Integer In layout.RealizedColumnIndexes
                            If columnIndex < 0 OrElse columnIndex >= view.Columns.Count OrElse columnIndex >= layout.ColumnRects.Count Then Continue For

                            Dim column As DRAVOLIODataGridColumn = view.Columns(columnIndex)
                            If column Is Nothing OrElse Not column.IsVisible Then Continue For

                            Dim cellRect As SKRect = layout.ColumnRects(columnIndex)
                            cellRect.Top = footerRect.Top
                            cellRect.Bottom = footerRect.Bottom

                            Dim visibleCellRect As SKRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, footerRect)
                            If visibleCellRect.Width <= 0 OrElse visibleCellRect.Height <= 0 Then Continue For

                            Dim entry As DRAVOLIODataGridSummaryCell = summaryRow.GetCell(columnIndex)
                            ' Only entries with text get a tint and text. Columns without a
                            ' summary entry still get their right divider.
                            If entry IsNot Nothing AndAlso entry.HasText Then
                                separator.Color = If(entry.IsPrimary, WithAlpha(accent, 24), WithAlpha(accent, 12))
                                canvas.DrawRect(visibleCellRect, separator)

                                Dim summaryColor As SKColor = If(entry.IsPrimary,
                                                                 text,
                                                                 secondaryText)
                                ' Numeric summaries are always right-aligned, whatever the column
                                ' alignment. Other summaries follow the column.
                                Dim summaryAlignment As DRAVOLIOHorizontalAlignment = If(entry.IsNumericSummary,
                                                                                    DRAVOLIOHorizontalAlignment.Right,
                                                                                    column.TextAlignment)
                                DrawTextClipped(canvas,
                                                ctx,
                                                entry.Text,
                                                summaryColor,
                                                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                visibleCellRect,
                                                summaryAlignment)
                            End If

                            ' Each divider sits at the clipped right edge of its cell, matching
                            ' the dividers in DrawRows.
                            canvas.DrawLine(visibleCellRect.Right, visibleCellRect.Top, visibleCellRect.Right, visibleCellRect.Bottom, divider)
                        Next
                    End Using
                End Using

                ' Drawn after the cells and before the clip is restored, so the pinned divider and
                ' fades stay inside the footer rectangle.
                DrawPinnedColumnDivider(canvas, footerRect, layout, accent, dpi)
                DrawHorizontalOverflowFades(canvas, footerRect, accent, horizontalOverflowBefore, horizontalOverflowAfter, dpi, layout.PinnedWidthPx)
            Finally
                canvas.RestoreToCount(state)
            End Try
        End Sub

        ''' <summary>
        ''' Draws one line of text inside rect with eight-unit side insets and one-unit vertical
        ''' insets, clipped to that padded rectangle. Null text becomes empty, and rectangles too
        ''' small for the padding draw nothing.
        ''' </summary>
        Private Shared Sub DrawTextClipped(canvas As SKCanvas,
                                           ctx As DRAVOLIOThemeContext,
                                           text As String,
                                           color As SKColor,
                                           style As DRAVOLIOTypography.DRAVOLIOTextStyle,
                                           rect As SKRect,
                                           alignment As DRAVOLIOHorizontalAlignment)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rect.Width <= 2 OrElse rect.Height <= 2 Then Return

            Dim dpi As Single = SafeDpi(ctx)
            Dim leftInset As Single = DataGridTokens.ToPx(8.0F, dpi)
            Dim rightInset As Single = DataGridTokens.ToPx(8.0F, dpi)
            Dim verticalInset As Single = DataGridTokens.ToPx(1.0F, dpi)
            ' These insets match ResolveTextClip, so cell text, boolean chips and editor text all
            ' start at the same x inside a cell.
            Dim textRect As New SKRect(rect.Left + leftInset,
                                       rect.Top + verticalInset,
                                       rect.Right - rightInset,
                                       rect.Bottom - verticalInset)
            If textRect.Width <= 1 OrElse textRect.Height <= 1 Then Return

            ' A separate save and clip per text run keeps long labels from painting into
            ' neighbouring cells or over the indicators beside them.
            Dim state As Integer = canvas.Save()
            Try
                canvas.ClipRect(textRect, SKClipOperation.Intersect, True)
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                            ctx,
                                                            If(text, String.Empty),
                                                            textRect,
                                                            dpi,
                                                            style,
                                                            color,
                                                            ResolveTextAlign(alignment))
            Finally
                canvas.RestoreToCount(state)
            End Try
        End Sub

        ''' <summary>
        ''' Maps the grid's horizontal alignment onto the typography alignment. Center and Right map
        ''' directly, and any other value becomes Left.
        ''' </summary>
        Private Shared Function ResolveTextAlign(alignment As DRAVOLIOHorizontalAlignment) As TypographyTextPrimitives.TextAlign
            Select Case alignment
                Case DRAVOLIOHorizontalAlignment.Center
                    Return TypographyTextPrimitives.TextAlign.Center
                Case DRAVOLIOHorizontalAlignment.Right
                    Return TypographyTextPrimitives.TextAlign.Right
                Case Else
                    Return TypographyTextPrimitives.TextAlign.Left
            End Select
        End Function

        ' Draws the header surface, labels and column separators.
        Friend Shared Sub DrawHeader(canvas As SKCanvas,
                                     ctx As DRAVOLIOThemeContext,
                                     view As DRAVOLIODataView,
                                     layout As DRAVOLIODataGridColumnLayout,
                                     headerRect As SKRect,
                                     sortColumnKey As String,
                                     sortDirection As DRAVOLIODataGridSortDirection,
                                     hoveredHeaderColumnIndex As Integer,
                                     activeColumnMenuIndex As Integer,
                                     resizeCueColumnIndex As Integer,
                                     selectedColumnIndex As Integer,
                                     selectionAnchorColumnIndex As Integer,
                                     selectionMode As DRAVOLIODataGridSelectionMode,
                                     horizontalOverflowBefore As Boolean,
                                     horizontalOverflowAfter As Boolean)
            ' Paints the column header in three passes over the realized columns: background
            ' tints, then dividers, then labels with their sort, filter and group indicators. The
            ' resize cue, pinned divider and overflow fades are drawn on top. Nothing is drawn
            ' when an input is missing or the rectangle has no area.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse view Is Nothing OrElse layout Is Nothing OrElse
               headerRect.Width <= 0 OrElse headerRect.Height <= 0 Then
                Return
            End If

            Dim dpi As Single = SafeDpi(ctx)
            Dim theme As IMASAppTheme = ctx.Theme
            Dim frame = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface)
            Dim bg As SKColor = If(frame IsNot Nothing, frame.SurfaceTop, New SKColor(235, 240, 248))
            Dim separator As SKColor = If(frame IsNot Nothing, frame.SeparatorHairline, New SKColor(174, 184, 198, 160))
            Dim accent As SKColor = If(frame IsNot Nothing, frame.BorderAccent, New SKColor(70, 128, 220))
            Dim textColor As SKColor = ResolveTextColor(theme, False)
            Dim strokeWidth As Single = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))

            ' In Cell mode the header highlights the selected column range, from anchor to current
            ' with the anchor falling back to current. In Row mode both ends stay -1, so no real
            ' column index passes the range test.
            Dim selectedColumnStart As Integer = -1
            Dim selectedColumnEnd As Integer = -1
            If selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                Dim anchorColumn As Integer = If(selectionAnchorColumnIndex >= 0, selectionAnchorColumnIndex, selectedColumnIndex)
                If selectedColumnIndex >= 0 AndAlso anchorColumn >= 0 Then
                    selectedColumnStart = Math.Min(anchorColumn, selectedColumnIndex)
                    selectedColumnEnd = Math.Max(anchorColumn, selectedColumnIndex)
                End If
            End If

            Dim state As Integer = canvas.Save()
            Try
                canvas.ClipRect(headerRect, SKClipOperation.Intersect, True)

                ' The material gateway gets the first try at the header body. The flat fill is
                ' drawn only when the gateway does not draw.
                If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawControlBodySurface(canvas, ctx, headerRect, "auto", dpi, 0.0F, 1.0F, 3, 1,
                                                                                    DRAVOLIOSurfaceFrameStrength.Level2) Then
                    Using fill As New SKPaint() With {.IsAntialias = False, .Color = bg, .Style = SKPaintStyle.Fill}
                        canvas.DrawRect(headerRect, fill)
                    End Using
                End If

                Using markerFill As New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                    ' A general filter puts a two-unit accent strip across the top of the whole
                    ' header.
                    If view.HasGeneralFilter Then
                        markerFill.Color = WithAlpha(accent, 72)
                        Dim markerHeight As Single = Math.Max(1.0F, DataGridTokens.ToPx(2.0F, dpi))
                        Dim markerRect As New SKRect(headerRect.Left, headerRect.Top, headerRect.Right, headerRect.Top + markerHeight)
                        canvas.DrawRect(markerRect, markerFill)
                    End If

                    ' First pass: translucent tints for each visible column. They stack, so a
                    ' column that is selected, hovered, has its menu open and is sorted gets four
                    ' layers of accent.
                    For Each columnIndex As Integer In layout.RealizedColumnIndexes
                        If columnIndex < 0 OrElse columnIndex >= view.Columns.Count OrElse columnIndex >= layout.ColumnRects.Count Then Continue For

                        Dim column As DRAVOLIODataGridColumn = view.Columns(columnIndex)
                        If column Is Nothing OrElse Not column.IsVisible Then Continue For

                        Dim cellRect As SKRect = layout.ColumnRects(columnIndex)
                        cellRect.Top = headerRect.Top
                        cellRect.Bottom = headerRect.Bottom

                        Dim visibleCellRect As SKRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, headerRect)
                        If visibleCellRect.Width <= 0 OrElse visibleCellRect.Height <= 0 Then Continue For

                        ' The range is inclusive. For example, anchor column 4 and selected column
                        ' 2 tint columns 2, 3 and 4.
                        If columnIndex >= selectedColumnStart AndAlso columnIndex <= selectedColumnEnd Then
                            markerFill.Color = WithAlpha(accent, 26)
                            canvas.DrawRect(visibleCellRect, markerFill)
                        End If

                        ' Hover and an open column menu use the same alpha 18, so a column in both
                        ' states gets twice the tint.
                        If columnIndex = hoveredHeaderColumnIndex Then
                            markerFill.Color = WithAlpha(accent, 18)
                            canvas.DrawRect(visibleCellRect, markerFill)
                        End If

                        If columnIndex = activeColumnMenuIndex Then
                            markerFill.Color = WithAlpha(accent, 18)
                            canvas.DrawRect(visibleCellRect, markerFill)
                        End If

                        ' Sort matching is by column key and ignores case. It also requires a sort
                        ' direction other than None, so a leftover key with no direction tints
                        ' nothing.
                        If sortDirection <> DRAVOLIODataGridSortDirection.None AndAlso
                           String.Equals(column.Key, sortColumnKey, StringComparison.OrdinalIgnoreCase) Then
                            markerFill.Color = WithAlpha(accent, 18)
                            canvas.DrawRect(visibleCellRect, markerFill)
                        End If
                    Next
                End Using

                ' Second pass: the bottom hairline, then a right divider for each column. Dividers
                ' run the full header height at the clipped right edge.
                Using divider As New SKPaint() With {.IsAntialias = False, .Color = separator, .StrokeWidth = strokeWidth}
                    canvas.DrawLine(headerRect.Left, headerRect.Bottom, headerRect.Right, headerRect.Bottom, divider)

                    ' This pass checks only the layout's rectangle list and not view columns or
                    ' visibility, so every realized layout index inside bounds gets a divider.
                    For Each columnIndex As Integer In layout.RealizedColumnIndexes
                        If columnIndex < 0 OrElse columnIndex >= layout.ColumnRects.Count Then Continue For

                        Dim cellRect As SKRect = layout.ColumnRects(columnIndex)
                        cellRect.Top = headerRect.Top
                        cellRect.Bottom = headerRect.Bottom

                        Dim visibleCellRect As SKRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, headerRect)
                        If visibleCellRect.Width <= 0 OrElse visibleCellRect.Height <= 0 Then Continue For

                        canvas.DrawLine(visibleCellRect.Right, headerRect.Top, visibleCellRect.Right, headerRect.Bottom, divider)
                    Next
                End Using

                ' Third pass: labels and indicators go on after all tints and dividers, so text is
                ' never covered by a later column's background.
                For Each columnIndex As Integer In layout.RealizedColumnIndexes
                    If columnIndex < 0 OrElse columnIndex >= view.Columns.Count OrElse columnIndex >= layout.ColumnRects.Count Then Continue For

                    Dim column As DRAVOLIODataGridColumn = view.Columns(columnIndex)
                    If column Is Nothing OrElse Not column.IsVisible Then Continue For

                    Dim cellRect As SKRect = layout.ColumnRects(columnIndex)
                    cellRect.Top = headerRect.Top
                    cellRect.Bottom = headerRect.Bottom

                    Dim visibleCellRect As SKRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, headerRect)
                    If visibleCellRect.Width <= 0 OrElse visibleCellRect.Height <= 0 Then Continue For

                    ' The sort test matches the one in the tint pass, so a sorted column gets both
                    ' the tint and the arrow.
                    Dim isSorted As Boolean = sortDirection <> DRAVOLIODataGridSortDirection.None AndAlso
                                              String.Equals(column.Key, sortColumnKey, StringComparison.OrdinalIgnoreCase)
                    Dim hasColumnFilter As Boolean = view.HasActiveFilterForColumn(column.Key)
                    Dim hasColumnGrouping As Boolean = view.HasActiveGroupingForColumn(column.Key)
                    DrawHeaderCell(canvas,
                                   ctx,
                                   column.HeaderText,
                                   textColor,
                                   accent,
                                   visibleCellRect,
                                   column.TextAlignment,
                                   isSorted,
                                   sortDirection,
                                   hasColumnFilter,
                                   hasColumnGrouping,
                                   dpi)
                Next

                ' The resize cue is drawn after the labels so it shows over header text near the
                ' column edge.
                DrawHeaderResizeCue(canvas, layout, headerRect, resizeCueColumnIndex, accent, dpi)
                DrawPinnedColumnDivider(canvas, headerRect, layout, accent, dpi)
                DrawHorizontalOverflowFades(canvas, headerRect, accent, horizontalOverflowBefore, horizontalOverflowAfter, dpi, layout.PinnedWidthPx)
            Finally
                canvas.RestoreToCount(state)
            End Try
        End Sub

        ''' <summary>
        ''' Draws a header label with room reserved on the right for up to three indicators, twelve
        ''' units each. The indicators are placed from right to left in the order sort, filter,
        ''' group.
        ''' </summary>
        Private Shared Sub DrawHeaderCell(canvas As SKCanvas,
                                          ctx As DRAVOLIOThemeContext,
                                          text As String,
                                          textColor As SKColor,
                                          accent As SKColor,
                                          rect As SKRect,
                                          alignment As DRAVOLIOHorizontalAlignment,
                                          isSorted As Boolean,
                                          sortDirection As DRAVOLIODataGridSortDirection,
                                          hasColumnFilter As Boolean,
                                          hasColumnGrouping As Boolean,
                                          dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rect.Width <= 2 OrElse rect.Height <= 2 Then Return

            ' Example: a sorted, filtered column reserves 24 units, and the label's right edge
            ' moves in by that much.
            Dim indicatorReserve As Single = 0.0F
            If isSorted Then
                indicatorReserve += DataGridTokens.ToPx(12.0F, dpi)
            End If
            If hasColumnFilter Then
                indicatorReserve += DataGridTokens.ToPx(12.0F, dpi)
            End If
            If hasColumnGrouping Then
                indicatorReserve += DataGridTokens.ToPx(12.0F, dpi)
            End If

            Dim labelRect As SKRect = rect
            If indicatorReserve > 0 Then
                ' The label keeps at least one pixel of width even when the reserve is wider than
                ' the cell, so the text clip never inverts.
                labelRect.Right = Math.Max(labelRect.Left + 1.0F, labelRect.Right - indicatorReserve)
            End If

            DrawTextClipped(canvas, ctx, text, textColor, DRAVOLIOTypography.DRAVOLIOTextStyle.Button, labelRect, alignment)

            ' The first indicator's right edge sits nine units in from the cell edge, and each one
            ' placed moves the next twelve units left. With all three, they end at 9, 21 and 33
            ' units from the right.
            Dim rightX As Single = rect.Right - DataGridTokens.ToPx(9.0F, dpi)
            Dim centerY As Single = rect.MidY

            If isSorted Then
                DrawSortIndicator(canvas, accent, rightX, centerY, sortDirection, dpi)
                rightX -= DataGridTokens.ToPx(12.0F, dpi)
            End If

            If hasColumnFilter Then
                DrawFilterIndicator(canvas, accent, rightX, centerY, dpi)
                rightX -= DataGridTokens.ToPx(12.0F, dpi)
            End If

            If hasColumnGrouping Then
                DrawGroupIndicator(canvas, accent, rightX, centerY, dpi)
            End If
        End Sub

        ''' <summary>
        ''' Draws a filled triangle whose right edge is at rightPx. Its width is the indicator size,
        ''' at least three pixels and otherwise seven units, and its height is 0.7 of that size.
        ''' </summary>
        Private Shared Sub DrawSortIndicator(canvas As SKCanvas,
                                             accent As SKColor,
                                             rightPx As Single,
                                             centerY As Single,
                                             direction As DRAVOLIODataGridSortDirection,
                                             dpi As Single)
            If canvas Is Nothing OrElse direction = DRAVOLIODataGridSortDirection.None Then Return

            ' The indicator is centred vertically on centerY, reaching 0.35 of its size above and
            ' below.
            Dim indicatorSize As Single = Math.Max(3.0F, DataGridTokens.ToPx(7.0F, dpi))
            Dim left As Single = rightPx - indicatorSize

            Using path As New SKPath()
                ' Skia's y axis points down, so Ascending puts the apex above centerY as an upward
                ' triangle, and any other direction puts it below.
                If direction = DRAVOLIODataGridSortDirection.Ascending Then
                    path.MoveTo(left, centerY + indicatorSize * 0.35F)
                    path.LineTo(left + indicatorSize * 0.5F, centerY - indicatorSize * 0.35F)
                    path.LineTo(rightPx, centerY + indicatorSize * 0.35F)
                Else
                    path.MoveTo(left, centerY - indicatorSize * 0.35F)
                    path.LineTo(left + indicatorSize * 0.5F, centerY + indicatorSize * 0.35F)
                    path.LineTo(rightPx, centerY - indicatorSize * 0.35F)
                End If
                path.Close()

                Using fill As New SKPaint() With {.IsAntialias = True, .Color = accent, .Style = SKPaintStyle.Fill}
                    canvas.DrawPath(path, fill)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws the filter indicator as a dot in the same seven-unit slot as the sort arrow,
        ''' centred half a slot left of rightPx.
        ''' </summary>
        Private Shared Sub DrawFilterIndicator(canvas As SKCanvas,
                                               accent As SKColor,
                                               rightPx As Single,
                                               centerY As Single,
                                               dpi As Single)
            If canvas Is Nothing Then Return

            Dim markerSize As Single = Math.Max(3.0F, DataGridTokens.ToPx(7.0F, dpi))
            ' The radius is 0.42 of the slot, so the dot's diameter is a little under the slot
            ' width.
            Dim radius As Single = markerSize * 0.42F
            Using fill As New SKPaint() With {.IsAntialias = True, .Color = WithAlpha(accent, 210), .Style = SKPaintStyle.Fill}
                canvas.DrawCircle(rightPx - markerSize * 0.5F, centerY, radius, fill)
            End Using
        End Sub

        ''' <summary>
        ''' Draws the group indicator as a square with slightly rounded corners filling the
        ''' seven-unit slot. The corner radius is 0.22 of the size, with a one-pixel minimum.
        ''' </summary>
        Private Shared Sub DrawGroupIndicator(canvas As SKCanvas,
                                              accent As SKColor,
                                              rightPx As Single,
                                              centerY As Single,
                                              dpi As Single)
            If canvas Is Nothing Then Return

            Dim markerSize As Single = Math.Max(3.0F, DataGridTokens.ToPx(7.0F, dpi))
            Dim left As Single = rightPx - markerSize
            Dim radius As Single = Math.Max(1.0F, markerSize * 0.22F)
            Dim rect As New SKRect(left, centerY - markerSize * 0.5F, rightPx, centerY + markerSize * 0.5F)

            Using fill As New SKPaint() With {.IsAntialias = True, .Color = WithAlpha(accent, 220), .Style = SKPaintStyle.Fill}
                canvas.DrawRoundRect(rect, radius, radius, fill)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a two-unit accent bar over the right edge of the column under a resize pointer. It
        ''' draws nothing for a negative index or one beyond the layout's rectangle list.
        ''' </summary>
        Private Shared Sub DrawHeaderResizeCue(canvas As SKCanvas,
                                               layout As DRAVOLIODataGridColumnLayout,
                                               headerRect As SKRect,
                                               resizeCueColumnIndex As Integer,
                                               accent As SKColor,
                                               dpi As Single)
            If canvas Is Nothing OrElse layout Is Nothing OrElse resizeCueColumnIndex < 0 OrElse
               resizeCueColumnIndex >= layout.ColumnRects.Count Then
                Return
            End If

            Dim columnRect As SKRect = layout.ColumnRects(resizeCueColumnIndex)
            columnRect.Top = headerRect.Top
            columnRect.Bottom = headerRect.Bottom
            Dim visibleColumnRect As SKRect = layout.ResolveViewportClippedRect(resizeCueColumnIndex, columnRect, headerRect)
            If visibleColumnRect.Width <= 0 Then Return

            Dim cueWidth As Single = Math.Max(1.0F, DataGridTokens.ToPx(2.0F, dpi))
            ' The bar is centred on the clipped right edge, so it straddles the boundary the user
            ' is dragging.
            Dim cueRect As New SKRect(visibleColumnRect.Right - cueWidth * 0.5F,
                                      headerRect.Top,
                                      visibleColumnRect.Right + cueWidth * 0.5F,
                                      headerRect.Bottom)

            Using fill As New SKPaint() With {.IsAntialias = False, .Color = WithAlpha(accent, 180), .Style = SKPaintStyle.Fill}
                canvas.DrawRect(cueRect, fill)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a vertical accent guide at guideXPx across bounds while a column resize is in
        ''' progress. Positions outside bounds draw nothing, and both ends of bounds count as
        ''' inside.
        ''' </summary>
        Friend Shared Sub DrawColumnResizeGuide(canvas As SKCanvas,
                                                ctx As DRAVOLIOThemeContext,
                                                bounds As SKRect,
                                                guideXPx As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse bounds.Width <= 0 OrElse
               bounds.Height <= 0 OrElse guideXPx < bounds.Left OrElse
               guideXPx > bounds.Right Then
                Return
            End If

            Dim dpi As Single = SafeDpi(ctx)
            Dim theme As IMASAppTheme = ctx.Theme
            Dim frame = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface)
            Dim accent As SKColor = If(frame IsNot Nothing, frame.BorderAccent, New SKColor(70, 128, 220))
            Using guide As New SKPaint() With {.IsAntialias = True,
                                               .Color = WithAlpha(accent, 210),
                                               .Style = SKPaintStyle.Stroke,
                                               .StrokeWidth = Math.Max(1.0F,
                                                                       DataGridTokens.ToPx(1.5F, dpi))}
                canvas.DrawLine(guideXPx, bounds.Top, guideXPx, bounds.Bottom, guide)
            End Using
        End Sub

        ''' <summary>
        ''' Draws the boundary between pinned and scrolling columns: a soft flat shadow band to the
        ''' right of it, then an accent edge line on it. It draws nothing when the layout has no
        ''' pinned columns.
        ''' </summary>
        Private Shared Sub DrawPinnedColumnDivider(canvas As SKCanvas,
                                                   rect As SKRect,
                                                   layout As DRAVOLIODataGridColumnLayout,
                                                   accent As SKColor,
                                                   dpi As Single)
            If canvas Is Nothing OrElse layout Is Nothing OrElse Not layout.HasPinnedColumns OrElse
               rect.Width <= 2 OrElse rect.Height <= 2 Then
                Return
            End If

            ' The divider x is the pinned width from the left edge, clamped to rect. A divider
            ' that lands exactly on either edge is skipped, since there is no scrolling area
            ' beside it.
            Dim dividerX As Single = Math.Max(rect.Left, Math.Min(rect.Right, rect.Left + layout.PinnedWidthPx))
            If dividerX <= rect.Left OrElse dividerX >= rect.Right Then Return

            ' The shadow band is seven units wide, at least one pixel, and is cut at the right
            ' edge of rect.
            Dim dividerWidth As Single = Math.Max(1.0F, DataGridTokens.ToPx(7.0F, dpi))
            Dim shadowRect As New SKRect(dividerX,
                                         rect.Top,
                                         Math.Min(rect.Right, dividerX + dividerWidth),
                                         rect.Bottom)
            DRAVOLIOShadowPainter.DrawFlatRectShadow(canvas, shadowRect, accent.WithAlpha(28))

            Using edge As New SKPaint() With {.IsAntialias = True,
                                              .Color = accent.WithAlpha(190),
                                              .Style = SKPaintStyle.Stroke,
                                              .StrokeWidth = Math.Max(1.0F,
                                                                      DataGridTokens.ToPx(1.4F, dpi))}
                canvas.DrawLine(dividerX, rect.Top, dividerX, rect.Bottom, edge)
            End Using
        End Sub

        ''' <summary>
        ''' Tints read-only cells with the muted text colour at alpha 16. It draws nothing for cells
        ''' that are not read-only, for rectangles of one pixel or less, or when no paint set is
        ''' supplied.
        ''' </summary>
        Private Shared Sub DrawCellStateBackground(canvas As SKCanvas,
                                                   cellState As DRAVOLIODataGridCellVisualState,
                                                   cellRect As SKRect,
                                                   secondaryText As SKColor,
                                                   paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse cellState Is Nothing OrElse
               cellRect.Width <= 1 OrElse cellRect.Height <= 1 Then
                Return
            End If

            If cellState.IsReadOnly AndAlso
               paints IsNot Nothing Then
                paints.ReadOnlyCellFill.Color = WithAlpha(secondaryText, 16)
                canvas.DrawRect(cellRect, paints.ReadOnlyCellFill)
            End If
        End Sub

        ''' <summary>
        ''' Turns an anchor and a current index into inclusive start and end ranges for rows and,
        ''' outside Row mode, columns. A negative anchor falls back to the current index, and any
        ''' negative end clears its range to -1 to -1.
        ''' </summary>
        Private Shared Sub ResolveSelectionRange(selectionMode As DRAVOLIODataGridSelectionMode,
                                                 selectedRowIndex As Integer,
                                                 selectedColumnIndex As Integer,
                                                 selectionAnchorRowIndex As Integer,
                                                 selectionAnchorColumnIndex As Integer,
                                                 ByRef rowStart As Integer,
                                                 ByRef rowEnd As Integer,
                                                 ByRef columnStart As Integer,
                                                 ByRef columnEnd As Integer)
            ' Example: anchor -1 and selected 5 give anchorRow 5, so the range is 5 to 5. Anchor 2
            ' and selected 5 give 2 to 5.
            Dim anchorRow As Integer = If(selectionAnchorRowIndex >= 0, selectionAnchorRowIndex, selectedRowIndex)
            Dim currentRow As Integer = selectedRowIndex
            rowStart = Math.Min(anchorRow, currentRow)
            rowEnd = Math.Max(anchorRow, currentRow)
            ' If the current row is -1 while the anchor is valid, the Min is negative and the
            ' whole row range is cleared, so an anchor with no current selection highlights
            ' nothing.
            If rowStart < 0 OrElse rowEnd < 0 Then
                rowStart = -1
                rowEnd = -1
            End If

            ' Row mode has no column range. The -1 values make IsCellInsideSelection return False
            ' for every cell.
            If selectionMode = DRAVOLIODataGridSelectionMode.Row Then
                columnStart = -1
                columnEnd = -1
                Return
            End If

            ' Columns follow the same anchor fallback and negative-clear rules as rows.
            Dim anchorColumn As Integer = If(selectionAnchorColumnIndex >= 0, selectionAnchorColumnIndex, selectedColumnIndex)
            Dim currentColumn As Integer = selectedColumnIndex
            columnStart = Math.Min(anchorColumn, currentColumn)
            columnEnd = Math.Max(anchorColumn, currentColumn)
            If columnStart < 0 OrElse columnEnd < 0 Then
                columnStart = -1
                columnEnd = -1
            End If
        End Sub

        ''' <summary>
        ''' Inclusive row test. A cleared range (-1) or an inverted one contains no row.
        ''' </summary>
        Private Shared Function IsRowInsideSelection(rowIndex As Integer, rowStart As Integer, rowEnd As Integer) As Boolean
            If rowStart < 0 OrElse rowEnd < rowStart Then Return False
            Return rowIndex >= rowStart AndAlso rowIndex <= rowEnd
        End Function

        ''' <summary>
        ''' A cell is selected only when its row is inside the row range and its column is inside a
        ''' valid column range. Row mode's -1 columns therefore never match.
        ''' </summary>
        Private Shared Function IsCellInsideSelection(rowIndex As Integer,
                                                      columnIndex As Integer,
                                                      rowStart As Integer,
                                                      rowEnd As Integer,
                                                      columnStart As Integer,
                                                      columnEnd As Integer) As Boolean
            If Not IsRowInsideSelection(rowIndex, rowStart, rowEnd) Then Return False
            If columnStart < 0 OrElse columnEnd < columnStart Then Return False
            Return columnIndex >= columnStart AndAlso columnIndex <= columnEnd
        End Function

        ''' <summary>
        ''' Strokes the focus ring one unit inside the cell, so the whole stroke lies within the
        ''' viewport-clipped cell instead of being cut at its edges.
        ''' </summary>
        Private Shared Sub DrawFocusRing(canvas As SKCanvas,
                                         paint As SKPaint,
                                         rect As SKRect,
                                         dpi As Single)
            If canvas Is Nothing OrElse paint Is Nothing OrElse rect.Width <= 2 OrElse rect.Height <= 2 Then Return

            ' The inset is applied to a copy of the rectangle, which is a structure, so the
            ' caller's rectangle is left unchanged.
            Dim inflate As Single = DataGridTokens.ToPx(1.0F, dpi)
            Dim focusRect As SKRect = rect
            focusRect.Inflate(-inflate, -inflate)
            canvas.DrawRect(focusRect, paint)
        End Sub

        ''' <summary>
        ''' Draws a centred card with a left accent strip, a title line and a subtitle line chosen
        ''' from the title text. Nothing is drawn when there is no canvas or context, or when the
        ''' rectangle has no area.
        ''' </summary>
        Friend Shared Sub DrawEmptyState(canvas As SKCanvas,
                                         ctx As DRAVOLIOThemeContext,
                                         rect As SKRect,
                                         text As String)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rect.Width <= 0 OrElse rect.Height <= 0 Then Return

            Dim dpi As Single = SafeDpi(ctx)
            Dim theme As IMASAppTheme = ctx.Theme
            Dim frame = If(theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface)
            Dim accent As SKColor = If(frame IsNot Nothing, frame.BorderAccent, New SKColor(70, 128, 220))
            Dim fill As SKColor = If(frame IsNot Nothing, frame.SurfaceTop, New SKColor(255, 255, 255)).WithAlpha(190)
            Dim border As SKColor = If(frame IsNot Nothing, frame.BorderHairline, New SKColor(190, 200, 214, 160)).WithAlpha(90)
            Dim textColor As SKColor = ResolveTextColor(theme, False)
            Dim subText As SKColor = ResolveTextColor(theme, True)
            Dim message As String = If(text, String.Empty)
            ' The subtitle is picked from keywords in the title; see ResolveEmptyStateBody.
            Dim body As String = ResolveEmptyStateBody(message)

            Dim margin As Single = DataGridTokens.ToPx(18.0F, dpi)
            Dim maxWidth As Single = DataGridTokens.ToPx(360.0F, dpi)
            ' Card width is the rectangle width less an 18-unit margin on each side, at least one
            ' pixel and at most 360 units. For example, a 300-pixel area with a margin of 18
            ' pixels gives a 264-pixel card.
            Dim cardWidth As Single = Math.Min(Math.Max(1.0F, rect.Width - margin * 2.0F), maxWidth)
            ' Height follows the same margin rule and is capped at 88 units, twice 44. The card is
            ' then centred both ways in rect.
            Dim cardHeight As Single = Math.Min(Math.Max(1.0F, rect.Height - margin * 2.0F), DataGridTokens.ToPx(44.0F, dpi) * 2.0F)
            Dim left As Single = rect.Left + (rect.Width - cardWidth) * 0.5F
            Dim top As Single = rect.Top + (rect.Height - cardHeight) * 0.5F
            Dim cardRect As New SKRect(left, top, left + cardWidth, top + cardHeight)
            Dim radius As Single = DataGridTokens.ToPx(12.0F, dpi)

            Dim state As Integer = canvas.Save()
            Try
                canvas.ClipRect(rect, SKClipOperation.Intersect, True)

                Using fillPaint As New SKPaint() With {.IsAntialias = True,
                                                       .Color = fill,
                                                       .Style = SKPaintStyle.Fill}
                    canvas.DrawRoundRect(cardRect, radius, radius, fillPaint)
                End Using

                Using borderPaint As New SKPaint() With {.IsAntialias = True,
                                                         .Color = border,
                                                         .Style = SKPaintStyle.Stroke,
                                                         .StrokeWidth = Math.Max(1.0F,
                                                                                 DataGridTokens.ToPx(1.0F,
                                                                                                     dpi))}
                    canvas.DrawRoundRect(cardRect, radius, radius, borderPaint)
                End Using

                Dim accentWidth As Single = Math.Max(1.0F, DataGridTokens.ToPx(3.0F, dpi))
                Using accentFill As New SKPaint() With {.IsAntialias = False,
                                                        .Color = WithAlpha(accent, 72),
                                                        .Style = SKPaintStyle.Fill}
                    canvas.DrawRect(New SKRect(cardRect.Left,
                                               cardRect.Top,
                                               cardRect.Left + accentWidth,
                                               cardRect.Bottom),
                                    accentFill)
                End Using

                ' The title fills the band from six units below the card top down to 52 percent of
                ' the card height, with 14-unit side insets. The body takes the rest, ending six
                ' units above the bottom.
                Dim titleRect As New SKRect(cardRect.Left + DataGridTokens.ToPx(14.0F, dpi),
                                            cardRect.Top + DataGridTokens.ToPx(6.0F, dpi),
                                            cardRect.Right - DataGridTokens.ToPx(14.0F, dpi),
                                            cardRect.Top + cardRect.Height * 0.52F)
                Dim bodyRect As New SKRect(titleRect.Left,
                                           titleRect.Bottom,
                                           titleRect.Right,
                                           cardRect.Bottom - DataGridTokens.ToPx(6.0F, dpi))

                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                            ctx,
                                                            message,
                                                            titleRect,
                                                            dpi,
                                                            DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                                            textColor)
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                            ctx,
                                                            body,
                                                            bodyRect,
                                                            dpi,
                                                            DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                            subText)
            Finally
                canvas.RestoreToCount(state)
            End Try
        End Sub

        ''' <summary>
        ''' Picks a fixed English subtitle for the empty-state title by keyword, ignoring case.
        ''' "matching" is tested first, then "column", and any other title, including an empty one,
        ''' gets the add-rows hint.
        ''' </summary>
        Private Shared Function ResolveEmptyStateBody(title As String) As String
            Dim value As String = If(title, String.Empty)
            ' Example: "No matching rows" gives the filter hint, even when the title also contains
            ' "column", because this test comes first.
            If value.IndexOf("matching", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "Clear or change the filter"
            End If
            If value.IndexOf("column", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "Define columns before adding rows"
            End If
            Return "Add rows to display data"
        End Function

        ''' <summary>
        ''' Paints flat accent bands at alpha 34 where content overflows sideways: one just right of
        ''' the pinned area when content is hidden to the left, and one at the right edge when
        ''' content is hidden to the right.
        ''' </summary>
        Private Shared Sub DrawHorizontalOverflowFades(canvas As SKCanvas,
                                                       rect As SKRect,
                                                       accent As SKColor,
                                                       showBefore As Boolean,
                                                       showAfter As Boolean,
                                                       dpi As Single,
                                                       Optional pinnedWidthPx As Single = 0.0F)
            If canvas Is Nothing OrElse rect.Width <= 2 OrElse rect.Height <= 2 Then Return
            If Not showBefore AndAlso Not showAfter Then Return

            Dim fadeWidth As Single = Math.Max(1.0F, DataGridTokens.ToPx(8.0F, dpi))
            ' The left band starts after the pinned columns, with negative pinned widths treated
            ' as zero and the result clamped to rect, so it marks the edge of the scrolling area
            ' rather than the grid's outer edge.
            Dim viewportLeft As Single = Math.Max(rect.Left, Math.Min(rect.Right, rect.Left + Math.Max(0.0F, pinnedWidthPx)))

            Using fill As New SKPaint() With {.IsAntialias = False, .Color = accent.WithAlpha(34), .Style = SKPaintStyle.Fill}
                ' The left band is skipped when pinned columns fill the whole width, since there
                ' is no scrolling area to mark.
                If showBefore AndAlso viewportLeft < rect.Right Then
                    Dim beforeFade As New SKRect(viewportLeft, rect.Top, Math.Min(rect.Right, viewportLeft + fadeWidth), rect.Bottom)
                    canvas.DrawRect(beforeFade, fill)
                End If

                If showAfter Then
                    Dim afterFade As New SKRect(Math.Max(rect.Left, rect.Right - fadeWidth), rect.Top, rect.Right, rect.Bottom)
                    canvas.DrawRect(afterFade, fill)
                End If
            End Using
        End Sub

        ' Paints shared by the cells of one rows pass.
        Private NotInheritable Class DataGridCellPaintSet
            Implements IDisposable

            ''' <summary>
            ''' Row, cell, motion-overlay and hover fills all share this paint. Every user sets its
            ''' colour right before drawing, so none of them may rely on a colour left by an earlier
            ''' draw.
            ''' </summary>
            Friend ReadOnly RowFill As SKPaint
            Friend ReadOnly GridLine As SKPaint
            Friend ReadOnly FocusRing As SKPaint
            Friend ReadOnly ReadOnlyCellFill As SKPaint
            Friend ReadOnly BooleanChipFill As SKPaint
            Friend ReadOnly BooleanChipBorder As SKPaint
            Friend ReadOnly ModifiedRowFill As SKPaint
            Friend ReadOnly ModifiedCellStroke As SKPaint
            Friend ReadOnly EditSurfaceFill As SKPaint
            Friend ReadOnly EditSurfaceBorder As SKPaint
            Friend ReadOnly EditSelectionFill As SKPaint
            Friend ReadOnly EditCaretStroke As SKPaint

            ''' <summary>
            ''' Only the grid line and focus ring get their colour and width here, since they stay
            ''' fixed for the pass. Every other paint gets its colour, and for strokes its width,
            ''' from the helper that uses it.
            ''' </summary>
            Friend Sub New(separator As SKColor,
                           accent As SKColor,
                           dpi As Single)
                RowFill = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                GridLine = New SKPaint() With {.IsAntialias = False, .Color = separator, .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))}
                FocusRing = New SKPaint() With {.IsAntialias = True, .Color = WithAlpha(accent, 170), .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.15F, dpi))}
                ReadOnlyCellFill = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                BooleanChipFill = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                BooleanChipBorder = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke}
                ModifiedRowFill = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                ModifiedCellStroke = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Stroke}
                EditSurfaceFill = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                EditSurfaceBorder = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke}
                EditSelectionFill = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                EditCaretStroke = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Stroke}
            End Sub

            ''' <summary>
            ''' Disposes each of the twelve paints. DrawRows creates the set in a Using block, so
            ''' this runs when the rows pass ends, even when it ends with an exception.
            ''' </summary>
            Private Sub System_IDisposable_Dispose() Implements IDisposable.Dispose
                RowFill.Dispose()
                GridLine.Dispose()
                FocusRing.Dispose()
                ReadOnlyCellFill.Dispose()
                BooleanChipFill.Dispose()
                BooleanChipBorder.Dispose()
                ModifiedRowFill.Dispose()
                ModifiedCellStroke.Dispose()
                EditSurfaceFill.Dispose()
                EditSurfaceBorder.Dispose()
                EditSelectionFill.Dispose()
                EditCaretStroke.Dispose()
            End Sub
        End Class
    End Class
End Namespace
