Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Rendering
Imports Privarex.UI.Values

Namespace Application

    ''' <summary>
    ''' The selection panel's own layout: its size presets, chrome padding, command bar metrics
    ''' (pixels) and the rhythm of its body (logical units).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationPanelShellLayoutPolicy

        ''' <summary>
        ''' Only Shared members exist, so no instance is ever made.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Sub ApplySelectionPanelSizePreset(options As DRAVOLIOApplicationPanelShellOptions, preset As DRAVOLIOSelectionPanelSizePreset)
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            ' Each preset sets all six size fields: the width and height ratios of the available
            ' area, then the minimum and maximum pixel widths and heights.
            Select Case preset
                Case DRAVOLIOSelectionPanelSizePreset.Compact
                    SetSize(options, 0.5F, 0.6F, 360.0F, 280.0F, 560.0F, 520.0F)
                Case DRAVOLIOSelectionPanelSizePreset.DialogLarge
                    SetSize(options, 0.72F, 0.78F, 520.0F, 420.0F, 880.0F, 760.0F)
                Case DRAVOLIOSelectionPanelSizePreset.Wide
                    SetSize(options, 0.86F, 0.78F, 640.0F, 420.0F, 1120.0F, 760.0F)
                ' Any other preset value gets a middle size between Compact and DialogLarge:
                ' ratios 0.6 by 0.7, widths 420 to 720 px, heights 320 to 620 px.
                Case Else
                    SetSize(options, 0.6F, 0.7F, 420.0F, 320.0F, 720.0F, 620.0F)
            End Select
        End Sub

        Friend Shared Sub ConfigureSelectionPanelChrome(options As DRAVOLIOApplicationPanelShellOptions)
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            options.VisualPadPx = 12.0F
            options.TopVisualPadPx = 12.0F
            ' The body gets no padding of its own. Only the 12 px chrome pads set just above
            ' surround it.
            options.Content.SetPadding(0.0F)
        End Sub

        Friend Shared Sub ConfigureSelectionPanelToolbar(options As DRAVOLIOApplicationPanelShellOptions, visible As Boolean)
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            options.Toolbar.Visible = visible
            options.Toolbar.Alignment = DRAVOLIOApplicationPanelShellAlignment.Start
            ' Alignment and metrics are written even when visible is False, so showing the toolbar
            ' later finds them already set.
            options.Toolbar.ConfigureActionMetrics(40.0F, 120.0F, 32.0F, 8.0F, 8.0F)
        End Sub

        Friend Shared Sub ConfigureSelectionPanelFooter(options As DRAVOLIOApplicationPanelShellOptions)
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            ' The footer is shown whatever the caller passed before, and its actions align to the
            ' end.
            options.Footer.Visible = True
            options.Footer.Alignment = DRAVOLIOApplicationPanelShellAlignment.End
            options.Footer.ConfigureActionMetrics(52.0F, 104.0F, 34.0F, 8.0F, 10.0F)
        End Sub

        Friend Shared Function SelectionPanelContentLeftPad() As Single
            Return 16.0F
        End Function

        ''' <summary>
        ''' The lines (at most two) the description wraps to between the side pads, times its body
        ''' label's line height; none without a description.
        ''' </summary>
        Friend Shared Function SelectionPanelDescriptionHeight(contentWidth As Single, hasDescription As Boolean, description As String) As Single
            If Not hasDescription Then Return 0.0F
            ' A typography and paint are made for each call and disposed at the end. Only font
            ' metrics are read, so the black colour has no effect on the result.
            Using typography As New DRAVOLIOTypography(1.0F),
                  paint As SKPaint = typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black)
                ' The wrap width is the content width less the 16 px left pad on both sides. For
                ' example, 400 gives 368. Wrapping stops at two lines.
                Dim lineCount As Integer = DRAVOLIOLabelTypographyPolicy.BuildWrappedLines(description, paint, contentWidth - 2.0F * SelectionPanelContentLeftPad(), True, 2).Count
                ' Each line's height is the larger of the font's descent-minus-ascent span and
                ' 1.25 times the text size. At least one line is counted, even if wrapping yields
                ' none. For a text size of 14 with a span of 16, a line is 17.5, so two lines give
                ' 35.
                Return Math.Max(1, lineCount) * Math.Max(paint.FontMetrics.Descent - paint.FontMetrics.Ascent, paint.TextSize * 1.25F)
            End Using
        End Function

        Friend Shared Function SelectionPanelDescriptionBottomGap() As Single
            Return 8.0F
        End Function

        Friend Shared Function SelectionPanelCountRowHeight() As Single
            Return 22.0F
        End Function

        Friend Shared Function SelectionPanelScrollTopGap() As Single
            Return 8.0F
        End Function

        Friend Shared Function SelectionPanelColumnGap() As Single
            Return 12.0F
        End Function

        Friend Shared Function SelectionPanelRowHeight() As Single
            Return 32.0F
        End Function

        Friend Shared Function SelectionPanelRowGap() As Single
            Return 4.0F
        End Function

        Friend Shared Function SelectionPanelEstimatedScrollRailWidth() As Single
            Return 12.0F
        End Function

        Friend Shared Function SelectionPanelMinimumColumnWidth() As Single
            Return 160.0F
        End Function

        ''' <summary>
        ''' Up to this many items the panel keeps one column.
        ''' </summary>
        Friend Shared Function SelectionPanelGridThresholdItemCount() As Integer
            Return 8
        End Function

        Friend Shared Function SelectionPanelGridColumnCount() As Integer
            Return 2
        End Function

        ''' <summary>
        ''' Values are stored as given, with no check between them. The caller's ratios and limits
        ''' reach the options unchanged.
        ''' </summary>
        Private Shared Sub SetSize(options As DRAVOLIOApplicationPanelShellOptions,
                                   widthRatio As Single, heightRatio As Single,
                                   minWidthPx As Single, minHeightPx As Single,
                                   maxWidthPx As Single, maxHeightPx As Single)
            options.WidthRatio = widthRatio
            options.HeightRatio = heightRatio
            options.MinWidthPx = minWidthPx
            options.MinHeightPx = minHeightPx
            options.MaxWidthPx = maxWidthPx
            options.MaxHeightPx = maxHeightPx
        End Sub

    End Class

End Namespace
