' Drives a fading highlight on the newly hovered row. Starting the motion records the row index
' with progress 0, and a motion-system timeline runner moves progress toward 1 with a repaint per
' frame. The overlay alpha falls from 40 toward 0 as progress rises, and completion or stop resets
' the index to -1 and progress to 1. When the motion plan declines to animate, the motion
' completes at once and no overlay is drawn. The renderer paints the overlay after the rows,
' inside its interior clip.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components.ListPopup
    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        Private Sub StartDropDownListContentMotion(ByVal index As Integer)
            If _disposed Then Return

            ' An out-of-range index, such as -1 when the pointer leaves the rows, stops and resets
            ' the motion instead of starting one.
            If index < 0 OrElse index >= ItemCount() Then
                StopDropDownListContentMotion(True)
                Return
            End If

            ' Only the old runner is disposed here; the state fields are overwritten on the next
            ' lines.
            StopDropDownListContentMotion(False)
            _contentMotionIndex = index
            _contentMotionProgress = 0.0F
            _hasContentMotion = True

            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.HoverEnter, 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                ' Completing at once sets _hasContentMotion to False, so the overlay draws
                ' nothing.
                CompleteDropDownListContentMotionFrame(Nothing)
                Return
            End If

            _contentMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me,
                                                                        "DRAVOLIODropDownListFloatContent.ItemPulse",
                                                                        plan,
                                                                        AddressOf RequestInvalidate,
                                                                        AddressOf ApplyDropDownListContentMotionFrame,
                                                                        AddressOf CompleteDropDownListContentMotionFrame)
            _contentMotionRunner.Start()
            RequestInvalidate()
        End Sub

        Private Sub ApplyDropDownListContentMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' The overlay reads this value as the fade position, where 0 is the strongest tint and
            ' 1 draws nothing.
            _contentMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            _hasContentMotion = True
            RequestInvalidate()
        End Sub

        Private Sub CompleteDropDownListContentMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            _contentMotionProgress = 1.0F
            _hasContentMotion = False
            _contentMotionIndex = -1
            _contentMotionRunner = Nothing
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' resetState False is used when a new motion replaces the old one immediately; True
        ''' returns to the idle state of index -1 and progress 1.
        ''' </summary>
        Private Sub StopDropDownListContentMotion(ByVal resetState As Boolean)
            If _contentMotionRunner IsNot Nothing Then
                _contentMotionRunner.Dispose()
                _contentMotionRunner = Nothing
            End If

            If resetState Then
                _hasContentMotion = False
                _contentMotionProgress = 1.0F
                _contentMotionIndex = -1
            End If
        End Sub

        Private Sub DrawDropDownListContentMotionOverlay(ByVal canvas As SKCanvas,
                                                         ByVal ctx As DRAVOLIOThemeContext,
                                                         ByVal dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If Not _hasContentMotion OrElse _contentMotionIndex < 0 OrElse _contentMotionIndex >= ItemCount() Then Return
            If _scroll Is Nothing OrElse _itemsArea.IsEmpty OrElse _itemsArea.Width <= 1.0F OrElse _itemsArea.Height <= 1.0F Then Return

            Dim rowH = Math.Max(1.0F, _metrics.RowH)
            ' Assumes uniform rows. With items top 10, row height 24, index 5 and offset 60, the
            ' top is 10 + 120 - 60 = 70 and the bottom is 94; rows entirely outside the items area
            ' are skipped.
            Dim rowTop = _itemsArea.Top + (_contentMotionIndex * rowH) - _scroll.Offset
            Dim rowBottom = rowTop + rowH
            If rowBottom < _itemsArea.Top OrElse rowTop > _itemsArea.Bottom Then Return

            ' Insets 2 px times dpi horizontally and 1 px times dpi vertically, clamped to the
            ' items area so a partly scrolled row is cut at the edge.
            Dim rowRect = PixelSnap.SnapRectHalf(New SKRect(_itemsArea.Left + (2.0F * dpi),
                                                          Math.Max(_itemsArea.Top, rowTop + (1.0F * dpi)),
                                                          _itemsArea.Right - (2.0F * dpi),
                                                          Math.Min(_itemsArea.Bottom, rowBottom - (1.0F * dpi))))
            If rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then Return

            Dim progress = Math.Max(0.0F, Math.Min(1.0F, _contentMotionProgress))
            If progress >= 1.0F Then Return

            ' Alpha is 40 times (1 - progress): 0 gives 40, 0.5 gives 20, and 0.99 gives 0.4,
            ' which CInt rounds to 0, so drawing stops just before progress reaches 1.
            Dim alphaValue = CByte(Math.Max(0, Math.Min(255, CInt(40.0 * (1.0F - progress)))))
            If alphaValue <= 0 Then Return

            Dim fillColor = ResolveDropDownListMotionColor(ctx, alphaValue)
            ' The radius is 36% of the row height, capped at 8 times dpi, with a minimum of 4
            ' times dpi. At dpi 1 and height 20 it is 7.2; at height 10 the minimum gives 4.
            Dim radius = Math.Max(4.0F * dpi, Math.Min(rowRect.Height * 0.36F, 8.0F * dpi))
            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = fillColor,
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(rowRect, radius, radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Uses the theme's soft brand primary colour at the given alpha, or white at that alpha
        ''' when there is no theme or the lookup throws.
        ''' </summary>
        Private Shared Function ResolveDropDownListMotionColor(ByVal ctx As DRAVOLIOThemeContext,
                                                               ByVal alpha As Byte) As SKColor
            If ctx IsNot Nothing AndAlso ctx.Theme IsNot Nothing Then
                Try
                    Return DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Brand.BrandPrimarySoft.WithAlpha(alpha)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                End Try
            End If
            Return New SKColor(255, 255, 255, alpha)
        End Function

    End Class
End Namespace
