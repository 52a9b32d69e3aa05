' Checks that two-level group paths flatten into display labels, and that those labels work as
' plain row and column keys in a summed pivot. It also covers aggregation, drilldown, selection
' and export. The checks run in sequence and return False on the first mismatch. Any exception is
' sent to the diagnostic silencer and also counts as a failure, so Passes never throws. The pivot
' only ever sees the flattened label strings, so the expected totals are worked out per label.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components
    ''' <summary>
    ''' The type is used only through its Shared Passes method, and the private constructor below
    ''' stops instances from being created.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPivotTableMultiLevelGroupingGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                If Not DRAVOLIOPivotTablePolicy.HasMultiLevelGroupingPolicyPath() Then Return False

                ' Each path has two levels, and the label checks below expect them joined with " /
                ' ", for example "EMEA / Retail".
                Dim emeaRetailPath As DRAVOLIOPivotGroupPath = DRAVOLIOPivotGroupPath.Create("EMEA", "Retail")
                Dim emeaWholesalePath As DRAVOLIOPivotGroupPath = DRAVOLIOPivotGroupPath.Create("EMEA", "Wholesale")
                Dim firstQuarterPath As DRAVOLIOPivotGroupPath = DRAVOLIOPivotGroupPath.Create("2026", "Q1")
                Dim secondQuarterPath As DRAVOLIOPivotGroupPath = DRAVOLIOPivotGroupPath.Create("2026", "Q2")

                If emeaRetailPath.Depth <> 2 OrElse firstQuarterPath.Depth <> 2 Then Return False
                If Not String.Equals(emeaRetailPath.DisplayLabel, "EMEA / Retail", StringComparison.Ordinal) Then Return False
                If Not String.Equals(firstQuarterPath.DisplayLabel, "2026 / Q1", StringComparison.Ordinal) Then Return False

                ' The records use the flattened labels as keys, which gives 2 row groups (Retail,
                ' Wholesale) and 2 column groups (Q1, Q2). EMEA / Retail with Q1 appears twice,
                ' with values 10 and 5.
                Dim sourceRecords As New List(Of Object) From {
                    DRAVOLIOPivotSourceRecord.Create(emeaRetailPath.DisplayLabel, firstQuarterPath.DisplayLabel, 10D, "rowGroup", "columnGroup", "value"),
                    DRAVOLIOPivotSourceRecord.Create(emeaRetailPath.DisplayLabel, firstQuarterPath.DisplayLabel, 5D, "rowGroup", "columnGroup", "value"),
                    DRAVOLIOPivotSourceRecord.Create(emeaRetailPath.DisplayLabel, secondQuarterPath.DisplayLabel, 20D, "rowGroup", "columnGroup", "value"),
                    DRAVOLIOPivotSourceRecord.Create(emeaWholesalePath.DisplayLabel, firstQuarterPath.DisplayLabel, 7D, "rowGroup", "columnGroup", "value")
                }
                Dim source As DRAVOLIOListItemsSource = DRAVOLIOListItemsSource.FromEnumerable(sourceRecords, AddressOf ResolveProbeKey)
                Dim definition As DRAVOLIOPivotSourceDefinition = DRAVOLIOPivotSourceDefinition.Create("rowGroup", "columnGroup", "value", DRAVOLIOPivotAggregateKind.Sum)
                Dim pivot As DRAVOLIOPivotTable = DRAVOLIOPivotTable.Create("Multi-level grouping gate")

                pivot.SetPivotSource(source, definition, "DRAVOLIOPivotTableMultiLevelGroupingGate")
                If Not pivot.HasPivotSource Then Return False
                If pivot.RowCount <> 2 OrElse pivot.ColumnCount <> 2 Then Return False
                ' The cell sum is 10 + 5 = 15, the EMEA / Retail row total is 10 + 5 + 20 = 35,
                ' and the Q1 column total is 10 + 5 + 7 = 22.
                If pivot.GetCellValue(emeaRetailPath.DisplayLabel, firstQuarterPath.DisplayLabel) <> 15D Then Return False
                If pivot.GetRowTotal(emeaRetailPath.DisplayLabel) <> 35D Then Return False
                If pivot.GetColumnTotal(firstQuarterPath.DisplayLabel) <> 22D Then Return False
                ' Drilldown must return the two source records behind the 15 cell.
                If pivot.GetCellDrilldown(emeaRetailPath.DisplayLabel, firstQuarterPath.DisplayLabel).Count <> 2 Then Return False
                ' The cell must be selected first, because GetSelectedCellDrilldown reads the
                ' current selection and is expected to give the same two records.
                If Not pivot.SelectCell(emeaRetailPath.DisplayLabel, firstQuarterPath.DisplayLabel) Then Return False
                If pivot.GetSelectedCellDrilldown().Count <> 2 Then Return False

                Dim snapshot As DRAVOLIOPivotExportSnapshot = pivot.CreatePivotExportSnapshot()
                ' The export must keep the flattened labels as its row and column headers.
                If snapshot.Rows.Count <> 2 OrElse snapshot.Columns.Count <> 2 Then Return False
                If Not ContainsText(snapshot.Rows, emeaRetailPath.DisplayLabel) Then Return False
                If Not ContainsText(snapshot.Columns, secondQuarterPath.DisplayLabel) Then Return False

                Return True
            Catch ex As Exception
                ' The exception is only reported for diagnostics, and the gate treats it as a
                ' failed check.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOPivotTableMultiLevelGroupingGate", "Passes", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\PivotTable\Governance\DRAVOLIOPivotTableMultiLevelGroupingGate.vb", 60)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A Nothing list counts as not found. The match is exact, ordinal and case-sensitive, so
        ''' labels must match character for character, separator included.
        ''' </summary>
        Private Shared Function ContainsText(values As IReadOnlyList(Of String), expected As String) As Boolean
            If values Is Nothing Then Return False

            For Each value As String In values
                If String.Equals(value, expected, StringComparison.Ordinal) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Adding the value to the key keeps the two EMEA / Retail, 2026 / Q1 records apart: their
        ''' keys end in ":10" and ":5".
        ''' </summary>
        Private Shared Function ResolveProbeKey(item As Object) As String
            Dim record As DRAVOLIOPivotSourceRecord = TryCast(item, DRAVOLIOPivotSourceRecord)
            If record Is Nothing Then Return String.Empty

            Dim rowGroup As Object = Nothing
            Dim columnGroup As Object = Nothing
            Dim itemKey As Object = Nothing
            record.TryGetField("rowGroup", rowGroup)
            record.TryGetField("columnGroup", columnGroup)
            record.TryGetField("value", itemKey)

            Return Convert.ToString(rowGroup, CultureInfo.InvariantCulture) & ":" & Convert.ToString(columnGroup, CultureInfo.InvariantCulture) & ":" & Convert.ToString(itemKey, CultureInfo.InvariantCulture)
        End Function

    End Class
End Namespace
