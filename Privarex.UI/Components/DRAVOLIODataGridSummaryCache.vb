' Decides whether a data grid's summary footer should be computed, and caches the computed footer
' row against a pair of revision numbers. A caller evaluates the preparation policy first. When
' its decision says to prepare, PrepareSnapshot runs the calculator on a miss and stores the
' result. ReadSnapshot only returns a stored snapshot whose revisions match and never computes
' anything itself. Invalidate marks the cache dirty, so the next read misses and the next prepare
' recalculates even when the revisions have not changed. When Automatic mode skips a large view,
' the policy can build a one-cell diagnostic row that explains why no totals are shown.
Namespace Components
    ''' <summary>
    ''' Pairs a summary row with the projection and summary revisions it was calculated for. Nothing
    ''' in this class changes those values after construction. IsReady separates a real calculation
    ''' from the shared Empty placeholder.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridSummarySnapshot
        Private ReadOnly _row As DRAVOLIODataGridSummaryRow
        Private _ProjectionRevision As Long
        Private _SummaryRevision As Long
        Private _IsReady As Boolean

#Region "Description: Initializes empty summary snapshot"
        ''' <summary>
        ''' Shared placeholder that the cache returns on every miss. Because IsReady is False it
        ''' never satisfies Matches, so it can't be mistaken for a calculated result.
        ''' </summary>
        Friend Shared ReadOnly Empty As New DRAVOLIODataGridSummarySnapshot(DRAVOLIODataGridSummaryRow.Empty, 0, 0, False)
#End Region


#Region "Description: Initializes summary snapshot"
        Friend Sub New(ByVal row As DRAVOLIODataGridSummaryRow, ByVal projectionRevision As Long, ByVal summaryRevision As Long, ByVal isReady As Boolean)
            ' A null row is replaced with the empty row, so Row and HasContent never work on
            ' Nothing.
            _row = If(row, DRAVOLIODataGridSummaryRow.Empty)
            ' Negative revisions are clamped to 0, so -3 is stored and later compared as 0.
            _ProjectionRevision = Math.Max(0L, projectionRevision)
            _SummaryRevision = Math.Max(0L, summaryRevision)
            _IsReady = isReady
        End Sub
#End Region


#Region "Description: Gets summary row"
        Friend ReadOnly Property Row As DRAVOLIODataGridSummaryRow
            Get
                Return _row
            End Get
        End Property
#End Region


#Region "Description: Gets projection revision"
        Friend ReadOnly Property ProjectionRevision As Long
            Get
                Return _ProjectionRevision
            End Get
        End Property
#End Region


#Region "Description: Gets summary revision"
        Friend ReadOnly Property SummaryRevision As Long
            Get
                Return _SummaryRevision
            End Get
        End Property
#End Region


#Region "Description: Gets whether snapshot is ready"
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return _IsReady
            End Get
        End Property
#End Region


#Region "Description: Gets whether snapshot has content"
        Friend ReadOnly Property HasContent As Boolean
            Get
                Return _row IsNot Nothing AndAlso _row.HasContent
            End Get
        End Property
#End Region


#Region "Description: Compares snapshot revisions"
        ''' <summary>
        ''' A match needs a ready snapshot and both revisions equal after the same clamping the
        ''' constructor applies. For example, a snapshot built for (4, 7) matches (4, 7) but not (4,
        ''' 8), and one built for (-1, 0) matches (0, 0).
        ''' </summary>
        Friend Function Matches(ByVal projectionRevision As Long, ByVal summaryRevision As Long) As Boolean
            Return IsReady AndAlso
                   Me.ProjectionRevision = Math.Max(0L, projectionRevision) AndAlso
                   Me.SummaryRevision = Math.Max(0L, summaryRevision)
        End Function
#End Region


    End Class


    ''' <summary>
    ''' Stateless rules for whether a summary should be computed for a view, plus helpers for the
    ''' text shown when a large view is skipped or forced. The reason codes are the strings carried
    ''' in a decision's ReasonCode.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridSummaryPreparationPolicy
        Friend Const NoViewReasonCode As String = "NoView"
        Friend Const DisabledReasonCode As String = "Disabled"
        Friend Const EmptyViewReasonCode As String = "EmptyView"
        Friend Const ExplicitAlwaysReasonCode As String = "ExplicitAlways"
        Friend Const AutomaticWithinLimitReasonCode As String = "AutomaticWithinLimit"
        Friend Const AutomaticLargeDataSkippedReasonCode As String = "AutomaticLargeDataSkipped"
        Friend Const ExplicitAlwaysLargeDataPressureReasonCode As String = "ExplicitAlwaysLargeDataPressure"
        ''' <summary>
        ''' Text placed in the diagnostic row when Automatic mode skips a view that is over the row
        ''' limit.
        ''' </summary>
        Friend Const AutomaticLargeDataDiagnosticText As String = "Summary skipped by Automatic large-data policy. Set SummaryFooterMode=Always or raise SummaryAutoPreparationRowLimit intentionally."
        ''' <summary>
        ''' Base text of the warning built by CreateExplicitAlwaysLargeDataPerformanceMessage.
        ''' Evaluate itself never returns the matching pressure reason code.
        ''' </summary>
        Friend Const ExplicitAlwaysLargeDataPerformanceText As String = "SummaryFooterMode=Always performs full visible-row aggregation; use only after explicit large-data performance review."

#Region "Description: Prevents policy instantiation"
        Private Sub New()
        End Sub
#End Region


#Region "Description: Evaluates summary preparation"
        ''' <summary>
        ''' Returns ShouldPrepare, AutomaticPreparationSkipped and a reason code. Only Automatic
        ''' mode with more rows than the limit sets the skipped flag. Always prepares regardless of
        ''' size, and Disabled or a null view prepares nothing.
        ''' </summary>
        Friend Shared Function Evaluate(
            ByVal view As DRAVOLIODataView,
            ByVal summaryFooterMode As DRAVOLIODataGridSummaryFooterMode,
            ByVal automaticSourceRowLimit As Integer) As DRAVOLIODataGridSummaryPreparationDecision

            ' A negative limit becomes 0, so under Automatic any view with rows and columns
            ' exceeds it and is skipped.
            Dim limit = Math.Max(0, automaticSourceRowLimit)

            If view Is Nothing Then
                Return New DRAVOLIODataGridSummaryPreparationDecision(False, False, NoViewReasonCode)
            End If

            Select Case summaryFooterMode
                Case DRAVOLIODataGridSummaryFooterMode.Disabled
                    Return New DRAVOLIODataGridSummaryPreparationDecision(False, False, DisabledReasonCode)
                Case DRAVOLIODataGridSummaryFooterMode.Always
                    ' An empty view still returns ShouldPrepare True, and the calculator then
                    ' yields the empty row without scanning.
                    If view.Rows.Count = 0 OrElse view.Columns.Count = 0 Then
                        Return New DRAVOLIODataGridSummaryPreparationDecision(True, False, EmptyViewReasonCode)
                    End If

                    Return New DRAVOLIODataGridSummaryPreparationDecision(True, False, ExplicitAlwaysReasonCode)
                Case DRAVOLIODataGridSummaryFooterMode.Automatic
                    If view.Rows.Count = 0 OrElse view.Columns.Count = 0 Then
                        Return New DRAVOLIODataGridSummaryPreparationDecision(True, False, EmptyViewReasonCode)
                    End If

                    ' The limit is inclusive. With a limit of 5000, a view of 5000 rows is
                    ' prepared, while 5001 rows are skipped with AutomaticPreparationSkipped True.
                    If view.Rows.Count <= limit Then
                        Return New DRAVOLIODataGridSummaryPreparationDecision(True, False, AutomaticWithinLimitReasonCode)
                    End If

                    Return New DRAVOLIODataGridSummaryPreparationDecision(False, True, AutomaticLargeDataSkippedReasonCode)
            End Select

            ' Reached only for a footer mode value other than the three handled cases, and such a
            ' value then follows the Automatic rules.
            If view.Rows.Count = 0 OrElse view.Columns.Count = 0 Then
                Return New DRAVOLIODataGridSummaryPreparationDecision(True, False, EmptyViewReasonCode)
            End If

            If view.Rows.Count <= limit Then
                Return New DRAVOLIODataGridSummaryPreparationDecision(True, False, AutomaticWithinLimitReasonCode)
            End If

            Return New DRAVOLIODataGridSummaryPreparationDecision(False, True, AutomaticLargeDataSkippedReasonCode)
        End Function
#End Region


#Region "Description: Builds explicit large-data warning message"
        ''' <summary>
        ''' Builds text ending in " Reason=ExplicitAlwaysLargeDataPressure; VisibleRows=120000." The
        ''' invariant culture means the count has no group separators, and a null view reports 0.
        ''' </summary>
        Friend Shared Function CreateExplicitAlwaysLargeDataPerformanceMessage(ByVal view As DRAVOLIODataView) As String
            Dim visibleRowCount = If(view Is Nothing, 0, view.VisibleRowCount)
            Return ExplicitAlwaysLargeDataPerformanceText &
               " Reason=" & ExplicitAlwaysLargeDataPressureReasonCode &
               "; VisibleRows=" & visibleRowCount.ToString(System.Globalization.CultureInfo.InvariantCulture) & "."
        End Function
#End Region


#Region "Description: Builds visual diagnostic summary row"
        ''' <summary>
        ''' Produces a row whose only cell, in the first visible column, holds the skip explanation,
        ''' so the footer shows why no totals appear. A missing view, a missing or empty column
        ''' list, or no visible column yields the empty row.
        ''' </summary>
        Friend Shared Function CreateAutomaticLargeDataDiagnosticRow(ByVal view As DRAVOLIODataView, ByVal reasonCode As String) As DRAVOLIODataGridSummaryRow
            If view Is Nothing OrElse view.Columns Is Nothing OrElse view.Columns.Count = 0 Then
                Return DRAVOLIODataGridSummaryRow.Empty
            End If

            Dim firstVisibleColumnIndex = ResolveFirstVisibleColumnIndex(view)
            If firstVisibleColumnIndex < 0 Then
                Return DRAVOLIODataGridSummaryRow.Empty
            End If

            Dim firstVisibleColumn = view.Columns(firstVisibleColumnIndex)
            If firstVisibleColumn Is Nothing Then
                Return DRAVOLIODataGridSummaryRow.Empty
            End If

            Dim message = AutomaticLargeDataDiagnosticText
            ' A null or blank reason adds nothing to the message. A reason of
            ' "AutomaticLargeDataSkipped" appends " Reason=AutomaticLargeDataSkipped.".
            Dim normalizedReasonCode = If(reasonCode, String.Empty).Trim()
            If normalizedReasonCode.Length > 0 Then
                message &= " Reason=" & normalizedReasonCode & "."
            End If

            ' The array spans every column, visible or not, so each cell position equals its
            ' column index. All slots except the message cell stay Nothing.
            Dim cells(0 To view.Columns.Count - 1) As DRAVOLIODataGridSummaryCell
            cells(firstVisibleColumnIndex) = New DRAVOLIODataGridSummaryCell(
                firstVisibleColumnIndex,
                firstVisibleColumn.Key,
                message,
                True,
                False)

            Dim row As New DRAVOLIODataGridSummaryRow(cells, view.VisibleRowCount)
            ' Falls back to Empty when the row reports no content, so callers see a single form
            ' for "nothing to show".
            If Not row.HasContent Then
                Return DRAVOLIODataGridSummaryRow.Empty
            End If

            Return row
        End Function
#End Region

#Region "Description: Resolves first visible column"
        ''' <summary>
        ''' Returns the lowest index whose column is non-null and visible, or -1 when there is none.
        ''' </summary>
        Private Shared Function ResolveFirstVisibleColumnIndex(ByVal view As DRAVOLIODataView) As Integer
            If view Is Nothing OrElse view.Columns Is Nothing Then Return -1
            For index = 0 To view.Columns.Count - 1
                Dim column = view.Columns(index)
                If column IsNot Nothing AndAlso column.IsVisible Then Return index
            Next

            Return -1
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Result of Evaluate. The reason code is trimmed, and a null code is stored as an empty
    ''' string.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridSummaryPreparationDecision
        Private _ShouldPrepare As Boolean
        Private _AutomaticPreparationSkipped As Boolean
        Private _ReasonCode As String
        Friend Sub New(ByVal shouldPrepare As Boolean, ByVal automaticPreparationSkipped As Boolean, ByVal reasonCode As String)
            _ShouldPrepare = shouldPrepare
            _AutomaticPreparationSkipped = automaticPreparationSkipped
            _ReasonCode = If(reasonCode, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property ShouldPrepare As Boolean
            Get
                Return _ShouldPrepare
            End Get
        End Property

        Friend ReadOnly Property AutomaticPreparationSkipped As Boolean
            Get
                Return _AutomaticPreparationSkipped
            End Get
        End Property

        Friend ReadOnly Property ReasonCode As String
            Get
                Return _ReasonCode
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds one snapshot and a dirty flag. A new cache starts dirty, so nothing is served before
    ''' the first PrepareSnapshot. Each lookup records a hit or a miss with the performance system
    ''' under the DataGridSummary kind.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridSummaryCache
        Private _snapshot As DRAVOLIODataGridSummarySnapshot
        Private _isDirty As Boolean

        Public Sub New()
            _snapshot = DRAVOLIODataGridSummarySnapshot.Empty
            _isDirty = True
        End Sub


        Friend ReadOnly Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
        End Property


        ''' <summary>
        ''' Only sets the dirty flag. The stored snapshot is kept, but it won't be returned again
        ''' until PrepareSnapshot recalculates.
        ''' </summary>
        Friend Sub Invalidate()
            _isDirty = True
            Performance.DRAVOLIOPerformanceSystem.RecordCacheInvalidated(Performance.DRAVOLIOPerformanceCacheKind.DataGridSummary)
        End Sub

        ''' <summary>
        ''' Read-only lookup that returns the stored snapshot only when the cache is clean and both
        ''' revisions match. Otherwise it returns Empty, and it never triggers a calculation.
        ''' Callers check IsReady to tell a miss from a result.
        ''' </summary>
        Friend Function ReadSnapshot(ByVal projectionRevision As Long, ByVal summaryRevision As Long) As DRAVOLIODataGridSummarySnapshot
            If _snapshot Is Nothing Then
                Performance.DRAVOLIOPerformanceSystem.RecordCacheMiss(Performance.DRAVOLIOPerformanceCacheKind.DataGridSummary)
                Return DRAVOLIODataGridSummarySnapshot.Empty
            End If

            If _isDirty Then
                Performance.DRAVOLIOPerformanceSystem.RecordCacheMiss(Performance.DRAVOLIOPerformanceCacheKind.DataGridSummary)
                Return DRAVOLIODataGridSummarySnapshot.Empty
            End If

            If Not _snapshot.Matches(projectionRevision, summaryRevision) Then
                Performance.DRAVOLIOPerformanceSystem.RecordCacheMiss(Performance.DRAVOLIOPerformanceCacheKind.DataGridSummary)
                Return DRAVOLIODataGridSummarySnapshot.Empty
            End If

            Performance.DRAVOLIOPerformanceSystem.RecordCacheHit(Performance.DRAVOLIOPerformanceCacheKind.DataGridSummary)
            Return _snapshot
        End Function

        Friend Function PrepareSnapshot(ByVal view As DRAVOLIODataView, ByVal projectionRevision As Long, ByVal summaryRevision As Long) As DRAVOLIODataGridSummarySnapshot
            ' A null view stores Empty and clears the dirty flag without recording a hit or a
            ' miss. Since Empty isn't ready, later reads still miss until a real view is prepared.
            If view Is Nothing Then
                _snapshot = DRAVOLIODataGridSummarySnapshot.Empty
                _isDirty = False
                Return _snapshot
            End If

            ' Reuse needs both a clean cache and matching revisions, so after Invalidate the same
            ' revisions still force a recalculation.
            If Not _isDirty AndAlso
               _snapshot IsNot Nothing AndAlso
               _snapshot.Matches(projectionRevision, summaryRevision) Then
                Performance.DRAVOLIOPerformanceSystem.RecordCacheHit(Performance.DRAVOLIOPerformanceCacheKind.DataGridSummary)
                Return _snapshot
            End If

            Performance.DRAVOLIOPerformanceSystem.RecordCacheMiss(Performance.DRAVOLIOPerformanceCacheKind.DataGridSummary)
            Dim row = DRAVOLIODataGridSummaryCalculator.Calculate(view)
            ' The snapshot is stamped ready with the caller's revisions. A later ReadSnapshot with
            ' those revisions therefore hits even if the calculated row is empty.
            _snapshot = New DRAVOLIODataGridSummarySnapshot(row, projectionRevision, summaryRevision, True)
            _isDirty = False
            Return _snapshot
        End Function
    End Class

End Namespace
