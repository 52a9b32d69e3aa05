' Draws the picker inside the panel shell and lays out its children as part of each paint. Render
' draws the shell frame first and takes its content rectangle. It then computes a responsive
' layout scale and positions the children through LayoutChildren. Finally it draws the footer
' region and the Save-mode file name label over that layout.
Imports SkiaSharp

Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOFilePickerControl

#Region "Layout & Drawing"

        Protected Overrides Sub Render(canvas As SKCanvas,
                                     ctx As Theming.DRAVOLIOThemeContext,
                                     pixelBounds As SkiaSharp.SKRect)
            ' Bounds of 1 px or less are skipped entirely, which leaves the previous layout and
            ' shell result in place.
            If _disposedLocal OrElse
           canvas Is Nothing OrElse
           ctx Is Nothing OrElse
           pixelBounds.Width <= 1.0F OrElse
           pixelBounds.Height <= 1.0F Then
                Return
            End If

            _lastDpi = PixelSnap.SafeDpi(ctx.Dpi)

            Dim shellOptions As DRAVOLIOPanelShellDialogOptions =
                DRAVOLIOPanelShellDialogOptions.FilePicker(If(_controller IsNot Nothing, _controller.DialogTitle, "File Picker"))
            Dim shell As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellDialogHost.Draw(
                canvas,
                ctx,
                _lastDpi,
                pixelBounds,
                shellOptions,
                _panelShellCloseHover,
                _panelShellClosePressed)
            _lastShellResult = shell
            ' Without a content area the cached shell result and layout are cleared, so nothing
            ' downstream uses geometry from an earlier frame.
            If shell Is Nothing OrElse shell.ContentRectPx.IsEmpty Then
                _lastShellResult = Nothing
                _layout = Nothing
                Return
            End If

            Dim layoutPlan As DRAVOLIOFilePickerResponsiveLayoutPlan =
                DRAVOLIOFilePickerResponsiveLayoutPlan.Create(ctx, shell.ContentRectPx, SizeIntent)
            LayoutChildren(shell.ContentRectPx, _lastDpi, layoutPlan.LayoutScale)

            ' LayoutChildren has just replaced _layout, so this test reads the current frame's
            ' geometry.
            If _layout.ContentRect.IsEmpty Then
                Return
            End If

            _contentRenderer.DrawFooterRegion(canvas, ctx, _layout, _lastDpi)
            _contentRenderer.DrawSaveFileNameLabel(canvas, ctx, _layout, IsSaveMode, _lastDpi)
        End Sub

#End Region

#Region "Hit Test — responsible for its entire rendering bounds"

        Protected Overrides Function HitTest(ctx As DRAVOLIOThemeContext,
                                         ptPx As SKPoint) As Boolean
            Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' The picker itself does not take keyboard focus.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

#End Region

    End Class

End Namespace
