' Runs five probes over the data grid and data view and returns True only if every one passes.
' Passes chains them with AndAlso, so it stops at the first failure, and RunProbe turns any
' exception from a probe into False. The probes cover the surface-material scope's weak holding,
' where the gateway's reset method is visible, re-entrant SelectionChanged and CellValueChanged
' handlers, and whether a 100,000-row view can filter and sort without preparing summaries until a
' snapshot is requested. Each probe builds its own grid or view, so none depends on another's
' state.
Imports System.Globalization
Imports Privarex.UI.Application
Imports Privarex.UI.Components

Namespace Quality
    Friend NotInheritable Class DRAVOLIODataGridDataViewResidualReviewGate
        ''' <summary>
        ''' 100,000 rows spread over 100 group keys by index Mod 100 give 1,000 rows per group,
        ''' which is the count the G042 filter must produce; the same 1,000 is also the modulus for
        ''' Amount.
        ''' </summary>
        Private Const LargeRowCount As Integer = 100000
        Private Const FilterGroupCount As Integer = 100
        Private Const ExpectedFilteredRows As Integer = 1000

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Return RunProbe(AddressOf ProbeSurfaceMaterialScopeLifecycleUsesWeakPruning) _
                AndAlso RunProbe(AddressOf ProbeRuntimeSwitchResetIsNotPublicApi) _
                AndAlso RunProbe(AddressOf ProbeSelectionChangedReentrancyIsGuarded) _
                AndAlso RunProbe(AddressOf ProbeCellValueChangedReentrancyIsGuarded) _
                AndAlso RunProbe(AddressOf ProbeDataView100kFilterSortSummaryPressure)
        End Function

        Private Shared Function RunProbe(probe As Func(Of Boolean)) As Boolean
            Try
                Return probe.Invoke()
            Catch ex As Exception
                ' The exception goes to the diagnostic silencer along with this class and method
                ' name, and the probe counts as failed instead of propagating.
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIODataGridDataViewResidualReviewGate), NameOf(RunProbe), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIODataGridDataViewResidualReviewGate.vb", 40)
                Return False
            End Try
        End Function

        Private Shared Function ProbeSurfaceMaterialScopeLifecycleUsesWeakPruning() As Boolean
            Return DRAVOLIOApplicationSurfaceMaterialScopeLifecycleGate.Passes()
        End Function

        ''' <summary>
        ''' Passes only when ResetRuntimeSwitch exists as a Shared non-public method and not as a
        ''' Shared public one; a gateway without the method at all also fails.
        ''' </summary>
        Private Shared Function ProbeRuntimeSwitchResetIsNotPublicApi() As Boolean
            Dim gatewayType As Type = GetType(DRAVOLIOApplicationSurfaceMaterialGateway)
            If gatewayType.GetMethod("ResetRuntimeSwitch", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.[Public]) IsNot Nothing Then
                Return False
            End If

            Return gatewayType.GetMethod("ResetRuntimeSwitch", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.NonPublic) IsNot Nothing
        End Function

        Private Shared Function ProbeSelectionChangedReentrancyIsGuarded() As Boolean
            Dim grid As New DRAVOLIODataGrid()
            grid.AddColumn("Id", "Id").ValueTypeCode = TypeCode.Int32
            grid.AddRow(0)
            grid.AddRow(1)

            Dim selectionChangedCount = 0
            ' The handler changes the selection again while the first event is still running,
            ' which is the re-entrant case under test.
            AddHandler grid.SelectionChanged, Sub(sender, e)
                                                 selectionChangedCount += 1
                                                 If selectionChangedCount = 1 Then
                                                     grid.SelectedRowIndex = 1
                                                 End If
                                             End Sub

            grid.SelectedRowIndex = 0

            ' Expected outcome: the nested change is applied, so row 1 ends up selected, but it
            ' raises no second event, and the grid records a re-entrancy diagnostic.
            Return selectionChangedCount = 1 _
                AndAlso grid.SelectedRowIndex = 1 _
                AndAlso grid.HasSelectionChangedReentrancyDiagnostic
        End Function

        Private Shared Function ProbeCellValueChangedReentrancyIsGuarded() As Boolean
            Dim grid As New DRAVOLIODataGrid()
            grid.AddColumn("Amount", "Amount").ValueTypeCode = TypeCode.Int32
            grid.AddRow(0)

            Dim cellChangedCount = 0
            AddHandler grid.CellValueChanged, Sub(sender, e)
                                                  cellChangedCount += 1
                                                  ' Inside the first notification the handler opens a
                                                  ' second edit on the same cell and commits 2.
                                                  If cellChangedCount = 1 AndAlso grid.BeginCellEdit(0, 0) Then
                                                      grid.CommitCellEdit(2)
                                                  End If
                                              End Sub

            If Not grid.BeginCellEdit(0, 0) Then
                Return False
            End If

            If Not grid.CommitCellEdit(1) Then
                Return False
            End If

            ' Object.Equals against a boxed Integer 2 also requires the stored value to be an
            ' Int32, which matches the column's ValueTypeCode.
            Dim finalValue = grid.DataView.GetVisibleRow(0).GetValue("Amount")
            ' Passing means the nested commit wins (2 over 1), the event fired only once, and the
            ' diagnostic flag is set.
            Return cellChangedCount = 1 _
                AndAlso Object.Equals(finalValue, 2) _
                AndAlso grid.HasCellValueChangedReentrancyDiagnostic
        End Function

        Private Shared Function ProbeDataView100kFilterSortSummaryPressure() As Boolean
            Dim view = CreateLargeDataView()
            ' The baseline is taken after the rows are loaded. Counting, filtering and sorting
            ' must each leave the preparation counter unchanged.
            Dim preparationBaseline = view.SummaryPreparationCount
            If view.VisibleRowCount <> LargeRowCount Then
                Return False
            End If

            If view.SummaryPreparationCount <> preparationBaseline Then
                Return False
            End If

            ' Keys run from G000 to G099, so only G042 contains this text, and the filter keeps
            ' 1,000 rows: Ids 42, 142, ..., 99942.
            view.SetFilterText("GroupKey=G042")
            If view.VisibleRowCount <> ExpectedFilteredRows Then
                Return False
            End If

            If view.SummaryPreparationCount <> preparationBaseline Then
                Return False
            End If

            view.SortByColumn("Id", DRAVOLIODataGridSortDirection.Ascending)
            If view.VisibleRowCount <> ExpectedFilteredRows Then
                Return False
            End If

            If view.SummaryPreparationCount <> preparationBaseline Then
                Return False
            End If

            Dim firstVisibleRow = view.GetVisibleRow(0)
            ' After an ascending Id sort, the smallest of those Ids, 42, must come first.
            If firstVisibleRow Is Nothing OrElse Not Object.Equals(firstVisibleRow.GetValue("Id"), 42) Then
                Return False
            End If

            ' Requesting a snapshot is the step that must prepare summaries, so the counter has to
            ' rise above the baseline here and the snapshot row must report the 1,000 filtered
            ' rows.
            Dim snapshot = view.PrepareVisibleSummarySnapshot()
            If snapshot Is Nothing OrElse Not snapshot.IsReady OrElse snapshot.Row Is Nothing Then
                Return False
            End If

            If view.SummaryPreparationCount <= preparationBaseline Then
                Return False
            End If

            If snapshot.Row.VisibleRowCount <> ExpectedFilteredRows OrElse Not snapshot.Row.HasContent Then
                Return False
            End If

            ' An empty filter text must restore all 100,000 rows after the sort is cleared, and a
            ' fresh snapshot must then cover all of them.
            view.ClearSort()
            view.SetFilterText(String.Empty)
            If view.VisibleRowCount <> LargeRowCount Then
                Return False
            End If

            Dim clearedSnapshot = view.PrepareVisibleSummarySnapshot()
            Return clearedSnapshot IsNot Nothing _
                AndAlso clearedSnapshot.IsReady _
                AndAlso clearedSnapshot.Row IsNot Nothing _
                AndAlso clearedSnapshot.Row.VisibleRowCount = LargeRowCount _
                AndAlso clearedSnapshot.Row.HasContent
        End Function

        Private Shared Function CreateLargeDataView() As DRAVOLIODataView
            Dim view As New DRAVOLIODataView()
            view.AddColumn("Id", "Id").ValueTypeCode = TypeCode.Int32
            view.AddColumn("GroupKey", "Group").ValueTypeCode = TypeCode.[String]
            view.AddColumn("Amount", "Amount").ValueTypeCode = TypeCode.Decimal
            view.AddColumn("Flag", "Flag").ValueTypeCode = TypeCode.Boolean

            ' Capacity is preset to the row count so the list is not regrown while the rows are
            ' built.
            Dim values As New List(Of Object())(LargeRowCount)
            For index = 0 To LargeRowCount - 1
                Dim groupNumber = index Mod FilterGroupCount
                ' Example for index 1234: Id 1234, GroupKey G034, Amount 234, Flag True.
                values.Add(New Object() {
                    index,
                    "G" & groupNumber.ToString("000", CultureInfo.InvariantCulture),
                    CDec(index Mod ExpectedFilteredRows),
                    (index Mod 2) = 0
                })
            Next

            view.AddRows(values)
            Return view
        End Function
    End Class
End Namespace
