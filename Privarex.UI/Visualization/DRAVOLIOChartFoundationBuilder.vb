Option Strict On
Option Explicit On

Imports Privarex.UI.Components
Imports Privarex.UI.Rendering

Namespace Visualization

    ''' <summary>
    ''' Turns a chart definition and a pixel viewport into the visual primitives that the chart
    ''' renderer draws. Coordinates are pixels inside the viewport; angles are degrees clockwise
    ''' from three o'clock, slices starting at twelve o'clock.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartFoundationBuilder

        ''' <summary>
        ''' Each bar takes 60% of its slot; the other 40% is split evenly as gaps on both sides, so
        ''' an 80 px slot gives a 48 px bar offset by 16 px.
        ''' </summary>
        Private Const BarFillRatio As Double = 0.6R
        ''' <summary>
        ''' With the first slice at -90 degrees, a 45% slice sweeps 162 degrees and ends at 72,
        ''' where the next slice begins.
        ''' </summary>
        Private Const SliceStartAngleDegrees As Double = -90.0R

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the plan. A missing definition, viewport, series or finite data, or an
        ''' unsupported kind gives a plan with that status and no primitives.
        ''' </summary>
        Friend Shared Function BuildRenderPlan(definition As DRAVOLIOChartDefinition, viewport As DRAVOLIOChartViewport) As DRAVOLIOChartRenderPlan
            ' The same empty list goes into the plan when validation fails, so a plan that is not
            ' Ready carries no primitives.
            Dim primitives As New List(Of DRAVOLIOChartVisualPrimitive)()
            ' Validation checks only the first series, so a bar chart whose first series has
            ' finite points passes even if the other series are empty.
            Dim status As DRAVOLIOChartFoundationStatus = Validate(definition, viewport)
            If status <> DRAVOLIOChartFoundationStatus.Ready Then
                Return New DRAVOLIOChartRenderPlan(definition, status, primitives)
            End If

            Dim left As Double = viewport.Left
            Dim top As Double = viewport.Top
            Dim width As Double = viewport.Width
            Dim height As Double = viewport.Height
            ' Line, sparkline, pie, donut and KPI draw only the first series' finite points; bars
            ' collect every series themselves in AddBars.
            Dim points As List(Of DRAVOLIOChartDataPoint) = FinitePoints(definition.Series(0))

            Select Case definition.ChartKind
                Case DRAVOLIOChartKind.Line
                    AddLine(primitives, points, left, top, width, height, DRAVOLIOChartVisualPrimitiveKind.LineSegment, DRAVOLIOChartVisualPrimitiveKind.LinePoint)
                Case DRAVOLIOChartKind.Sparkline
                    AddLine(primitives, points, left, top, width, height, DRAVOLIOChartVisualPrimitiveKind.SparklineSegment, DRAVOLIOChartVisualPrimitiveKind.SparklinePoint)
                Case DRAVOLIOChartKind.Bar
                    AddBars(primitives, definition, left, top, width, height)
                Case DRAVOLIOChartKind.Pie
                    AddSlices(primitives, points, left, top, width, height, 0.0R, DRAVOLIOChartVisualPrimitiveKind.PieSlice)
                Case DRAVOLIOChartKind.Donut
                    ' The donut hole ratio is clamped to 0..0.95, so 1.2 becomes 0.95 and a
                    ' negative ratio becomes a full pie; the sample ratio 0.55 in a 480 x 240
                    ' viewport gives radii 66 and 120.
                    AddSlices(primitives, points, left, top, width, height, Math.Max(0.0R, Math.Min(0.95R, definition.DonutInnerRadiusRatio)), DRAVOLIOChartVisualPrimitiveKind.DonutSlice)
                Case DRAVOLIOChartKind.Kpi
                    ' Validate guarantees at least one finite point, so index 0 exists; any later
                    ' points are ignored.
                    Dim point As DRAVOLIOChartDataPoint = points(0)
                    Dim cx As Double = left + width / 2.0R
                    Dim cy As Double = top + height / 2.0R
                    ' KPI primitives carry only a centre point, here (240, 120) for a 480 x 240
                    ' viewport; sizes and angles stay zero.
                    primitives.Add(New DRAVOLIOChartVisualPrimitive(DRAVOLIOChartVisualPrimitiveKind.KpiValue, point.Label, point.Value, cx, cy, cx, cy, 0.0R, 0.0R, 0.0R, 0.0R, 0.0R, 0.0R))
                    If point.HasTrend Then
                        ' The trend value is not filtered by FinitePoints, which checks only
                        ' Value, so it is passed on as given.
                        primitives.Add(New DRAVOLIOChartVisualPrimitive(DRAVOLIOChartVisualPrimitiveKind.KpiTrend, point.Label, point.TrendValue, cx, cy, cx, cy, 0.0R, 0.0R, 0.0R, 0.0R, 0.0R, 0.0R))
                    End If
            End Select

            ' A pie whose values are all zero or negative has nothing to draw.
            If primitives.Count = 0 Then
                ' Bars whose values are all zero also end here, because AddBars returns when the
                ' range is zero.
                status = DRAVOLIOChartFoundationStatus.MissingData
            End If
            Return New DRAVOLIOChartRenderPlan(definition, status, primitives)
        End Function

        ''' <summary>
        ''' Plans one sample chart of each dashboard kind (line, bar, pie, donut, KPI, sparkline)
        ''' in a 480 x 240 viewport and reports the result.
        ''' </summary>
        Friend Shared Function BuildBasicDashboardFoundationSnapshot() As DRAVOLIOChartFoundationSnapshot
            Dim months As String() = {"Jan", "Feb", "Mar", "Apr", "May", "Jun"}
            Dim revenue As Double() = {42.0R, 47.5R, 44.0R, 53.0R, 58.5R, 61.0R}
            Dim channels As String() = {"Direct", "Partner", "Online"}
            Dim share As Double() = {45.0R, 30.0R, 25.0R}
            Dim viewport As New DRAVOLIOChartViewport(0.0F, 0.0F, 480.0F, 240.0F)

            ' The KPI point shows the last month's revenue, 61, with a trend of 61 - 58.5 = 2.5
            ' against the month before.
            Dim definitions As New List(Of DRAVOLIOChartDefinition)() From {
                SampleDefinition(DRAVOLIOChartKind.Line, "Revenue trend", months, revenue),
                SampleDefinition(DRAVOLIOChartKind.Bar, "Revenue per month", months, revenue),
                SampleDefinition(DRAVOLIOChartKind.Pie, "Sales channels", channels, share),
                SampleDefinition(DRAVOLIOChartKind.Donut, "Channel share", channels, share),
                New DRAVOLIOChartDefinition(DRAVOLIOChartKind.Kpi, "Monthly revenue", New List(Of DRAVOLIOChartSeries)() From {
                    New DRAVOLIOChartSeries("kpi", "KPI", New List(Of DRAVOLIOChartDataPoint)() From {
                        DRAVOLIOChartDataPoint.WithTrend("revenue", "Revenue", revenue(revenue.Length - 1), revenue(revenue.Length - 1) - revenue(revenue.Length - 2))})}, "", "", 0.55R),
                SampleDefinition(DRAVOLIOChartKind.Sparkline, "Revenue sparkline", months, revenue)
            }

            Dim plans As New List(Of DRAVOLIOChartRenderPlan)()
            For Each definition As DRAVOLIOChartDefinition In definitions
                plans.Add(BuildRenderPlan(definition, viewport))
            Next
            Return New DRAVOLIOChartFoundationSnapshot("Basic dashboard foundation", plans)
        End Function

        ''' <summary>
        ''' The label count drives the loop, so values must hold at least as many entries; keys are
        ''' the lowercased labels, such as jan for Jan.
        ''' </summary>
        Private Shared Function SampleDefinition(kind As DRAVOLIOChartKind, title As String, labels As String(), values As Double()) As DRAVOLIOChartDefinition
            Dim points As New List(Of DRAVOLIOChartDataPoint)()
            For i As Integer = 0 To labels.Length - 1
                points.Add(DRAVOLIOChartDataPoint.WithLabel(labels(i).ToLowerInvariant(), labels(i), values(i)))
            Next
            Return New DRAVOLIOChartDefinition(kind, title, New List(Of DRAVOLIOChartSeries)() From {New DRAVOLIOChartSeries("default", "Value", points)}, "", "", 0.55R)
        End Function

        Private Shared Function Validate(definition As DRAVOLIOChartDefinition, viewport As DRAVOLIOChartViewport) As DRAVOLIOChartFoundationStatus
            If definition Is Nothing Then Return DRAVOLIOChartFoundationStatus.InvalidDefinition
            ' Not (x > 0) also rejects NaN widths and heights, which a plain x <= 0 test would let
            ' through.
            If viewport Is Nothing OrElse Not (viewport.Width > 0.0F) OrElse Not (viewport.Height > 0.0F) Then Return DRAVOLIOChartFoundationStatus.MissingViewport
            Select Case definition.ChartKind
                ' Supported kinds fall through this empty branch; any other kind value stops
                ' validation here.
                Case DRAVOLIOChartKind.Line, DRAVOLIOChartKind.Bar, DRAVOLIOChartKind.Pie, DRAVOLIOChartKind.Donut, DRAVOLIOChartKind.Kpi, DRAVOLIOChartKind.Sparkline
                Case Else
                    Return DRAVOLIOChartFoundationStatus.UnsupportedChartKind
            End Select
            If definition.Series Is Nothing OrElse definition.Series.Count = 0 OrElse definition.Series(0) Is Nothing Then Return DRAVOLIOChartFoundationStatus.MissingSeries
            ' MissingSeries is reported before MissingData, so a null first series never reaches
            ' the data check.
            If FinitePoints(definition.Series(0)).Count = 0 Then Return DRAVOLIOChartFoundationStatus.MissingData
            Return DRAVOLIOChartFoundationStatus.Ready
        End Function

        Private Shared Function FinitePoints(series As DRAVOLIOChartSeries) As List(Of DRAVOLIOChartDataPoint)
            Dim points As New List(Of DRAVOLIOChartDataPoint)()
            ' A null series or point list gives an empty list rather than an error.
            If series Is Nothing OrElse series.Points Is Nothing Then Return points
            For Each point As DRAVOLIOChartDataPoint In series.Points
                ' Null points and points whose Value is NaN or infinite are skipped, keeping the
                ' original order.
                If point IsNot Nothing AndAlso DRAVOLIOChartDataPoint.IsFinite(point.Value) Then points.Add(point)
            Next
            Return points
        End Function

        ''' <summary>
        ''' Points spread evenly across the width (one point sits in the middle); values map from
        ''' the series minimum at the bottom to its maximum at the top, a flat series to mid-height.
        ''' </summary>
        Private Shared Sub AddLine(primitives As List(Of DRAVOLIOChartVisualPrimitive), points As List(Of DRAVOLIOChartDataPoint), left As Double, top As Double, width As Double, height As Double, segmentKind As DRAVOLIOChartVisualPrimitiveKind, pointKind As DRAVOLIOChartVisualPrimitiveKind)
            Dim minValue As Double = Double.MaxValue
            Dim maxValue As Double = Double.MinValue
            For Each point As DRAVOLIOChartDataPoint In points
                minValue = Math.Min(minValue, point.Value)
                maxValue = Math.Max(maxValue, point.Value)
            Next
            Dim range As Double = maxValue - minValue

            Dim xs(points.Count - 1) As Double
            Dim ys(points.Count - 1) As Double
            For i As Integer = 0 To points.Count - 1
                ' With the sample's six points in 480 px, x steps by 480 / 5 = 96, from 0 to 480;
                ' the single-point case avoids dividing by zero.
                xs(i) = If(points.Count = 1, left + width / 2.0R, left + i * width / (points.Count - 1))
                ' Y grows downward: with revenue 42 to 61 (range 19) in 240 px, 42 sits at 240, 61
                ' at 0, and 53 at 240 - 11 / 19 * 240 ≈ 101.1.
                ys(i) = If(range <= 0.0R, top + height / 2.0R, top + height - ((points(i).Value - minValue) / range) * height)
            Next

            ' n points give n - 1 segments; each carries the label and value of its end point and
            ' its delta x and y as size.
            For i As Integer = 1 To points.Count - 1
                primitives.Add(New DRAVOLIOChartVisualPrimitive(segmentKind, points(i).Label, points(i).Value, xs(i - 1), ys(i - 1), xs(i), ys(i), xs(i) - xs(i - 1), ys(i) - ys(i - 1), 0.0R, 0.0R, 0.0R, 0.0R))
            Next
            ' Points are added after all segments, so segments come first in the primitive list.
            For i As Integer = 0 To points.Count - 1
                primitives.Add(New DRAVOLIOChartVisualPrimitive(pointKind, points(i).Label, points(i).Value, xs(i), ys(i), xs(i), ys(i), 0.0R, 0.0R, 0.0R, 0.0R, 0.0R, 0.0R))
            Next
        End Sub

        ''' <summary>
        ''' One bar per finite point of every series, in equal slots; the value axis always
        ''' includes zero, so negative bars hang below the zero line.
        ''' </summary>
        Private Shared Sub AddBars(primitives As List(Of DRAVOLIOChartVisualPrimitive), definition As DRAVOLIOChartDefinition, left As Double, top As Double, width As Double, height As Double)
            Dim points As New List(Of DRAVOLIOChartDataPoint)()
            For Each series As DRAVOLIOChartSeries In definition.Series
                ' Bars of all series share one row of slots in series order, not grouped per
                ' category.
                points.AddRange(FinitePoints(series))
            Next
            If points.Count = 0 Then Return

            ' Min and max start at zero so the axis always spans zero: all-positive values put the
            ' zero line at the bottom.
            Dim minValue As Double = 0.0R
            Dim maxValue As Double = 0.0R
            For Each point As DRAVOLIOChartDataPoint In points
                minValue = Math.Min(minValue, point.Value)
                maxValue = Math.Max(maxValue, point.Value)
            Next
            Dim range As Double = maxValue - minValue
            ' All-zero values leave the range at zero; returning here avoids dividing by it.
            If range <= 0.0R Then Return

            ' Six sample bars in 480 px give 80 px slots; the tallest, 61 with range 61, is 240 px
            ' high and starts at y 0.
            Dim slot As Double = width / points.Count
            Dim barWidth As Double = slot * BarFillRatio
            ' For values -10 and 30 (range 40) the zero line sits at top + height - 10 / 40 *
            ' height, three quarters down.
            Dim zeroY As Double = top + height - ((0.0R - minValue) / range) * height
            For i As Integer = 0 To points.Count - 1
                Dim barHeight As Double = Math.Abs(points(i).Value) / range * height
                Dim x As Double = left + i * slot + (slot - barWidth) / 2.0R
                ' Positive bars grow up from the zero line, negative ones down from it, so y is
                ' always the bar's top edge.
                Dim y As Double = If(points(i).Value >= 0.0R, zeroY - barHeight, zeroY)
                primitives.Add(New DRAVOLIOChartVisualPrimitive(DRAVOLIOChartVisualPrimitiveKind.Bar, points(i).Label, points(i).Value, x, y, x + barWidth, y + barHeight, barWidth, barHeight, 0.0R, 0.0R, 0.0R, 0.0R))
            Next
        End Sub

        ''' <summary>
        ''' One slice per positive value, sized by its share of the positive total, centred in the
        ''' viewport with the largest circle that fits.
        ''' </summary>
        Private Shared Sub AddSlices(primitives As List(Of DRAVOLIOChartVisualPrimitive), points As List(Of DRAVOLIOChartDataPoint), left As Double, top As Double, width As Double, height As Double, innerRadiusRatio As Double, sliceKind As DRAVOLIOChartVisualPrimitiveKind)
            Dim total As Double = 0.0R
            For Each point As DRAVOLIOChartDataPoint In points
                ' Only positive values count toward the total, so negative and zero points neither
                ' get a slice nor shrink the others.
                If point.Value > 0.0R Then total += point.Value
            Next
            ' With no positive value nothing is added and BuildRenderPlan reports MissingData.
            If total <= 0.0R Then Return

            Dim cx As Double = left + width / 2.0R
            Dim cy As Double = top + height / 2.0R
            ' This is the largest circle that fits: a 480 x 240 viewport gives radius 120 centred
            ' at (240, 120).
            Dim outerRadius As Double = Math.Min(width, height) / 2.0R
            Dim innerRadius As Double = outerRadius * innerRadiusRatio
            Dim startAngle As Double = SliceStartAngleDegrees
            For Each point As DRAVOLIOChartDataPoint In points
                If point.Value <= 0.0R Then Continue For
                ' Sample shares 45, 30 and 25 of 100 sweep 162, 108 and 90 degrees, so the slices
                ' start at -90, 72 and 180 and close the circle.
                Dim sweep As Double = point.Value / total * 360.0R
                primitives.Add(New DRAVOLIOChartVisualPrimitive(sliceKind, point.Label, point.Value, cx, cy, cx, cy, 0.0R, 0.0R, startAngle, sweep, innerRadius, outerRadius))
                startAngle += sweep
            Next
        End Sub

    End Class

End Namespace
