Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Visualization
Imports SkiaSharp

Namespace Components
''' <summary>
''' Fluent chart control that collects points into per-series drafts and turns them into a chart
''' definition and render plan only when it paints. Every mutator returns Me so calls can be
''' chained. Every effective change goes through MarkChartChanged, which bumps the revision, raises
''' ChartChanged and requests a repaint.
''' </summary>
Public NotInheritable Class DRAVOLIOChart
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once when the type is first used. If ResolveContractOrThrow throws, the first touch
    ''' of DRAVOLIOChart fails with a TypeInitializationException, and so does every later touch.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOChart))

    ''' <summary>
    ''' A mutable draft of one series. Points collect here in insertion order until BuildSeries
    ''' copies them into immutable DRAVOLIOChartSeries values.
    ''' </summary>
    Private NotInheritable Class DRAVOLIOChartSeriesDraft
        Friend Sub New(seriesKey As String, label As String)
            Me.SeriesKey = seriesKey
            Me.Label = label
            Me.Points = New List(Of DRAVOLIOChartPointDraft)()
        End Sub

        Friend ReadOnly Property SeriesKey As String
        Friend ReadOnly Property Label As String
        ''' <summary>
        ''' Points is appended to directly by AddPoint and AddTrendPoint through the draft returned
        ''' from GetOrCreateSeries, so it keeps call order, and duplicate point keys are kept rather
        ''' than merged.
        ''' </summary>
        Friend ReadOnly Property Points As List(Of DRAVOLIOChartPointDraft)
    End Class

    ''' <summary>
    ''' HasTrend decides whether BuildSeries uses WithTrend or WithLabel; when it is False,
    ''' TrendValue is stored as 0.0 and never read.
    ''' </summary>
    Private NotInheritable Class DRAVOLIOChartPointDraft
        Friend Sub New(key As String, label As String, value As Double, trendValue As Double, hasTrend As Boolean)
            Me.Key = key
            Me.Label = label
            Me.Value = value
            Me.TrendValue = trendValue
            Me.HasTrend = hasTrend
        End Sub

        Friend ReadOnly Property Key As String
        Friend ReadOnly Property Label As String
        Friend ReadOnly Property Value As Double
        Friend ReadOnly Property TrendValue As Double
        Friend ReadOnly Property HasTrend As Boolean
    End Class

    Public Event ChartChanged As EventHandler

    ''' <summary>
    ''' Drafts are kept in the order each series key was first used, and that order is carried into
    ''' the built series list.
    ''' </summary>
    Private ReadOnly _series As New List(Of DRAVOLIOChartSeriesDraft)()
    Private ReadOnly _renderer As New DRAVOLIOChartRenderer()

    Private _chartKind As DRAVOLIOChartKind = DRAVOLIOChartKind.Line
    Private _title As String = "Chart"
    ''' <summary>
    ''' _revision is only ever incremented, never reset, not even by ClearSeries, and AddPoint also
    ''' uses it to make fallback point keys.
    ''' </summary>
    Private _revision As Integer

    Public Sub New()

    End Sub

    Public Shared Function Create() As DRAVOLIOChart
        Return New DRAVOLIOChart()
    End Function

    ''' <summary>
    ''' A null or whitespace title becomes "Chart", and setting a value equal to the current one
    ''' (after trimming, ordinal comparison) raises no change.
    ''' </summary>
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            Dim normalized As String = NormalizeText(value, "Chart")
            If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                Return
            End If

            _title = normalized
            MarkChartChanged()
        End Set
    End Property

    Public ReadOnly Property ChartKindName As String
        Get
            Return _chartKind.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Render checks HasData before building a render plan, so a chart with no points hands the
    ''' renderer Nothing instead of an empty plan.
    ''' </summary>
    Public ReadOnly Property HasData As Boolean
        Get
            Return _series.Any(Function(seriesItem) seriesItem IsNot Nothing AndAlso seriesItem.Points.Count > 0)
        End Get
    End Property

    Public Function WithTitle(title As String) As DRAVOLIOChart
        Me.Title = title
        Return Me
    End Function

    Public Function WithLineChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Line, title)
    End Function

    Public Function WithBarChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Bar, title)
    End Function

    Public Function WithPieChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Pie, title)
    End Function

    Public Function WithDonutChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Donut, title)
    End Function

    Public Function WithKpiChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Kpi, title)
    End Function

    Public Function WithSparklineChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Sparkline, title)
    End Function

    ''' <summary>
    ''' Only a non-empty list is cleared and reported as a change, so repeated clears raise
    ''' ChartChanged at most once.
    ''' </summary>
    Public Function ClearSeries() As DRAVOLIOChart
        If _series.Count = 0 Then
            Return Me
        End If

        _series.Clear()
        MarkChartChanged()
        Return Me
    End Function

    Public Function AddPoint(key As String, label As String, value As Double) As DRAVOLIOChart
        Return AddPoint("default", "Value", key, label, value)
    End Function

    ''' <summary>
    ''' The value is checked before anything is touched, so a non-finite value throws and leaves the
    ''' chart unchanged. Blank text falls back step by step: series label to series key, point label
    ''' to point key, and point key to "point" plus the next revision. With _revision at 4 and a
    ''' blank key, the key becomes "point5". If the series already exists, its stored label is kept
    ''' and seriesLabel is ignored.
    ''' </summary>
    Public Function AddPoint(seriesKey As String, seriesLabel As String, key As String, label As String, value As Double) As DRAVOLIOChart
        If Not DRAVOLIOChartDataPoint.IsFinite(value) Then
            Throw New ArgumentOutOfRangeException(NameOf(value), "Chart point value must be finite.")
        End If

        Dim normalizedSeriesKey As String = NormalizeText(seriesKey, "default")
        Dim normalizedSeriesLabel As String = NormalizeText(seriesLabel, normalizedSeriesKey)
        Dim normalizedKey As String = NormalizeText(key, "point" & (_revision + 1).ToString(Globalization.CultureInfo.InvariantCulture))
        Dim normalizedLabel As String = NormalizeText(label, normalizedKey)
        GetOrCreateSeries(normalizedSeriesKey, normalizedSeriesLabel).Points.Add(
            New DRAVOLIOChartPointDraft(normalizedKey, normalizedLabel, value, 0.0R, False))
        MarkChartChanged()
        Return Me
    End Function

    ''' <summary>
    ''' Both values are validated before any change, and the point always goes into the "kpi"
    ''' series. Because series keys match case-insensitively, AddPoint with series key "KPI" adds to
    ''' the same draft.
    ''' </summary>
    Public Function AddTrendPoint(key As String, label As String, value As Double, trendValue As Double) As DRAVOLIOChart
        If Not DRAVOLIOChartDataPoint.IsFinite(value) Then
            Throw New ArgumentOutOfRangeException(NameOf(value), "Chart KPI value must be finite.")
        End If

        If Not DRAVOLIOChartDataPoint.IsFinite(trendValue) Then
            Throw New ArgumentOutOfRangeException(NameOf(trendValue), "Chart KPI trend value must be finite.")
        End If

        GetOrCreateSeries("kpi", "KPI").Points.Add(
            New DRAVOLIOChartPointDraft(NormalizeText(key, "kpi"), NormalizeText(label, "KPI"), value, trendValue, True))
        MarkChartChanged()
        Return Me
    End Function

    ''' <summary>
    ''' Revision goes up by one for each effective change, so a caller can compare two readings to
    ''' tell whether anything changed in between.
    ''' </summary>
    Friend ReadOnly Property Revision As Integer
        Get
            Return _revision
        End Get
    End Property

    ''' <summary>
    ''' Each call builds a fresh series list from the current drafts, so a definition does not
    ''' reflect edits made after it was built; the other constructor arguments are fixed.
    ''' </summary>
    Friend Function BuildDefinition() As DRAVOLIOChartDefinition
        Dim series As List(Of DRAVOLIOChartSeries) = BuildSeries()
        Return New DRAVOLIOChartDefinition(_chartKind, _title, series, "", "", 0.55R)
    End Function

    Private Function ConfigureKind(kind As DRAVOLIOChartKind, title As String) As DRAVOLIOChart
        ' Any DRAVOLIOChartKind value outside the six listed here is rejected with
        ' ArgumentOutOfRangeException.
        If Not IsSupportedControlKind(kind) Then
            Throw New ArgumentOutOfRangeException(NameOf(kind))
        End If

        Dim normalizedTitle As String = NormalizeText(title, "Chart")
        ' Kind and title change together and raise a single notification, and nothing is raised
        ' when both already match.
        If _chartKind = kind AndAlso String.Equals(_title, normalizedTitle, StringComparison.Ordinal) Then
            Return Me
        End If

        _chartKind = kind
        _title = normalizedTitle
        MarkChartChanged()
        Return Me
    End Function

    ''' <summary>
    ''' Drafts with no points and null point drafts are skipped, and a series is emitted only if at
    ''' least one point survives, so the result can be empty but never holds an empty series.
    ''' </summary>
    Private Function BuildSeries() As List(Of DRAVOLIOChartSeries)
        Dim series As New List(Of DRAVOLIOChartSeries)()
        Dim draft As DRAVOLIOChartSeriesDraft
        For Each draft In _series
            If draft Is Nothing OrElse draft.Points.Count = 0 Then
                Continue For
            End If

            Dim points As New List(Of DRAVOLIOChartDataPoint)()
            Dim pointDraft As DRAVOLIOChartPointDraft
            For Each pointDraft In draft.Points
                If pointDraft Is Nothing Then
                    Continue For
                End If

                If pointDraft.HasTrend Then
                    points.Add(DRAVOLIOChartDataPoint.WithTrend(pointDraft.Key, pointDraft.Label, pointDraft.Value, pointDraft.TrendValue))
                Else
                    points.Add(DRAVOLIOChartDataPoint.WithLabel(pointDraft.Key, pointDraft.Label, pointDraft.Value))
                End If
            Next

            If points.Count > 0 Then
                series.Add(New DRAVOLIOChartSeries(draft.SeriesKey, draft.Label, points))
            End If
        Next

        Return series
    End Function

    ''' <summary>
    ''' The search is linear and case-insensitive, and the label from the first call wins: adding to
    ''' "Sales" and then "sales" fills one draft labelled with the first call's label.
    ''' </summary>
    Private Function GetOrCreateSeries(seriesKey As String, seriesLabel As String) As DRAVOLIOChartSeriesDraft
        Dim normalizedKey As String = NormalizeText(seriesKey, "default")
        For Each draft As DRAVOLIOChartSeriesDraft In _series
            If String.Equals(draft.SeriesKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                Return draft
            End If
        Next

        Dim created As New DRAVOLIOChartSeriesDraft(normalizedKey, NormalizeText(seriesLabel, normalizedKey))
        _series.Add(created)
        Return created
    End Function

    ''' <summary>
    ''' The revision is bumped before the event is raised, so ChartChanged handlers that read
    ''' Revision see the new value, and the repaint is requested after the handlers return.
    ''' </summary>
    Private Sub MarkChartChanged()
        _revision += 1
        RaiseEvent ChartChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Private Shared Function IsSupportedControlKind(kind As DRAVOLIOChartKind) As Boolean
        Return kind = DRAVOLIOChartKind.Line OrElse
            kind = DRAVOLIOChartKind.Bar OrElse
            kind = DRAVOLIOChartKind.Pie OrElse
            kind = DRAVOLIOChartKind.Donut OrElse
            kind = DRAVOLIOChartKind.Kpi OrElse
            kind = DRAVOLIOChartKind.Sparkline
    End Function

    ''' <summary>
    ''' Null is treated as empty and both value and fallback are trimmed: "  Q1 " gives "Q1", "   "
    ''' with fallback "Chart" gives "Chart", and a null fallback gives an empty string.
    ''' </summary>
    Private Shared Function NormalizeText(value As String, fallback As String) As String
        Dim normalized As String = (If(value, String.Empty)).Trim()
        Return If(normalized.Length = 0, (If(fallback, String.Empty)).Trim(), normalized)
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        ' Bounds of 1 pixel or less in either dimension draw nothing, and the contract assertion
        ' is skipped for them.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        ' The contract is asserted on every paint before any chart work; the renderer is then
        ' still called when no plan was built, with renderPlan left as Nothing.
        _contract.AssertConsumable()
        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim plotRect As SKRect = DRAVOLIOChartControlTokens.ResolvePlotRect(pixelBounds, dpi)
        Dim renderPlan As DRAVOLIOChartRenderPlan = Nothing
        ' A plan is built only when the DPI-resolved plot area is wider and taller than 2 pixels
        ' and some series has a point; the viewport is the plot rectangle, not the full bounds.
        If plotRect.Width > 2.0F AndAlso plotRect.Height > 2.0F AndAlso HasData Then
            renderPlan = DRAVOLIOChartFoundationBuilder.BuildRenderPlan(
                BuildDefinition(),
                New DRAVOLIOChartViewport(plotRect.Left, plotRect.Top, plotRect.Width, plotRect.Height))
        End If
        _renderer.Draw(canvas, ctx, pixelBounds, plotRect, renderPlan, _contract)
    End Sub

    ''' <summary>
    ''' The chart is display-only: it takes neither keyboard nor pointer focus.
    ''' </summary>
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return False
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returning True removes the chart from pointer routing altogether.
    ''' </summary>
    Protected Overrides Function ExcludeFromPointerRouting() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The preferred and minimum layout sizes share one measurement and differ only in which field
    ''' of the result they return.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), MyBase.SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), MyBase.SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' The measured size comes from fixed design tokens with an unbounded maximum, so it does not
    ''' depend on the title or the amount of data.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Return DRAVOLIOSizeResolver.FromMeasured(
            DRAVOLIOChartControlTokens.DesiredSizeDip,
            DRAVOLIOChartControlTokens.MinimumSizeDip,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            sizeContext,
            True,
            True,
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    ''' <summary>
    ''' A null layout context falls back to unbounded available size, default density and a scale of
    ''' 1.0.
    ''' </summary>
    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                DRAVOLIOControlDensity.Default,
                1.0F,
                Nothing)
        End If

        Return context.ToSizeContext()
    End Function
End Class

''' <summary>
''' Records which parts of the chart control are in place; IsReady is True only when the status is
''' Ready and every flag is True.
''' </summary>
Friend NotInheritable Class DRAVOLIOChartControlReadinessManifest

    Friend Sub New(
        status As DRAVOLIOChartControlReadinessStatus,
        hasPublicControl As Boolean,
        consumesChartFoundation As Boolean,
        hasRenderer As Boolean,
        hasArchitectureRegistration As Boolean,
        hasNoParallelChartSystem As Boolean)

        Me.Status = status
        Me.HasPublicControl = hasPublicControl
        Me.ConsumesChartFoundation = consumesChartFoundation
        Me.HasRenderer = hasRenderer
        Me.HasArchitectureRegistration = hasArchitectureRegistration
        Me.HasNoParallelChartSystem = hasNoParallelChartSystem
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOChartControlReadinessStatus
    Friend ReadOnly Property HasPublicControl As Boolean
    Friend ReadOnly Property ConsumesChartFoundation As Boolean
    Friend ReadOnly Property HasRenderer As Boolean
    Friend ReadOnly Property HasArchitectureRegistration As Boolean
    Friend ReadOnly Property HasNoParallelChartSystem As Boolean

    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIOChartControlReadinessStatus.Ready AndAlso
                HasPublicControl AndAlso
                ConsumesChartFoundation AndAlso
                HasRenderer AndAlso
                HasArchitectureRegistration AndAlso
                HasNoParallelChartSystem
        End Get
    End Property

    ''' <summary>
    ''' Only the foundation snapshot is checked at run time; the other four flags are fixed at True.
    ''' Because the status and ConsumesChartFoundation both follow the snapshot, IsReady of the
    ''' result equals the snapshot's readiness, and a null snapshot gives MissingFoundation.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOChartControlReadinessManifest
        Dim snapshot As DRAVOLIOChartFoundationSnapshot = DRAVOLIOChartFoundationBuilder.BuildBasicDashboardFoundationSnapshot()
        Dim isReady As Boolean = snapshot IsNot Nothing AndAlso snapshot.ReadyForDashboardVisualizationFoundation

        Return New DRAVOLIOChartControlReadinessManifest(
            If(isReady, DRAVOLIOChartControlReadinessStatus.Ready, DRAVOLIOChartControlReadinessStatus.MissingFoundation),
            True,
            isReady,
            True,
            True,
            True)
    End Function
End Class
End Namespace
