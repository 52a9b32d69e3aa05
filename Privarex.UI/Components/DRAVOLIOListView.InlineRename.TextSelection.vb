' Provides the single-line inline rename editor of the list view and several column and hit-test
' helpers that delegate to layout services. The editor state lives in shared fields: the edit
' text, a caret index, and a selection held as a start and length, where a start of -1 means no
' selection. Editing methods (replace, backspace, delete, cut, paste) and caret moves change the
' text or caret, clear _inlineRenameLastErrorText and call InvalidateVisual. Drawing first
' resolves a per-view-mode text rectangle for the item being renamed, then widens and clips it
' into the editor rectangle. That rectangle is cached in _inlineRenameEditorRectPx, and
' MoveInlineRenameCaretFromPoint reuses it, so a click maps against the last painted editor. Caret
' drawing and click mapping both measure prefixes of the text with the same Body-style paint,
' which keeps the caret, the selection and the hit positions aligned.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOListView
        Inherits DRAVOLIOControlBase
        Implements IMASControlRuntimeServicesConsumer
        Implements IMASScrollContentSizeContract
        Implements IMASIntrinsicSizeContract
        Implements IMASLayoutParticipant

        '---------------------
        ' Geometry Snapshot
        '---------------------
        '---------------------
        ' Sort
        '---------------------

        '---------------------
        ' Virtualization
        '---------------------

        '--- Text Selection, Inline Rename ---
        Private Sub SelectInlineRenameRange(
                                           start As Integer,
                                           length As Integer
                                           )

            ' A Nothing text is treated as empty, so every clamp below works against a length of 0
            ' and the selection simply collapses.
            Dim source As String = If(_inlineRenameText, String.Empty)
            Dim textLength As Integer = source.Length

            ' Clamps the requested start into 0..textLength. For the 6-character text "report", a
            ' start of 9 becomes 6 and a start of -2 becomes 0.
            Dim selectionStart As Integer = Math.Max(
                                                    0,
                                                    Math.Min(
                                                            textLength,
                                                            start
                                                            )
                                                    )

            ' The length may only cover what remains after the clamped start. For example, start 4
            ' with length 10 on "report" gives Min(2, 10) = 2, and a negative length gives 0.
            Dim selectionLength As Integer = Math.Max(
                                                    0,
                                                    Math.Min(
                                                            textLength - selectionStart,
                                                            length
                                                            )
                                                    )

            ' A zero-length range is stored as the sentinel pair -1/0 rather than as an empty
            ' range at a real index, because HasInlineRenameSelection tests for exactly that pair.
            If selectionLength <= 0 Then

                _inlineRenameSelectionStart = -1
                _inlineRenameSelectionLength = 0

            Else

                _inlineRenameSelectionStart = selectionStart
                _inlineRenameSelectionLength = selectionLength

            End If

            ' The caret is placed at the end of the range. Start 1 with length 3 puts it at 4, and
            ' an empty range leaves it at the clamped start. SetInlineRenameCaret overwrites this
            ' value when the caret belongs at the other end.
            _inlineRenameCaretIndex = selectionStart + selectionLength

        End Sub

        ''' <summary>
        ''' Drops only the selection and leaves the caret index where it is. Callers set the caret
        ''' themselves before or after calling this.
        ''' </summary>
        Private Sub ClearInlineRenameSelection()

            _inlineRenameSelectionStart = -1
            _inlineRenameSelectionLength = 0

        End Sub

        ''' <summary>
        ''' Both halves are required. Start -1 is the "no selection" sentinel, and a non-negative
        ''' start with length 0 also counts as no selection.
        ''' </summary>
        Private Function HasInlineRenameSelection() As Boolean

            Return _inlineRenameSelectionStart >= 0 AndAlso
                    _inlineRenameSelectionLength > 0

        End Function

        ''' <summary>
        ''' A relative move. All clamping happens in SetInlineRenameCaret, so a delta that
        ''' overshoots either end stops at 0 or at the text length.
        ''' </summary>
        Private Sub MoveInlineRenameCaret(
                                         delta As Integer,
                                         extendSelection As Boolean
                                         )

            SetInlineRenameCaret(
                                _inlineRenameCaretIndex + delta,
                                extendSelection
                                )

        End Sub

        ''' <summary>
        ''' The central caret update used by keyboard and pointer moves. It either collapses the
        ''' selection or grows and shrinks it around a fixed anchor.
        ''' </summary>
        Private Sub SetInlineRenameCaret(
                                        index As Integer,
                                        extendSelection As Boolean
                                        )

            Dim source As String = If(_inlineRenameText, String.Empty)
            Dim textLength As Integer = source.Length
            ' The target index is clamped into 0..length, so index -1 becomes 0 and index 50 on a
            ' 6-character text becomes 6.
            Dim target As Integer = Math.Max(
                                            0,
                                            Math.Min(
                                                    textLength,
                                                    index
                                                    )
                                            )

            ' When extending, the anchor is the end of the current selection that the caret is not
            ' on. With no selection, the current caret becomes the anchor. The new range always
            ' spans from the anchor to the target.
            If extendSelection Then

                ' With a selection, the anchor is the end opposite the caret. Without one, the
                ' anchor is the caret.
                Dim anchor As Integer = If(HasInlineRenameSelection(),
                If(_inlineRenameCaretIndex = _inlineRenameSelectionStart,
                   _inlineRenameSelectionStart + _inlineRenameSelectionLength,
                   _inlineRenameSelectionStart),
                _inlineRenameCaretIndex)

                ' Example: a selection from 2 to 5 with the caret at 5 has its anchor at 2, so a
                ' target of 6 selects 2..6. With the caret at 2, the anchor is 5, so a target of 1
                ' selects 1..5.
                Dim selectionStart As Integer = Math.Min(
                                                        anchor,
                                                        target
                                                        )

                ' If the target meets the anchor, for example caret 5, anchor 2 and target 2, the
                ' length is 0. SelectInlineRenameRange then clears the selection and the caret
                ' ends at 2.
                Dim selectionEnd As Integer = Math.Max(
                                                    anchor,
                                                    target
                                                    )

                ' This call puts the caret at the range end. The assignment that follows corrects
                ' that when the target is the left end.
                SelectInlineRenameRange(
                    selectionStart,
                    selectionEnd - selectionStart
                    )

                ' The caret must sit on the target end and not always on the right end. Otherwise
                ' the next extension would compute the anchor from the wrong side and flip the
                ' selection direction.
                _inlineRenameCaretIndex = target

            Else

                ' A plain move collapses any selection and places the caret at the clamped target.
                _inlineRenameCaretIndex = target
                ClearInlineRenameSelection()

            End If

            ' Every caret move clears the error text. That switches the editor border in
            ' DrawInlineRenameEditor back from the error color to the normal color.
            _inlineRenameLastErrorText = String.Empty
            InvalidateVisual()

        End Sub

        ''' <summary>
        ''' Maps a pointer position to a caret index and collapses the selection there. It works
        ''' against the editor rectangle cached by the last DrawInlineRenameEditor call.
        ''' </summary>
        Private Sub MoveInlineRenameCaretFromPoint(
                                                  ctx As DRAVOLIOThemeContext,
                                                  ptPx As SKPoint
                                                  )

            ' Applies the same 5*dpi horizontal inset that drawing uses, so a click resolves
            ' against the same text origin the caret was painted from. The DPI falls back to 1.0
            ' when there is no context.
            Dim textRect As SKRect = ResolveInlineRenameTextRectPx(
                                                                  _inlineRenameEditorRectPx,
                                                                  PixelSnap.SafeDpi(
                                                                                   If(ctx Is Nothing,
                                                                                      1.0F,
                                                                                      ctx.Dpi
                                                                                      )
                                                                                   )
                                                                  )

            ' Only the X coordinate matters. The editor is a single line, so the Y of the click is
            ' ignored.
            Dim index As Integer = ResolveInlineRenameIndexFromX(ctx,
                                                                textRect,
                                                                ptPx.X)

            ' A click never extends the selection; it always clears it and moves the caret.
            SetInlineRenameCaret(index, False)

        End Sub

        ''' <summary>
        ''' Used for typing, pasting and deleting. With a selection it replaces the selected range;
        ''' without one it inserts at the caret.
        ''' </summary>
        Private Sub ReplaceInlineRenameSelection(value As String)

            Dim inserted As String = If(value, String.Empty)
            Dim source As String = If(_inlineRenameText, String.Empty)
            ' With no selection this becomes a zero-length range at the caret, which turns Remove
            ' into a no-op and leaves a pure insertion.
            Dim selectionStart As Integer = _inlineRenameCaretIndex
            Dim selectionLength As Integer = 0

            If HasInlineRenameSelection() Then
                selectionStart = _inlineRenameSelectionStart
                selectionLength = _inlineRenameSelectionLength
            End If

            ' Clamping keeps String.Remove and String.Insert within the bounds of the current
            ' text. Both throw ArgumentOutOfRangeException on indices past the end.
            selectionStart = Math.Max(
                                    0,
                                    Math.Min(source.Length, selectionStart))

            ' The length is limited to the characters after the start, so start 4 with length 5 on
            ' a 6-character text removes only 2.
            selectionLength = Math.Max(
                                    0,
                                    Math.Min(source.Length - selectionStart, selectionLength))

            ' Example: "report.txt" with selection 0..6 and the inserted text "draft" gives
            ' "draft.txt", and the next line puts the caret at 5.
            _inlineRenameText = source.Remove(selectionStart, selectionLength).Insert(selectionStart, inserted)
            ' The caret lands right after the inserted text. Inserting an empty string leaves it
            ' at the start of the removed range.
            _inlineRenameCaretIndex = selectionStart + inserted.Length
            ClearInlineRenameSelection()
            _inlineRenameLastErrorText = String.Empty

            InvalidateVisual()

        End Sub

        ''' <summary>
        ''' Implements Backspace. A selection is deleted as a whole; otherwise the single character
        ''' before the caret is removed.
        ''' </summary>
        Private Sub BackspaceInlineRenameText()

            ' Deleting the selection takes priority and ends the operation, so the character
            ' before the selection is kept.
            If HasInlineRenameSelection() Then
                ReplaceInlineRenameSelection(String.Empty)
                Return
            End If

            Dim source As String = If(_inlineRenameText, String.Empty)

            ' With the caret at the start, or with an empty text, there is nothing before the
            ' caret and nothing changes.
            If _inlineRenameCaretIndex <= 0 OrElse source.Length <= 0 Then
                Return
            End If

            ' The caret is capped at the text length, so a caret past the end still removes the
            ' last character. For "abc" with the caret at 3, index 2 is removed, giving "ab" with
            ' the caret at 2.
            Dim removeIndex As Integer = Math.Min(source.Length,
                                                 _inlineRenameCaretIndex)

            ' Removes one UTF-16 code unit immediately before the caret.
            _inlineRenameText = source.Remove(removeIndex - 1, 1)
            _inlineRenameCaretIndex = removeIndex - 1
            _inlineRenameLastErrorText = String.Empty
            InvalidateVisual()

        End Sub

        ''' <summary>
        ''' Implements forward Delete. It removes a selection if there is one, otherwise the
        ''' character at the caret.
        ''' </summary>
        Private Sub DeleteInlineRenameText()

            If HasInlineRenameSelection() Then
                ReplaceInlineRenameSelection(String.Empty)
                Return
            End If

            Dim source As String = If(_inlineRenameText, String.Empty)

            ' When the caret is at or past the end there is no character after it, so the text
            ' stays unchanged.
            If _inlineRenameCaretIndex < 0 OrElse
                                        _inlineRenameCaretIndex >= source.Length Then
                Return
            End If

            ' The caret index stays put and the following characters shift into its position. For
            ' "abc" with the caret at 1, the result is "ac" with the caret still at 1.
            _inlineRenameText = source.Remove(
                                            _inlineRenameCaretIndex,
                                            1
                                            )

            _inlineRenameLastErrorText = String.Empty
            InvalidateVisual()

        End Sub

        ''' <summary>
        ''' Copies the selected text to the system clipboard. When cutSelection is True it also
        ''' deletes the selection, but only after the copy succeeded.
        ''' </summary>
        Private Sub CopyInlineRenameSelectionToClipboard(
                                                        cutSelection As Boolean
                                                        )

            ' Without a selection there is nothing to copy, and the clipboard is left untouched.
            If Not HasInlineRenameSelection() Then Return

            Dim source As String = If(_inlineRenameText, String.Empty)

            ' The stored selection is re-clamped against the current text before Substring, so an
            ' out-of-range start or length cannot throw.
            Dim selectionStart As Integer = Math.Max(
                                                    0,
                                                    Math.Min(
                                                            source.Length,
                                                            _inlineRenameSelectionStart
                                                            )
                                                    )

            Dim selectionLength As Integer = Math.Max(
                                                    0,
                                                    Math.Min(
                                                            source.Length - selectionStart,
                                                            _inlineRenameSelectionLength
                                                            )
                                                    )

            ' The clamped range can still end up empty, for example with a start at the text end.
            ' In that case nothing is copied.
            If selectionLength <= 0 Then Return

            Try

                ' Writes only the selected substring as Unicode text, matching the format that
                ' paste reads.
                System.Windows.Forms.Clipboard.SetText(
                                                      source.Substring(
                                                                        selectionStart,
                                                                        selectionLength
                                                                        ),
                                                      System.Windows.Forms.TextDataFormat.UnicodeText
                                                     )

            Catch ex As Exception

                ' A clipboard failure is routed to the silencer with a context label instead of
                ' propagating into the control.
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                    ex,
                    Nothing,
                    "CopyInlineRenameSelectionToClipboard"
                )

                ' Returning here skips the cut step, so a failed cut leaves the text intact rather
                ' than losing the selection.
                Return

            End Try

            ' The cut reuses ReplaceInlineRenameSelection with an empty string. That also resets
            ' the caret to the selection start, clears the error text and invalidates.
            If cutSelection Then
                ReplaceInlineRenameSelection(String.Empty)
            End If

        End Sub

        ''' <summary>
        ''' Pastes clipboard text as one line in place of the selection, or at the caret when there
        ''' is no selection.
        ''' </summary>
        Private Sub PasteInlineRenameTextFromClipboard()

            Try

                ' Only Unicode text is accepted. Any other clipboard content leaves the editor
                ' unchanged.
                If Not System.Windows.Forms.Clipboard.ContainsText(
                                                      System.Windows.Forms.TextDataFormat.UnicodeText
                                                      ) Then Return

                Dim clipboardText As String =
                    System.Windows.Forms.Clipboard.GetText(
                                                          System.Windows.Forms.TextDataFormat.UnicodeText
                                                          )

                ' An empty clipboard string is ignored, so pasting never just deletes the
                ' selection.
                If String.IsNullOrEmpty(clipboardText) Then Return

                ' Line breaks are stripped because the editor holds a single line. "a" followed by
                ' CR LF and then "b" pastes as "ab".
                clipboardText = clipboardText.Replace(vbCr, String.Empty).Replace(vbLf, String.Empty)

                ' Clipboard text made only of line breaks ends up empty here and is ignored like
                ' an empty clipboard.
                If clipboardText.Length <= 0 Then Return

                ' The edit happens inside the Try, so an exception raised during the replacement
                ' is also handled by the silencer below.
                ReplaceInlineRenameSelection(clipboardText)

            Catch ex As Exception

                ' Failures from ContainsText, GetText or the edit are swallowed with a context
                ' label, leaving the editor in whatever state it had reached.
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                    ex,
                    Nothing,
                    "PasteInlineRenameTextFromClipboard"
                )

            End Try

        End Sub

        ''' <summary>
        ''' Paints the editor over the item being renamed in this order: rounded fill, border,
        ''' selection highlight, text, caret. As a side effect it caches the editor rectangle that
        ''' pointer mapping reads.
        ''' </summary>
        Private Sub DrawInlineRenameEditor(
                                          canvas As SKCanvas,
                                          ctx As DRAVOLIOThemeContext,
                                          dpi As Single
                                          )

            ' Drawing happens only while rename is active and both a canvas and a theme context
            ' are present.
            If Not _inlineRenameActive OrElse canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            ' Guards against a rename index that no longer points into _items, for example after
            ' the item list shrank.
            If _inlineRenameIndex < 0 OrElse _inlineRenameIndex >= _items.Count Then
                Return
            End If

            Dim editorRectPx As SKRect = SKRect.Empty
            Dim textAlignValue As TypographyTextPrimitives.TextAlign =
                TypographyTextPrimitives.TextAlign.Left

            ' Resolves the text area for the current view mode. A False result, such as an item
            ' scrolled out of view or not selectable, hides the editor for this frame.
            If Not TryResolveInlineRenameTextRectPx(
                                                   _inlineRenameIndex,
                                                   dpi,
                                                   editorRectPx,
                                                   textAlignValue
                                                   ) Then Return

            ' Rectangles of 2px or less in either direction are treated as collapsed, and the
            ' editor is not drawn.
            If editorRectPx.Width <= 2.0F OrElse editorRectPx.Height <= 2.0F Then
                Return
            End If

            ' Widens the text area into the editor box and clips it to the rows viewport before
            ' any painting.
            editorRectPx = NormalizeInlineRenameEditorRect(editorRectPx, dpi)
            ' Cached so that MoveInlineRenameCaretFromPoint maps clicks against the rectangle
            ' actually painted this frame.
            _inlineRenameEditorRectPx = editorRectPx

            ' Without a theme there are no colors to resolve, so nothing is drawn. The cached
            ' rectangle has still been updated above.
            Dim theme As IMASAppTheme = ctx.Theme
            If theme Is Nothing Then Return

            ' Each color falls back to a fixed value when its theme family is missing: white for
            ' the fill, a blue for the border, a red for errors.
            Dim editorFillColor As SKColor = If(DRAVOLIOAppThemeContracts.Families(theme).FrameSurface IsNot Nothing,
                                               DRAVOLIOAppThemeContracts.Families(theme).FrameSurface.SurfaceTop,
                                               SKColors.White)

            Dim editorBorderColor As SKColor = If(DRAVOLIOAppThemeContracts.Foundation(theme).Brand IsNot Nothing,
                                                 DRAVOLIOAppThemeContracts.Foundation(theme).Brand.BrandPrimary,
                                                 New SKColor(0, 120, 215))

            Dim editorErrorColor As SKColor = If(DRAVOLIOAppThemeContracts.Foundation(theme).Semantics IsNot Nothing,
                                                DRAVOLIOAppThemeContracts.Foundation(theme).Semantics.Danger,
                                                New SKColor(220, 40, 40))

            ' Fixed alphas: the fill is nearly opaque at 245, the border 220, the error border
            ' 230.
            Dim editorFillResolved As SKColor = editorFillColor.WithAlpha(245)
            Dim editorBorderResolved As SKColor = editorBorderColor.WithAlpha(220)
            Dim textColorResolved As SKColor = ctx.TextColorTheme.PrimaryText
            ' The selection highlight is the border color at alpha 80, so the selected text stays
            ' readable over it.
            Dim selectionFillResolved As SKColor = editorBorderColor.WithAlpha(80)
            Dim errorBorderResolved As SKColor = editorErrorColor.WithAlpha(230)

            Using fillPaint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = editorFillResolved
            }
                ' The corner radius scales with DPI: 4px at 1.0 and 6px at 1.5.
                canvas.DrawRoundRect(editorRectPx, 4.0F * dpi, 4.0F * dpi, fillPaint)
            End Using

            ' The stroke is at least 1px wide and grows with DPI.
            Using strokePaint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = If(_inlineRenameLastErrorText.Length > 0,
                            errorBorderResolved,
                            editorBorderResolved)
            }
                canvas.DrawRoundRect(editorRectPx, 4.0F * dpi, 4.0F * dpi, strokePaint)
            End Using

            ' Derived from the normalized editor rectangle, not from the raw item text area, so
            ' the text sits 5*dpi inside the editor edges.
            Dim textRectPx As SKRect = ResolveInlineRenameTextRectPx(editorRectPx, dpi)

            ' The selection is painted before the text so that the glyphs are drawn over the
            ' translucent highlight.
            DrawInlineRenameSelection(
                                    canvas,
                                    ctx,
                                    textRectPx,
                                    dpi,
                                    selectionFillResolved
                                    )

            ' Uses the Body text style, the same style CreateInlineRenamePaint uses for measuring.
            ' This keeps caret and selection positions matched to the drawn glyphs.
            TypographyTextPrimitives.DrawSingleLineText(
                                    canvas,
                                    ctx,
                                    _inlineRenameText,
                                    textRectPx,
                                    dpi,
                                    DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                    textColorResolved,
                                    textAlignValue
                                    )

            ' The caret is drawn last so it stays on top of the text. It is skipped while a
            ' selection exists.
            DrawInlineRenameCaret(
                                canvas,
                                ctx,
                                textRectPx,
                                dpi,
                                textColorResolved
                                )

        End Sub

        ''' <summary>
        ''' Turns a resolved text area into the editor box. It adds padding, keeps Large Icon
        ''' editors between a minimum and maximum width around their center, clips to the viewport
        ''' with a 2*dpi margin and snaps the result to half pixels.
        ''' </summary>
        Private Function NormalizeInlineRenameEditorRect(
                                                        rect As SKRect,
                                                        dpi As Single
                                                        ) As SKRect

            Dim editorRect As SKRect = rect

            ' At dpi 1.5 the padding is 4.5px on the left and right and 3px on the top and bottom.
            Dim paddingX As Single = 3.0F * dpi
            Dim paddingY As Single = 2.0F * dpi

            editorRect.Left -= paddingX
            editorRect.Right += paddingX
            editorRect.Top -= paddingY
            editorRect.Bottom += paddingY

            ' In Large Icon mode the width is kept within 40..220 DIP, scaled by dpi, around the
            ' original center. A 30px text area at dpi 1 pads to 36 and is widened to 40 on the
            ' same midpoint.
            If _viewMode = DRAVOLIOListViewMode.LargeIcon Then

                Dim minWidthPx As Single = 40.0F * dpi
                Dim maxWidthPx As Single = 220.0F * dpi

                Dim width As Single = Math.Min(
                                              maxWidthPx,
                                              Math.Max(minWidthPx, editorRect.Width)
                                              )

                Dim centerX As Single = editorRect.MidX

                ' Re-centering preserves MidX, so widening or narrowing happens evenly on both
                ' sides.
                editorRect.Left = centerX - (width * 0.5F)
                editorRect.Right = centerX + (width * 0.5F)

            End If

            ' Each edge is clipped to 2*dpi inside the last rows viewport, so an editor near a
            ' viewport edge becomes narrower or shorter instead of overflowing.
            editorRect.Left = Math.Max(_lastRowsViewportPx.Left + (2.0F * dpi),
                                      editorRect.Left)
            editorRect.Right = Math.Min(_lastRowsViewportPx.Right - (2.0F * dpi),
                                        editorRect.Right)
            editorRect.Top = Math.Max(_lastRowsViewportPx.Top + (2.0F * dpi),
                                     editorRect.Top)
            editorRect.Bottom = Math.Min(_lastRowsViewportPx.Bottom - (2.0F * dpi),
                                         editorRect.Bottom)

            ' Half-pixel snapping aligns the 1px border strokes so they render crisply.
            Return PixelSnap.SnapRectHalf(editorRect)

        End Function

        ''' <summary>
        ''' Shared by drawing and by click mapping. Both must use this same 5*dpi horizontal inset
        ''' for the caret to appear where a click places it.
        ''' </summary>
        Private Function ResolveInlineRenameTextRectPx(
                                                      editorRect As SKRect,
                                                      dpi As Single
                                                      ) As SKRect

            ' At dpi 2.0 the text starts 10px inside the editor's left edge and ends 10px before
            ' its right edge. The full height is kept.
            Dim horizontalPaddingPx As Single = 5.0F * dpi

            Return New SKRect(
                             editorRect.Left + horizontalPaddingPx,
                             editorRect.Top,
                             editorRect.Right - horizontalPaddingPx,
                             editorRect.Bottom
                             )

        End Function

        ''' <summary>
        ''' Draws the translucent selection band between the X positions of the selection's start
        ''' and end indices.
        ''' </summary>
        Private Sub DrawInlineRenameSelection(
                                             canvas As SKCanvas,
                                             ctx As DRAVOLIOThemeContext,
                                             textRect As SKRect,
                                             dpi As Single,
                                             color As SKColor
                                             )

            If Not HasInlineRenameSelection() Then Return

            ' The paint comes from the Body style so the measured widths match the drawn text. A
            ' Nothing paint, meaning no typography, skips the highlight.
            Using paint As SKPaint = CreateInlineRenamePaint(ctx, color)
                If paint Is Nothing Then Return

                ' Each edge X is the text left plus the measured width of the prefix up to that
                ' index.
                Dim startX As Single = ResolveInlineRenameXForIndex(
                                                                   textRect,
                                                                   paint,
                                                                   _inlineRenameSelectionStart
                                                                   )

                Dim endX As Single = ResolveInlineRenameXForIndex(
                                                                 textRect,
                                                                 paint,
                                                                 _inlineRenameSelectionStart + _inlineRenameSelectionLength
                                                                 )

                ' Normalizes the order of the two edges so the band rectangle never has a negative
                ' width.
                If endX < startX Then
                    Dim swap As Single = startX
                    startX = endX
                    endX = swap
                End If

                ' The band is clipped horizontally to the text area and inset 3*dpi from its top
                ' and bottom.
                Dim selectionRect As SKRect = New SKRect(
                    Math.Max(textRect.Left, startX),
                    textRect.Top + (3.0F * dpi),
                    Math.Min(textRect.Right, endX),
                    textRect.Bottom - (3.0F * dpi)
                )

                ' A band of half a pixel or less, for example when both edges were clipped to the
                ' same side, is not drawn.
                If selectionRect.Width <= 0.5F Then Return

                paint.Style = SKPaintStyle.Fill
                paint.Color = color
                canvas.DrawRoundRect(selectionRect, 3.0F * dpi, 3.0F * dpi, paint)
            End Using

        End Sub

        ''' <summary>
        ''' Draws a vertical caret line at the caret index. It is only drawn when no selection
        ''' exists, because the highlight then marks the position instead.
        ''' </summary>
        Private Sub DrawInlineRenameCaret(
                                         canvas As SKCanvas,
                                         ctx As DRAVOLIOThemeContext,
                                         textRect As SKRect,
                                         dpi As Single,
                                         color As SKColor
                                         )

            If HasInlineRenameSelection() Then Return

            Using paint As SKPaint = CreateInlineRenamePaint(ctx, color)
                If paint Is Nothing Then Return

                ' Measures the prefix before the caret. The caret at index 0 sits exactly at the
                ' text left edge.
                Dim caretX As Single = ResolveInlineRenameXForIndex(
                                                                   textRect,
                                                                   paint,
                                                                   _inlineRenameCaretIndex
                                                                   )

                ' Keeps the caret inside the text area, so with text wider than the area the caret
                ' stops at the right edge.
                caretX = Math.Max(textRect.Left, Math.Min(textRect.Right, caretX))

                paint.Style = SKPaintStyle.Stroke
                paint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                paint.Color = color

                ' The X is snapped to a half pixel for a crisp 1px line, and the line is inset
                ' 4*dpi from the top and bottom of the text area.
                canvas.DrawLine(
                    PixelSnap.SnapHalf(caretX),
                    textRect.Top + (4.0F * dpi),
                    PixelSnap.SnapHalf(caretX),
                    textRect.Bottom - (4.0F * dpi),
                    paint
                )
            End Using

        End Sub

        ''' <summary>
        ''' Builds a measuring and drawing paint for the Body style, or returns Nothing when there
        ''' is no context or typography. The caller owns the returned paint and disposes it with
        ''' Using.
        ''' </summary>
        Private Function CreateInlineRenamePaint(
                                                ctx As DRAVOLIOThemeContext,
                                                color As SKColor
                                                ) As SKPaint

            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                Return Nothing
            End If

            Dim paint As SKPaint = ctx.Typography.CreatePaint(
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                color
            )

            If paint Is Nothing Then Return Nothing

            ' Antialiasing is switched on and dithering off for both the selection fill and the
            ' caret stroke.
            paint.IsAntialias = True
            paint.IsDither = False

            Return paint

        End Function

        ''' <summary>
        ''' Converts a character index into an X coordinate: the text area's left edge plus the
        ''' shaped width of the prefix before that index.
        ''' </summary>
        Private Function ResolveInlineRenameXForIndex(
                                                     textRect As SKRect,
                                                     paint As SKPaint,
                                                     index As Integer
                                                     ) As Single

            If paint Is Nothing Then Return textRect.Left

            Dim source As String = If(_inlineRenameText, String.Empty)
            ' Out-of-range indices clamp to the text ends. Index 20 on "abc" measures the whole
            ' "abc".
            Dim clampedIndex As Integer = Math.Max(
                                                  0,
                                                  Math.Min(
                                                          source.Length,
                                                          index
                                                          )
                                                  )

            ' Index 0 needs no measuring and maps straight to the left edge.
            If clampedIndex <= 0 Then Return textRect.Left

            ' Example: for "abc" at index 2, the width of "ab" is measured and added to
            ' textRect.Left.
            Dim width As Single = TextRendering.DRAVOLIOShapedText.MeasureWidth(
                                                                          source.Substring(0, clampedIndex),
                                                                          paint
                                                                          )

            Return textRect.Left + width

        End Function

        ''' <summary>
        ''' Converts an X coordinate into the nearest character boundary. It scans growing prefixes
        ''' until one is wider than the point, then picks the closer side of that character.
        ''' </summary>
        Private Function ResolveInlineRenameIndexFromX(
                                                      ctx As DRAVOLIOThemeContext,
                                                      textRect As SKRect,
                                                      x As Single
                                                      ) As Integer

            ' The color is irrelevant because this paint is used only to measure widths.
            Using paint As SKPaint = CreateInlineRenamePaint(ctx, SKColors.Black)
                If paint Is Nothing Then
                    ' Without a paint nothing can be measured, so the current caret is returned
                    ' and a click leaves it in place.
                    Return _inlineRenameCaretIndex
                End If

                Dim source As String = If(_inlineRenameText, String.Empty)
                ' An empty text has only one possible position, 0.
                If source.Length <= 0 Then Return 0

                ' Points left of the text area count as 0, so a click there resolves to index 0.
                Dim relativeX As Single = Math.Max(0.0F, x - textRect.Left)

                For i As Integer = 1 To source.Length
                    Dim currentWidth As Single = TextRendering.DRAVOLIOShapedText.MeasureWidth(
                                                                                          source.Substring(0, i),
                                                                                          paint
                                                                                          )
                    ' Stops at the first prefix that is wider than the point, which means the
                    ' point lies over character i-1.
                    If relativeX < currentWidth Then

                        Dim previousWidth As Single = TextRendering.DRAVOLIOShapedText.MeasureWidth(
                                                                                              source.Substring(0, i - 1),
                                                                                              paint
                                                                                              )
                        ' Chooses the nearer boundary by the character's midpoint. With widths 7
                        ' for "a" and 15 for "ab", x=10 is below (7+15)/2=11 and gives index 1,
                        ' while x=12 gives index 2.
                        Return If(relativeX < (previousWidth + currentWidth) * 0.5F,
                                  i - 1,
                                  i)
                    End If
                Next

                ' A point past the end of the whole text places the caret after the last
                ' character.
                Return source.Length
            End Using

        End Function

        ''' <summary>
        ''' Resolves the text area of an item for the current view mode. It fails for a missing or
        ''' non-selectable item, or while the last rows viewport is 1px or smaller.
        ''' </summary>
        Private Function TryResolveInlineRenameTextRectPx(
                                                         index As Integer,
                                                         dpi As Single,
                                                         ByRef textRect As SKRect,
                                                         ByRef align As TypographyTextPrimitives.TextAlign
                                                         ) As Boolean

            textRect = SKRect.Empty
            align = TypographyTextPrimitives.TextAlign.Left

            ' The output arguments are reset first, so a False result always leaves an empty
            ' rectangle and left alignment.
            If index < 0 OrElse index >= _items.Count Then Return False
            If _items(index) Is Nothing OrElse Not _items(index).IsSelectable Then Return False
            If _lastRowsViewportPx.Width <= 1.0F OrElse
                                        _lastRowsViewportPx.Height <= 1.0F Then Return False

            Select Case _viewMode
                Case DRAVOLIOListViewMode.Details
                    Return TryResolveDetailsInlineRenameTextRectPx(
                                                                  index,
                                                                  dpi,
                                                                  textRect,
                                                                  align
                                                                  )

                Case DRAVOLIOListViewMode.Tiles
                    Return TryResolveTilesInlineRenameTextRectPx(
                                                                index,
                                                                dpi,
                                                                textRect,
                                                                align
                                                                )

                Case DRAVOLIOListViewMode.LargeIcon
                    Return TryResolveLargeIconInlineRenameTextRectPx(
                                                                    index,
                                                                    dpi,
                                                                    textRect,
                                                                    align
                                                                    )

                ' Every mode other than Details, Tiles and Large Icon uses the list row layout.
                Case Else
                    Return TryResolveListInlineRenameTextRectPx(
                                                               index,
                                                               dpi,
                                                               textRect,
                                                               align
                                                               )
            End Select

        End Function

        ''' <summary>
        ''' Uses the row contract's metrics for the item's row and takes their text rectangle
        ''' directly as the edit area.
        ''' </summary>
        Private Function TryResolveListInlineRenameTextRectPx(
                                                             index As Integer,
                                                             dpi As Single,
                                                             ByRef textRect As SKRect,
                                                             ByRef align As TypographyTextPrimitives.TextAlign
                                                             ) As Boolean

            Dim rowRect As SKRect = SKRect.Empty

            ' Fails when the row lies entirely outside the viewport, which hides the editor for
            ' this frame.
            If Not TryResolveLinearRowRectPx(
                                            index,
                                            dpi,
                                            rowRect
                                            ) Then Return False

            Dim metrics As ListRowLayout.RowMetrics =
                ListRowLayout.BuildRowMetrics(
                                             _rowContract,
                                             _lastRowsViewportPx,
                                             rowRect.Top,
                                             rowRect.Height,
                                             dpi,
                                             index,
                                             _items.Count
                                             )

            ' A rectangle 1px or smaller in either direction is reported as unresolved.
            textRect = metrics.TextRect
            align = TypographyTextPrimitives.TextAlign.Left

            Return textRect.Width > 1.0F AndAlso textRect.Height > 1.0F

        End Function

        ''' <summary>
        ''' Places the editor in the first column rectangle of the item's row. It is inset 8*dpi on
        ''' both sides and starts 7*dpi past the icon when an icon is resolved.
        ''' </summary>
        Private Function TryResolveDetailsInlineRenameTextRectPx(
                                                                index As Integer,
                                                                dpi As Single,
                                                                ByRef textRect As SKRect,
                                                                ByRef align As TypographyTextPrimitives.TextAlign
                                                                ) As Boolean

            Dim rowRect As SKRect = SKRect.Empty

            If Not TryResolveLinearRowRectPx(
                                            index,
                                            dpi,
                                            rowRect
                                            ) Then Return False

            ' The column rectangles are built from the rows viewport, so the editor follows the
            ' current column widths and positions.
            Dim columnRects As List(Of SKRect) = BuildColumnRects(
                                                                 _lastRowsViewportPx,
                                                                 dpi
                                                                 )

            If columnRects Is Nothing OrElse columnRects.Count <= 0 Then
                Return False
            End If

            ' Only the first rectangle from BuildColumnRects is used. Its left and right edges
            ' bound the editor, and the row body supplies the top and bottom.
            Dim nameColumn As SKRect = columnRects(0)
            Dim metrics As ListRowLayout.RowMetrics =
                ListRowLayout.BuildRowMetrics(
                                             _rowContract,
                                             _lastRowsViewportPx,
                                             rowRect.Top,
                                             rowRect.Height,
                                             dpi,
                                             index,
                                             _items.Count
                                             )

            Dim bodyRect As SKRect = metrics.BodyRect
            Dim nameContentRect As SKRect = New SKRect(
                nameColumn.Left + (8.0F * dpi),
                bodyRect.Top,
                nameColumn.Right - (8.0F * dpi),
                bodyRect.Bottom
            )

            ' When the icon rectangle is larger than 1px, the text area is moved to start 7*dpi
            ' right of the icon.
            Dim iconRect As SKRect = ResolveItemIconRect(
                                                        nameContentRect,
                                                        dpi
                                                        )

            If iconRect.Width > 1.0F AndAlso iconRect.Height > 1.0F Then
                nameContentRect = New SKRect(
                    iconRect.Right + (7.0F * dpi),
                    nameContentRect.Top,
                    nameContentRect.Right,
                    nameContentRect.Bottom
                )
            End If

            textRect = nameContentRect
            align = TypographyTextPrimitives.TextAlign.Left

            Return textRect.Width > 1.0F AndAlso textRect.Height > 1.0F

        End Function

        ''' <summary>
        ''' Uses a fixed tile geometry: a 44*dpi icon 12*dpi from the body's left edge, with a
        ''' one-line text band beside it from 8 to 30 DIP below the body top.
        ''' </summary>
        Private Function TryResolveTilesInlineRenameTextRectPx(
                                                              index As Integer,
                                                              dpi As Single,
                                                              ByRef textRect As SKRect,
                                                              ByRef align As TypographyTextPrimitives.TextAlign
                                                              ) As Boolean

            Dim rowRect As SKRect = SKRect.Empty

            If Not TryResolveLinearRowRectPx(
                                            index,
                                            dpi,
                                            rowRect
                                            ) Then Return False

            Dim metrics As ListRowLayout.RowMetrics =
                ListRowLayout.BuildRowMetrics(
                                             _rowContract,
                                             _lastRowsViewportPx,
                                             rowRect.Top,
                                             rowRect.Height,
                                             dpi,
                                             index,
                                             _items.Count
                                             )

            Dim bodyRect As SKRect = metrics.BodyRect
            Dim iconSizePx As Single = 44.0F * dpi

            Dim iconRect As SKRect = New SKRect(
                bodyRect.Left + (12.0F * dpi),
                bodyRect.MidY - (iconSizePx * 0.5F),
                bodyRect.Left + (12.0F * dpi) + iconSizePx,
                bodyRect.MidY + (iconSizePx * 0.5F)
            )

            ' Example at dpi 1 with the body at left 0, top 100: the icon ends at 56, so the text
            ' spans 66..right-10 horizontally and 108..130 vertically.
            textRect = New SKRect(
                iconRect.Right + (10.0F * dpi),
                bodyRect.Top + (8.0F * dpi),
                bodyRect.Right - (10.0F * dpi),
                bodyRect.Top + (30.0F * dpi)
            )

            align = TypographyTextPrimitives.TextAlign.Left

            Return textRect.Width > 1.0F AndAlso textRect.Height > 1.0F

        End Function

        ''' <summary>
        ''' Places the editor under the icon inside the item's tile. Sizes come from the last layout
        ''' plan, with fixed DIP fallbacks when no plan exists.
        ''' </summary>
        Private Function TryResolveLargeIconInlineRenameTextRectPx(
                                                                  index As Integer,
                                                                  dpi As Single,
                                                                  ByRef textRect As SKRect,
                                                                  ByRef align As TypographyTextPrimitives.TextAlign
                                                                  ) As Boolean

            Dim tileRect As SKRect = SKRect.Empty

            If Not TryResolveLargeIconTileRectPx(index, dpi, tileRect) Then
                Return False
            End If

            Dim iconSizePx As Single = If(_lastLayoutPlan Is Nothing,
                                         64.0F * dpi,
                                         _lastLayoutPlan.LargeIconIconSizePx
                                         )

            Dim topPadPx As Single = If(_lastLayoutPlan Is Nothing,
                                       5.0F * dpi,
                                       _lastLayoutPlan.LargeIconTopPadPx
                                       )

            ' The icon is centered horizontally in the tile, topPadPx below the tile top.
            Dim iconRect As SKRect = New SKRect(
                tileRect.MidX - (iconSizePx * 0.5F),
                tileRect.Top + topPadPx,
                tileRect.MidX + (iconSizePx * 0.5F),
                tileRect.Top + topPadPx + iconSizePx
            )

            Dim textGapPx As Single = If(_lastLayoutPlan Is Nothing,
                                        2.0F * dpi,
                                        _lastLayoutPlan.LargeIconTextGapPx
                                        )

            Dim textHeightPx As Single = If(_lastLayoutPlan Is Nothing,
                                           20.0F * dpi,
                                           _lastLayoutPlan.LargeIconTextHeightPx
                                           )

            Dim textSidePadPx As Single = If(_lastLayoutPlan Is Nothing,
                                            8.0F * dpi,
                                            _lastLayoutPlan.LargeIconTextSidePadPx
                                            )

            Dim textBottomPadPx As Single = If(_lastLayoutPlan Is Nothing,
                                              4.0F * dpi,
                                              _lastLayoutPlan.LargeIconTextBottomPadPx
                                              )

            Dim textTop As Single = iconRect.Bottom + textGapPx

            ' Example at dpi 1 without a plan and a tile starting at 0: the icon spans 5..69, the
            ' text starts at 71 and ends at the lower of tile bottom minus 4 and 91.
            textRect = New SKRect(
                tileRect.Left + textSidePadPx,
                textTop,
                tileRect.Right - textSidePadPx,
                Math.Min(
                         tileRect.Bottom - textBottomPadPx,
                         textTop + textHeightPx
                         )
            )

            align = TypographyTextPrimitives.TextAlign.Left

            Return textRect.Width > 1.0F AndAlso textRect.Height > 1.0F

        End Function

        ''' <summary>
        ''' Computes the item's row rectangle by summing the heights of all preceding rows from the
        ''' scrolled viewport top. It returns whether the row overlaps the viewport vertically.
        ''' </summary>
        Private Function TryResolveLinearRowRectPx(
                                                  index As Integer,
                                                  dpi As Single,
                                                  ByRef rowRect As SKRect
                                                  ) As Boolean

            rowRect = SKRect.Empty

            ' The scroll offset shifts the rows up. With viewport top 40, scroll 100 and 24px
            ' rows, index 5 starts at 40-100+120 = 60.
            Dim y As Single = _lastRowsViewportPx.Top - ResolveScrollOffsetPx()

            ' Every preceding item contributes its own height, group headers included, so rows of
            ' mixed heights are handled.
            For i As Integer = 0 To index - 1
                y += ResolveItemRowHeightPx(i, dpi)
            Next i

            Dim rowHeight As Single = ResolveItemRowHeightPx(index, dpi)

            rowRect = New SKRect(
                _lastRowsViewportPx.Left,
                y,
                _lastRowsViewportPx.Right,
                y + rowHeight
            )

            ' Edges that merely touch the viewport count as visible, because the comparisons are
            ' inclusive.
            Return rowRect.Bottom >= _lastRowsViewportPx.Top AndAlso
                    rowRect.Top <= _lastRowsViewportPx.Bottom

        End Function

        ''' <summary>
        ''' Finds the tile rectangle of an item in the grouped Large Icon grid. It walks the items
        ''' in order: each group header adds its row height, and each run of items between headers
        ''' wraps into rows of the given column count.
        ''' </summary>
        Private Function TryResolveLargeIconTileRectPx(
                                                      index As Integer,
                                                      dpi As Single,
                                                      ByRef tileRect As SKRect
                                                      ) As Boolean

            tileRect = SKRect.Empty

            Dim tileSize As SKSize = ResolveLargeIconTileSize(dpi)
            Dim columns As Integer = ResolveLargeIconColumnCount(tileSize.Width)

            ' The column count is at least 1, which also keeps the row division and Mod below from
            ' dividing by zero.
            If columns <= 0 Then columns = 1

            Dim viewportLeft As Single = ResolveLargeIconGridLeftPx(
                                                                   columns,
                                                                   tileSize.Width
                                                                   )

            ' pageTop tracks the top of the current group or header as the walk proceeds, starting
            ' from the scrolled viewport top.
            Dim pageTop As Single = _lastRowsViewportPx.Top - ResolveScrollOffsetPx()
            Dim cursor As Integer = 0

            While cursor < _items.Count

                Dim item As DRAVOLIOListViewItem = _items(cursor)

                ' A group header occupies a full-width row of its own height and is never a tile.
                If item IsNot Nothing AndAlso item.IsGroupHeader Then
                    pageTop += ResolveItemRowHeightPx(
                                                     cursor,
                                                     dpi
                                                     )
                    cursor += 1
                    Continue While
                End If

                Dim groupStart As Integer = cursor
                Dim groupItemCount As Integer = 0

                ' Collects the run of consecutive non-header items. A Nothing item counts as a
                ' tile, not as a header.
                While cursor < _items.Count

                    Dim scanItem As DRAVOLIOListViewItem = _items(cursor)

                    If scanItem IsNot Nothing AndAlso scanItem.IsGroupHeader Then
                        Exit While
                    End If

                    groupItemCount += 1
                    cursor += 1

                End While

                If groupItemCount <= 0 Then
                    Continue While
                End If

                ' Example with 4 columns and a group starting at index 3: item 9 is local index 6,
                ' which is row 1 and column 2.
                If index >= groupStart AndAlso index < groupStart + groupItemCount Then

                    Dim groupLocalIndex As Integer = index - groupStart

                    Dim rowIndex As Integer = groupLocalIndex \ columns
                    Dim columnIndex As Integer = groupLocalIndex Mod columns

                    Dim left As Single = viewportLeft + (columnIndex * tileSize.Width)
                    Dim top As Single = pageTop + (rowIndex * tileSize.Height)

                    ' The tile is shrunk by the tile padding on every side. The fallback is 4*dpi
                    ' when there is no layout plan.
                    Dim tilePadPx As Single = If(_lastLayoutPlan Is Nothing,
                                                4.0F * dpi,
                                                _lastLayoutPlan.LargeIconTilePadPx
                                                )

                    tileRect = New SKRect(
                        left + tilePadPx,
                        top + tilePadPx,
                        left + tileSize.Width - tilePadPx,
                        top + tileSize.Height - tilePadPx
                    )

                    ' Like the linear rows, a tile counts as resolved only if it overlaps the
                    ' viewport vertically.
                    Return tileRect.Bottom >= _lastRowsViewportPx.Top AndAlso
                        tileRect.Top <= _lastRowsViewportPx.Bottom

                End If

                ' A group that does not hold the index advances pageTop by its whole row count. 10
                ' items in 4 columns take Ceiling(2.5) = 3 rows.
                Dim rowCount As Integer = CInt(Math.Ceiling(groupItemCount / CDbl(columns)))
                pageTop += rowCount * tileSize.Height

            End While

            ' Reached when the index is a group header or lies beyond every group.
            Return False

        End Function

        '--- Column Auto Fit & Sort --- 
        Private Function BuildColumnRects(
                                         contentRect As SKRect,
                                         dpi As Single
                                         ) As List(Of SKRect)

            ' Column rectangles come from the column layout engine for the given content
            ' rectangle. Which columns it returns is decided there.
            Return DRAVOLIOListViewColumnLayoutEngine.BuildColumnRects(
                                                                 contentRect,
                                                                 _columns,
                                                                 dpi
                                                                 )

        End Function

        ''' <summary>
        ''' Converts between actual column indices and visible positions through the layout engine,
        ''' which receives the current column list.
        ''' </summary>
        Private Function GetVisibleColumnIndex(actualColumnIndex As Integer) As Integer

            Return DRAVOLIOListViewColumnLayoutEngine.GetVisibleColumnIndex(
                                                                      _columns,
                                                                      actualColumnIndex
                                                                      )

        End Function

        Private Function GetActualColumnIndexFromVisibleIndex(visibleIndex As Integer) As Integer

            Return DRAVOLIOListViewColumnLayoutEngine.GetActualColumnIndexFromVisibleIndex(
                                                                                     _columns,
                                                                                     visibleIndex
                                                                                     )

        End Function

        ''' <summary>
        ''' Only Details mode has a header. Every other mode reports -1, meaning no column was hit.
        ''' </summary>
        Private Function HitTestHeaderColumnIndex(
                                                 ptPx As SKPoint,
                                                 dpi As Single
                                                 ) As Integer

            If _viewMode <> DRAVOLIOListViewMode.Details Then Return -1

            Return DRAVOLIOListViewHitTestService.HitTestHeaderColumnIndex(
                                                                      ptPx,
                                                                      _lastHeaderRectPx,
                                                                      _columns,
                                                                      dpi
                                                                      )

        End Function

        ''' <summary>
        ''' Returns the selectable item under a point, or -1. Large Icon uses its grouped hit test,
        ''' modes that support the shared linear controller use virtualization, and all others fall
        ''' back to the hit-test service.
        ''' </summary>
        Private Function HitTestItemIndex(
                                         ctx As DRAVOLIOThemeContext,
                                         ptPx As SKPoint
                                         ) As Integer

            If ctx Is Nothing Then Return -1

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
                Return HitTestLargeIconGroupedItemIndex(
                                                       ctx,
                                                       ptPx,
                                                       dpi
                                                       )
            End If

            ' The linear hit index is resolved from the scrolled viewport. Group headers and
            ' Nothing items are then filtered out by the IsSelectable checks.
            If DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(_viewMode) Then
                Dim hitIndex As Integer = _virtualization.ResolveLinearHitIndex(
                                                                               ptPx,
                                                                               _lastRowsViewportPx,
                                                                               ResolveScrollOffsetPx()
                                                                               )
                If hitIndex < 0 OrElse hitIndex >= _items.Count Then Return -1
                If _items(hitIndex) Is Nothing OrElse Not _items(hitIndex).IsSelectable Then Return -1
                Return hitIndex
            End If

            ' The fallback service gets the row, tile and Large Icon sizing callbacks, so it uses
            ' the same geometry as this control.
            Return DRAVOLIOListViewHitTestService.HitTestItemIndex(
                ptPx,
                _viewMode,
                _lastRowsViewportPx,
                _items,
                _scroll,
                dpi,
                AddressOf ResolveItemRowHeightPx,
                AddressOf ResolveTileRowHeight,
                AddressOf ResolveLargeIconTileSize,
                AddressOf ResolveLargeIconColumnCount
            )

        End Function

        ''' <summary>
        ''' Hit-tests the grouped Large Icon grid through the virtualization controller. It returns
        ''' -1 for an empty list, a collapsed viewport or tiles that are too small.
        ''' </summary>
        Private Function HitTestLargeIconGroupedItemIndex(
                                                         ctx As DRAVOLIOThemeContext,
                                                         ptPx As SKPoint,
                                                         dpi As Single
                                                         ) As Integer

            If ctx Is Nothing OrElse _scroll Is Nothing OrElse _items.Count <= 0 Then Return -1

            If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then
                Return -1
            End If

            Dim tileSize As SKSize = ResolveLargeIconTileSize(dpi)

            If tileSize.Width <= 1.0F OrElse tileSize.Height <= 1.0F Then Return -1

            Dim columns As Integer = ResolveLargeIconColumnCount(tileSize.Width)
            If columns <= 0 Then columns = 1

            ' The virtualization plan is refreshed before resolving, so the hit test uses the
            ' current tiles, columns and scroll position.
            RefreshLargeIconVirtualizationPlan(ctx, dpi)

            ' Passes the same grid left edge, tile width and tile padding fallback that
            ' TryResolveLargeIconTileRectPx uses, so hits and editor placement agree.
            Dim hitIndex As Integer = _virtualization.ResolveLargeIconHitIndex(
                                                                              ptPx,
                                                                              _lastRowsViewportPx,
                                                                              ResolveScrollOffsetPx(),
                                                                              ResolveLargeIconGridLeftPx(columns, tileSize.Width),
                                                                              tileSize.Width,
                                                                              If(_lastLayoutPlan Is Nothing,
                                                                                 4.0F * dpi,
                                                                                 _lastLayoutPlan.LargeIconTilePadPx
                                                                                 )
                                                                              )

            ' Indices outside the list, Nothing items and non-selectable items such as group
            ' headers are reported as no hit.
            If hitIndex < 0 OrElse hitIndex >= _items.Count Then Return -1
            If _items(hitIndex) Is Nothing OrElse Not _items(hitIndex).IsSelectable Then Return -1

            Return hitIndex

        End Function

        ''' <summary>
        ''' Delegates auto-fitting of one column to the auto-fit service. It passes the items, the
        ''' icon size and the current sort column and direction, and returns the service's result.
        ''' </summary>
        Private Function AutoFitColumn(
                                      columnIndex As Integer,
                                      ctx As DRAVOLIOThemeContext
                                      ) As Boolean

            Return DRAVOLIOListViewColumnAutoFitService.AutoFitColumn(
                                                                columnIndex,
                                                                _columns,
                                                                _items,
                                                                ctx,
                                                                GetItemIconSizeDip(),
                                                                _sortColumnIndex,
                                                                _sortDirection
                                                                )

        End Function
        '--- Column Auto Fit and Sort End ---

    End Class

End Namespace
