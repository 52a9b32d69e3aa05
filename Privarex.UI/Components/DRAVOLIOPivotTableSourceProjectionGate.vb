' Checks pivot projection from a four-record source under Sum: cells, totals, drilldown and
' export. It then checks that a record added to the bound source shows up without binding again.
' Next it projects the same source with the Count, Average, Minimum and Maximum aggregates, and
' finally checks that editing a cell by hand drops the source link. The order matters: the added
' record is present for every later pivot, and the manual edit comes last because it detaches the
' main pivot. Any mismatch or exception returns False.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components
    ''' <summary>
    ''' The private constructor keeps this gate static-only. Passes is its only entry point.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPivotTableSourceProjectionGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                ' All three policy paths must be present before any data is built.
                If Not DRAVOLIOPivotTablePolicy.HasPivotSourceProjectionPath() Then Return False
                If Not DRAVOLIOPivotTablePolicy.HasAggregationEnginePath() Then Return False
                If Not DRAVOLIOPivotTablePolicy.HasDrilldownSnapshotPath() Then Return False

                ' The data is North/Q1 twice (10 and 5), North/Q2 20 and South/Q1 7. That gives a
                ' 2 × 2 grid in which South/Q2 has no record.
                Dim sourceRecords As New List(Of Object) From {
                    DRAVOLIOPivotSourceRecord.Create("North", "Q1", 10D, "row", "column", "value"),
                    DRAVOLIOPivotSourceRecord.Create("North", "Q1", 5D, "row", "column", "value"),
                    DRAVOLIOPivotSourceRecord.Create("North", "Q2", 20D, "row", "column", "value"),
                    DRAVOLIOPivotSourceRecord.Create("South", "Q1", 7D, "row", "column", "value")
                }
                Dim source As DRAVOLIOListItemsSource = DRAVOLIOListItemsSource.FromEnumerable(sourceRecords, AddressOf ResolveProbeKey)
                Dim definition As DRAVOLIOPivotSourceDefinition = DRAVOLIOPivotSourceDefinition.Create("row", "column", "value", DRAVOLIOPivotAggregateKind.Sum)
                Dim pivot As DRAVOLIOPivotTable = DRAVOLIOPivotTable.Create("Pivot source gate")

                pivot.SetPivotSource(source, definition, "DRAVOLIOPivotTableSourceProjectionGate")
                If Not pivot.HasPivotSource Then Return False
                If pivot.RowCount <> 2 Then Return False
                If pivot.ColumnCount <> 2 Then Return False
                ' The North/Q1 cell is 15 and the North row total is 35. The Q1 column total is 22
                ' and the grand total is 10 + 5 + 20 + 7 = 42.
                If pivot.GetCellValue("North", "Q1") <> 15D Then Return False
                If pivot.GetRowTotal("North") <> 35D Then Return False
                If pivot.GetColumnTotal("Q1") <> 22D Then Return False
                If pivot.GrandTotal <> 42D Then Return False
                If pivot.GetCellDrilldown("North", "Q1").Count <> 2 Then Return False

                Dim exportSnapshot As DRAVOLIOPivotExportSnapshot = pivot.CreatePivotExportSnapshot()
                If exportSnapshot.Rows.Count <> 2 Then Return False
                If exportSnapshot.Columns.Count <> 2 Then Return False
                ' Only three row and column pairs have records, so a count of 4 requires the
                ' export to cover the full 2 × 2 grid, including the empty South/Q2 cell.
                If exportSnapshot.Cells.Count <> 4 Then Return False
                If exportSnapshot.GrandTotal <> 42D Then Return False

                ' The record is added to the source, not the pivot, and SetPivotSource is not
                ' called again. The pivot must therefore follow the source revision on its own:
                ' South/Q2 becomes 3 and the grand total 42 + 3 = 45.
                source.Add(DRAVOLIOPivotSourceRecord.Create("South", "Q2", 3D, "row", "column", "value"))
                If pivot.PivotSourceRevision <> source.Revision Then Return False
                If pivot.GetCellValue("South", "Q2") <> 3D Then Return False
                If pivot.GrandTotal <> 45D Then Return False

                Dim countPivot As DRAVOLIOPivotTable = DRAVOLIOPivotTable.Create("Count gate")
                ' Count ignores the value field, so an empty field name is passed. North/Q1 has
                ' two records, so the result is 2.
                countPivot.SetPivotSource(source, DRAVOLIOPivotSourceDefinition.Create("row", "column", String.Empty, DRAVOLIOPivotAggregateKind.Count), "Count projection")
                If countPivot.GetCellValue("North", "Q1") <> 2D Then Return False

                Dim averagePivot As DRAVOLIOPivotTable = DRAVOLIOPivotTable.Create("Average gate")
                ' These pivots share the now five-record source, but the added South/Q2 record
                ' does not touch North/Q1. The average is (10 + 5) / 2 = 7.5, the minimum is 5 and
                ' the maximum is 10.
                averagePivot.SetPivotSource(source, DRAVOLIOPivotSourceDefinition.Create("row", "column", "value", DRAVOLIOPivotAggregateKind.Average), "Average projection")
                If averagePivot.GetCellValue("North", "Q1") <> 7.5D Then Return False

                Dim minimumPivot As DRAVOLIOPivotTable = DRAVOLIOPivotTable.Create("Minimum gate")
                minimumPivot.SetPivotSource(source, DRAVOLIOPivotSourceDefinition.Create("row", "column", "value", DRAVOLIOPivotAggregateKind.Minimum), "Minimum projection")
                If minimumPivot.GetCellValue("North", "Q1") <> 5D Then Return False

                Dim maximumPivot As DRAVOLIOPivotTable = DRAVOLIOPivotTable.Create("Maximum gate")
                maximumPivot.SetPivotSource(source, DRAVOLIOPivotSourceDefinition.Create("row", "column", "value", DRAVOLIOPivotAggregateKind.Maximum), "Maximum projection")
                If maximumPivot.GetCellValue("North", "Q1") <> 10D Then Return False

                ' A manual cell edit is expected to detach the projection, so afterwards there is
                ' no source link and no drilldown records.
                pivot.SetCellValue("North", "Q1", 100D)
                If pivot.HasPivotSource Then Return False
                If pivot.GetCellDrilldown("North", "Q1").Count <> 0 Then Return False

                Return True
            Catch ex As Exception
                ' The exception is recorded for diagnostics only and becomes a failed gate instead
                ' of propagating.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOPivotTableSourceProjectionGate", "Passes", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\PivotTable\Governance\DRAVOLIOPivotTableSourceProjectionGate.vb", 78)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The value part of the key tells apart the two North/Q1 records, "North:Q1:10" and
        ''' "North:Q1:5". Items that are not source records get an empty key.
        ''' </summary>
        Private Shared Function ResolveProbeKey(item As Object) As String
            Dim record As DRAVOLIOPivotSourceRecord = TryCast(item, DRAVOLIOPivotSourceRecord)
            If record Is Nothing Then Return String.Empty

            Dim rowKey As Object = Nothing
            Dim columnKey As Object = Nothing
            Dim itemKey As Object = Nothing
            record.TryGetField("row", rowKey)
            record.TryGetField("column", columnKey)
            record.TryGetField("value", itemKey)

            Return Convert.ToString(rowKey, CultureInfo.InvariantCulture) & ":" & Convert.ToString(columnKey, CultureInfo.InvariantCulture) & ":" & Convert.ToString(itemKey, CultureInfo.InvariantCulture)
        End Function

    End Class
End Namespace
