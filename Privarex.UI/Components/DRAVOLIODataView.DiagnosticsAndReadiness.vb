' Counts failed typed-value conversions and turns the state of a data view into a readiness report
' of coded findings. DRAVOLIODataViewConversionDiagnostics keeps nine saturating counters, one for
' each stage (filter, sort, summary) and value kind (numeric, date, boolean), with one reset for
' the filter and sort pair and another for the summary stage.
' DRAVOLIODataGridReadinessGate.Evaluate checks the view, the row and header heights, the
' virtualization plan and the summary policy. It then reads the view's per-stage failure counts
' and adds one warning for each stage whose total is nonzero. Each finding carries a code constant
' and a severity, and DRAVOLIODataGridReadinessReport clamps the counts, drops null findings and
' is ready only when no finding is an Error.
Option Strict On


Imports System.Collections
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Globalization
Imports System.Windows.Forms

Namespace Components

    ''' <summary>
    ''' Holds failure counts per stage and value kind. The Record methods ignore null and
    ''' blank-string input, and the aggregate properties add up the three kinds within one stage.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataViewConversionDiagnostics

        ''' <summary>
        ''' Each counter grows only through Increment, which stops at Long.MaxValue. It returns to
        ''' zero only through the reset method for its stage.
        ''' </summary>
        Private _filterNumericConversionFailureCount As Long
        Private _filterDateConversionFailureCount As Long
        Private _filterBooleanConversionFailureCount As Long
        Private _sortNumericConversionFailureCount As Long
        Private _sortDateConversionFailureCount As Long
        Private _sortBooleanConversionFailureCount As Long
        Private _summaryNumericConversionFailureCount As Long
        Private _summaryDateConversionFailureCount As Long
        Private _summaryBooleanConversionFailureCount As Long

        ''' <summary>
        ''' Clears the filter and sort counters together and leaves the summary counters alone, so
        ''' failures from the last summary pass survive this reset.
        ''' </summary>
        Friend Sub ResetProjectionCounters()
            _filterNumericConversionFailureCount = 0
            _filterDateConversionFailureCount = 0
            _filterBooleanConversionFailureCount = 0
            _sortNumericConversionFailureCount = 0
            _sortDateConversionFailureCount = 0
            _sortBooleanConversionFailureCount = 0
        End Sub

        ''' <summary>
        ''' Clears only the three summary counters, and the filter and sort counts keep their
        ''' values.
        ''' </summary>
        Friend Sub ResetSummaryCounters()
            _summaryNumericConversionFailureCount = 0
            _summaryDateConversionFailureCount = 0
            _summaryBooleanConversionFailureCount = 0
        End Sub

        ''' <summary>
        ''' Every Record method follows the same pattern: the value is inspected only to decide
        ''' whether it counts and is never stored. Passing Nothing or "   " leaves the counter
        ''' unchanged, while "abc" or any non-string object raises it by one.
        ''' </summary>
        Friend Sub RecordFilterNumericFailure(value As Object)
            If ShouldCount(value) Then
                _filterNumericConversionFailureCount = Increment(_filterNumericConversionFailureCount)
            End If
        End Sub

        Friend Sub RecordFilterDateFailure(value As Object)
            If ShouldCount(value) Then
                _filterDateConversionFailureCount = Increment(_filterDateConversionFailureCount)
            End If
        End Sub

        Friend Sub RecordFilterBooleanFailure(value As Object)
            If ShouldCount(value) Then
                _filterBooleanConversionFailureCount = Increment(_filterBooleanConversionFailureCount)
            End If
        End Sub

        Friend Sub RecordSortNumericFailure(value As Object)
            If ShouldCount(value) Then
                _sortNumericConversionFailureCount = Increment(_sortNumericConversionFailureCount)
            End If
        End Sub

        Friend Sub RecordSortDateFailure(value As Object)
            If ShouldCount(value) Then
                _sortDateConversionFailureCount = Increment(_sortDateConversionFailureCount)
            End If
        End Sub

        Friend Sub RecordSortBooleanFailure(value As Object)
            If ShouldCount(value) Then
                _sortBooleanConversionFailureCount = Increment(_sortBooleanConversionFailureCount)
            End If
        End Sub

        Friend Sub RecordSummaryNumericFailure(value As Object)
            If ShouldCount(value) Then
                _summaryNumericConversionFailureCount = Increment(_summaryNumericConversionFailureCount)
            End If
        End Sub

        Friend Sub RecordSummaryDateFailure(value As Object)
            If ShouldCount(value) Then
                _summaryDateConversionFailureCount = Increment(_summaryDateConversionFailureCount)
            End If
        End Sub

        Friend Sub RecordSummaryBooleanFailure(value As Object)
            If ShouldCount(value) Then
                _summaryBooleanConversionFailureCount = Increment(_summaryBooleanConversionFailureCount)
            End If
        End Sub

        ''' <summary>
        ''' Adds the numeric, date and boolean filter counters, so 2 numeric and 1 date failure give
        ''' 3. A total above zero is the condition the gate uses for its per-stage warning.
        ''' </summary>
        Friend ReadOnly Property FilterConversionFailureCount As Long
            Get
                Return _filterNumericConversionFailureCount + _filterDateConversionFailureCount + _filterBooleanConversionFailureCount
            End Get
        End Property

        Friend ReadOnly Property SortConversionFailureCount As Long
            Get
                Return _sortNumericConversionFailureCount + _sortDateConversionFailureCount + _sortBooleanConversionFailureCount
            End Get
        End Property

        Friend ReadOnly Property SummaryConversionFailureCount As Long
            Get
                Return _summaryNumericConversionFailureCount + _summaryDateConversionFailureCount + _summaryBooleanConversionFailureCount
            End Get
        End Property

        ''' <summary>
        ''' The grand total over all nine counters is built from the three stage totals rather than
        ''' from the fields directly.
        ''' </summary>
        Friend ReadOnly Property TotalConversionFailureCount As Long
            Get
                Return FilterConversionFailureCount + SortConversionFailureCount + SummaryConversionFailureCount
            End Get
        End Property

        ''' <summary>
        ''' Per-kind getters return the raw counters so callers can report the split behind each
        ''' stage total, for example Numeric=2; Date=1; Boolean=0.
        ''' </summary>
        Friend ReadOnly Property FilterNumericConversionFailureCount As Long
            Get
                Return _filterNumericConversionFailureCount
            End Get
        End Property

        Friend ReadOnly Property FilterDateConversionFailureCount As Long
            Get
                Return _filterDateConversionFailureCount
            End Get
        End Property

        Friend ReadOnly Property FilterBooleanConversionFailureCount As Long
            Get
                Return _filterBooleanConversionFailureCount
            End Get
        End Property

        Friend ReadOnly Property SortNumericConversionFailureCount As Long
            Get
                Return _sortNumericConversionFailureCount
            End Get
        End Property

        Friend ReadOnly Property SortDateConversionFailureCount As Long
            Get
                Return _sortDateConversionFailureCount
            End Get
        End Property

        Friend ReadOnly Property SortBooleanConversionFailureCount As Long
            Get
                Return _sortBooleanConversionFailureCount
            End Get
        End Property

        Friend ReadOnly Property SummaryNumericConversionFailureCount As Long
            Get
                Return _summaryNumericConversionFailureCount
            End Get
        End Property

        Friend ReadOnly Property SummaryDateConversionFailureCount As Long
            Get
                Return _summaryDateConversionFailureCount
            End Get
        End Property

        Friend ReadOnly Property SummaryBooleanConversionFailureCount As Long
            Get
                Return _summaryBooleanConversionFailureCount
            End Get
        End Property

        ''' <summary>
        ''' Saturating increment: at Long.MaxValue the counter stays put instead of overflowing on
        ''' the next addition, so a saturated counter still reads as a large positive count.
        ''' </summary>
        Private Shared Function Increment(currentValue As Long) As Long
            If currentValue >= Long.MaxValue Then Return Long.MaxValue
            Return currentValue + 1
        End Function

        ''' <summary>
        ''' Decides whether a failed conversion is counted. Nothing, and strings that are empty or
        ''' contain only whitespace, are treated as missing data rather than malformed values. Any
        ''' other object counts, including a non-blank string or a DBNull value, because TryCast to
        ''' String yields Nothing for those non-string objects.
        ''' </summary>
        Private Shared Function ShouldCount(value As Object) As Boolean
            If value Is Nothing Then Return False

            Dim textValue As String = TryCast(value, String)
            If textValue IsNot Nothing AndAlso String.IsNullOrWhiteSpace(textValue) Then
                Return False
            End If
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Snapshot of one readiness check. Counts are clamped at construction and the findings are
    ''' copied into a read-only list, so later changes to the caller's list do not alter the report.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridReadinessReport

        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIODataGridReadinessFinding)
        Private _ColumnCount As Integer

        Friend Sub New(columnCount As Integer, rowCount As Integer, visibleRowCount As Integer,
                       findings As IEnumerable(Of DRAVOLIODataGridReadinessFinding))
            ' Negative counts are clamped to zero. A columnCount of -3 is stored as 0, which also
            ' makes ReadyForCommercialFoundation false.
            _ColumnCount = Math.Max(0, columnCount)
            _RowCount = Math.Max(0, rowCount)
            _VisibleRowCount = Math.Max(0, visibleRowCount)

            Dim source As IEnumerable(Of DRAVOLIODataGridReadinessFinding) = findings
            ' A null findings sequence is treated as empty, so the report is still usable and
            ' IsReady is True.
            If findings Is Nothing Then
                source = Enumerable.Empty(Of DRAVOLIODataGridReadinessFinding)()
            End If

            ' ToArray materializes the filtered sequence once, so a lazy source is enumerated only
            ' here. Null entries are removed so that IsReady can read Severity without a null
            ' check.
            _findings = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIODataGridReadinessFinding)(
                source.Where(Function(finding) finding IsNot Nothing).ToArray())
        End Sub

        Private _RowCount As Integer
        Friend ReadOnly Property ColumnCount As Integer
            Get
                Return _ColumnCount
            End Get
        End Property

        Friend ReadOnly Property RowCount As Integer
            Get
                Return _RowCount
            End Get
        End Property

        Private _VisibleRowCount As Integer
        Friend ReadOnly Property VisibleRowCount As Integer
            Get
                Return _VisibleRowCount
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIODataGridReadinessFinding)
            Get
                Return _findings
            End Get
        End Property

        ''' <summary>
        ''' Ready means no finding has Error severity. Any number of Warning findings, such as the
        ''' conversion diagnostics, still leave the report ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Not _findings.Any(Function(finding) finding.Severity = DRAVOLIODataGridFindingSeverity.Error)
            End Get
        End Property

        ''' <summary>
        ''' Adds the rule of at least one column on top of IsReady. For an evaluated view the
        ''' MissingColumns error already makes IsReady false, so the column check matters for
        ''' reports built directly with a zero column count.
        ''' </summary>
        Friend ReadOnly Property ReadyForCommercialFoundation As Boolean
            Get
                Return IsReady AndAlso ColumnCount > 0
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Has no instance state and a private constructor, so all work happens in the shared Evaluate
    ''' overloads. The code constants give each finding an identifier that does not depend on its
    ''' message text.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridReadinessGate

        Friend Const MissingDataViewCode As String = "DRAVOLIODataGrid.MissingDataView"
        Friend Const MissingColumnsCode As String = "DRAVOLIODataGrid.MissingColumns"
        Friend Const InvalidRowHeightCode As String = "DRAVOLIODataGrid.InvalidRowHeight"
        Friend Const InvalidHeaderHeightCode As String = "DRAVOLIODataGrid.InvalidHeaderHeight"
        Friend Const VirtualizationNotReadyCode As String = "DRAVOLIODataGrid.VirtualizationNotReady"
        Friend Const InvalidColumnPolicyCode As String = "DRAVOLIODataGrid.InvalidColumnPolicy"
        Friend Const SummaryAutomaticLimitSkippedCode As String = "DRAVOLIODataGrid.SummaryAutomaticLimitSkipped"
        Friend Const AddRowStormDiagnosticCode As String = "DRAVOLIODataGrid.AddRowStormDiagnostic"
        Friend Const FilterConversionDiagnosticsCode As String = "DRAVOLIODataGrid.FilterConversionDiagnostics"
        Friend Const SortConversionDiagnosticsCode As String = "DRAVOLIODataGrid.SortConversionDiagnostics"
        Friend Const SummaryConversionDiagnosticsCode As String = "DRAVOLIODataGrid.SummaryConversionDiagnostics"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Short overload that assumes Automatic footer mode, no row limit, no skipped preparation
        ''' and no policy reason. The summary-skip warning therefore cannot be produced through it.
        ''' </summary>
        Friend Shared Function Evaluate(view As DRAVOLIODataView, rowHeightPx As Single, headerHeightPx As Single) As DRAVOLIODataGridReadinessReport
            Return Evaluate(view, rowHeightPx, headerHeightPx, DRAVOLIODataGridSummaryFooterMode.Automatic, Integer.MaxValue, False, "")
        End Function

        Friend Shared Function Evaluate(view As DRAVOLIODataView,
                                        rowHeightPx As Single,
                                        headerHeightPx As Single,
                                        summaryFooterMode As DRAVOLIODataGridSummaryFooterMode,
                                        summaryAutoPreparationRowLimit As Integer,
                                        summaryAutomaticPreparationSkipped As Boolean,
                                        Optional summaryPreparationPolicyReasonCode As String = "") As DRAVOLIODataGridReadinessReport
            ' Findings accumulate in check order. After the null-view case every check runs even
            ' when earlier ones fail, so one report can list several errors.
            Dim findings As New List(Of DRAVOLIODataGridReadinessFinding)()

            ' A missing view ends evaluation at once with a single error and zero counts, because
            ' every later check dereferences the view.
            If view Is Nothing Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    MissingDataViewCode,
                    "DRAVOLIODataGrid requires a DRAVOLIODataView instance.",
                    DRAVOLIODataGridFindingSeverity.Error))
                Return New DRAVOLIODataGridReadinessReport(0, 0, 0, findings)
            End If

            If view.Columns.Count = 0 Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    MissingColumnsCode,
                    "DRAVOLIODataGrid requires at least one column before commercial use.",
                    DRAVOLIODataGridFindingSeverity.Error))
            Else
                ' Adds one InvalidColumnPolicy error per offending column, so three narrow columns
                ' yield three identical findings. Null entries in the column collection are
                ' skipped.
                For Each column As DRAVOLIODataGridColumn In view.Columns
                    If column IsNot Nothing AndAlso column.WidthDip < column.MinWidthDip Then
                        findings.Add(New DRAVOLIODataGridReadinessFinding(
                            InvalidColumnPolicyCode,
                            "DataGrid column width must not be smaller than its minimum width.",
                            DRAVOLIODataGridFindingSeverity.Error))
                    End If
                Next
            End If

            ' Heights must be finite and above zero. NaN needs its own test because any comparison
            ' with NaN, including <= 0, is false, so Single.NaN passes the first test and is
            ' caught only by IsNaN.
            If rowHeightPx <= 0.0F OrElse Single.IsNaN(rowHeightPx) OrElse Single.IsInfinity(rowHeightPx) Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    InvalidRowHeightCode,
                    "Row height must be a positive pixel value.",
                    DRAVOLIODataGridFindingSeverity.Error))
            End If

            If headerHeightPx <= 0.0F OrElse Single.IsNaN(headerHeightPx) OrElse Single.IsInfinity(headerHeightPx) Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    InvalidHeaderHeightCode,
                    "Header height must be a positive pixel value.",
                    DRAVOLIODataGridFindingSeverity.Error))
            End If

            ' The virtualization plan is checked even when the row height was rejected. The height
            ' is raised to at least 1 and the visible row count to at least 0, so a height of 0
            ' becomes 1, and the row-height error above remains the report's record of the bad
            ' value.
            Dim projection = Virtualization.DRAVOLIOVirtualizationGate.Evaluate(New Virtualization.DRAVOLIOVirtualizationOptions(
                Math.Max(0, view.VisibleRowCount),
                Math.Max(1.0F, rowHeightPx),
                3,
                Virtualization.DRAVOLIOVirtualizationAxis.Vertical,
                Virtualization.DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides))

            If Not projection.IsReady Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    VirtualizationNotReadyCode,
                    "Shared DRAVOLIOVirtualizedItemsSystem rejected the DataGrid row plan.",
                    DRAVOLIODataGridFindingSeverity.Error))
            End If

            ' Warns only when the footer mode is Automatic and the caller reports that preparation
            ' was skipped. A reason code of Nothing or "  " adds nothing to the message, while "
            ' RowLimit " is trimmed and appended as PolicyReason=RowLimit.
            If summaryFooterMode = DRAVOLIODataGridSummaryFooterMode.Automatic AndAlso summaryAutomaticPreparationSkipped Then
                Dim policyReasonCode As String = If(summaryPreparationPolicyReasonCode, String.Empty).Trim()
                Dim message As String = "DataGrid summary footer was skipped by the Automatic large-data limit. " &
                                        "Set SummaryFooterMode=Always to opt into full aggregation or raise SummaryAutoPreparationRowLimit intentionally."
                If policyReasonCode.Length > 0 Then
                    message &= " PolicyReason=" & policyReasonCode & "."
                End If

                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    SummaryAutomaticLimitSkippedCode,
                    message,
                    DRAVOLIODataGridFindingSeverity.Warning))
            End If

            ' This check and the three conversion checks below only add warnings, so they never
            ' change IsReady.
            If view.HasAddRowStormDiagnostic Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    AddRowStormDiagnosticCode,
                    "DRAVOLIODataView detected repeated AddRow calls outside DeferRefresh/BeginUpdate. Use AddRows, LoadRows, or a BeginUpdate scope for large tables.",
                    DRAVOLIODataGridFindingSeverity.Warning))
            End If

            ' Counts are formatted with the invariant culture so the message text does not depend
            ' on the user's locale. Filter counts of 2, 0 and 5 give "Numeric=2; Date=0;
            ' Boolean=5."
            If view.FilterConversionFailureCount > 0 Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    FilterConversionDiagnosticsCode,
                    "DRAVOLIODataView filter evaluation skipped malformed typed values. " &
                    "Numeric=" & view.FilterNumericConversionFailureCount.ToString(CultureInfo.InvariantCulture) & "; " &
                    "Date=" & view.FilterDateConversionFailureCount.ToString(CultureInfo.InvariantCulture) & "; " &
                    "Boolean=" & view.FilterBooleanConversionFailureCount.ToString(CultureInfo.InvariantCulture) & ".",
                    DRAVOLIODataGridFindingSeverity.Warning))
            End If

            If view.SortConversionFailureCount > 0 Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    SortConversionDiagnosticsCode,
                    "DRAVOLIODataView sort comparison fell back because of malformed typed values. " &
                    "Numeric=" & view.SortNumericConversionFailureCount.ToString(CultureInfo.InvariantCulture) & "; " &
                    "Date=" & view.SortDateConversionFailureCount.ToString(CultureInfo.InvariantCulture) & "; " &
                    "Boolean=" & view.SortBooleanConversionFailureCount.ToString(CultureInfo.InvariantCulture) & ".",
                    DRAVOLIODataGridFindingSeverity.Warning))
            End If

            If view.SummaryConversionFailureCount > 0 Then
                findings.Add(New DRAVOLIODataGridReadinessFinding(
                    SummaryConversionDiagnosticsCode,
                    "DRAVOLIODataView summary aggregation skipped malformed typed values. " &
                    "Numeric=" & view.SummaryNumericConversionFailureCount.ToString(CultureInfo.InvariantCulture) & "; " &
                    "Date=" & view.SummaryDateConversionFailureCount.ToString(CultureInfo.InvariantCulture) & "; " &
                    "Boolean=" & view.SummaryBooleanConversionFailureCount.ToString(CultureInfo.InvariantCulture) & ".",
                    DRAVOLIODataGridFindingSeverity.Warning))
            End If

            ' Passes the view's counts as they stand, and the report constructor clamps any
            ' negative value to zero.
            Return New DRAVOLIODataGridReadinessReport(view.Columns.Count, view.Rows.Count, view.VisibleRowCount, findings)
        End Function

    End Class

End Namespace
