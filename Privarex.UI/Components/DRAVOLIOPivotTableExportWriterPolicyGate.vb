' Runs a self-check of the pivot table's delimited export: it fails at once if the policy reports
' no export writer path, otherwise builds a two-by-two sample table, exports one snapshot with
' default options and again with semicolon options, and checks the text for expected totals and
' quoting. Any exception goes to a diagnostic-only silencer and yields False, so callers see only
' pass or fail.
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components

    ''' <summary>
    ''' Validates the export writer registry policy path.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPivotTableExportWriterPolicyGate

        ''' <summary>
        ''' The private constructor blocks instantiation, so the class is used only through its
        ''' shared function.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Validates built-in delimited writer output through the policy path.
        ''' </summary>
        Friend Shared Function Passes() As Boolean

            Try

                If Not DRAVOLIOPivotTablePolicy.HasExportWriterPolicyPath() Then Return False

                Dim map As DRAVOLIOPivotTable =
                    DRAVOLIOPivotTable.Create("Export writer gate")

                map.AddColumn("Q1", "Q1")
                map.AddColumn("Q2", "Q2")
                map.AddRow("North", "North")
                ' The comma in this row label tests quoting when comma is the delimiter.
                map.AddRow("South, East", "South, East")
                map.SetCellValue("North", "Q1", 10D)
                map.SetCellValue("North", "Q2", 20D)
                map.SetCellValue("South, East", "Q1", 5D)
                map.SetCellValue("South, East", "Q2", 15D)

                Dim snapshot As DRAVOLIOPivotExportSnapshot =
                    map.CreatePivotExportSnapshot()
                Dim text As String =
                    DRAVOLIOPivotDelimitedExportWriter.CreateDelimitedText(
                        snapshot,
                        DRAVOLIOPivotDelimitedExportOptions.CreateDefault())

                If String.IsNullOrWhiteSpace(text) Then Return False
                If Not text.Contains("Row Total") Then Return False
                If Not text.Contains("Column Total") Then Return False
                ' The row total is 10 + 20 = 30.
                If Not text.Contains("North,10,20,30") Then Return False
                ' The default output must wrap this label in quotes because it contains the comma
                ' delimiter.
                If Not text.Contains("""South, East"",5,15,20") Then Return False
                ' The column totals are Q1 10 + 5 = 15 and Q2 20 + 15 = 35, with a grand total of
                ' 50.
                If Not text.Contains("Column Total,15,35,50") Then Return False

                Dim custom As String =
                    DRAVOLIOPivotDelimitedExportWriter.CreateDelimitedText(
                        snapshot,
                        New DRAVOLIOPivotDelimitedExportOptions(";"c, True, True))

                If Not custom.Contains("North;10;20;30") Then Return False
                ' With ';' as the delimiter the label holds no delimiter, so the quoted form must
                ' not appear.
                If custom.Contains("""South, East""") Then Return False

                Return True

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    NameOf(DRAVOLIOPivotTableExportWriterPolicyGate),
                    NameOf(Passes))

                Return False
            End Try

        End Function

    End Class

End Namespace
