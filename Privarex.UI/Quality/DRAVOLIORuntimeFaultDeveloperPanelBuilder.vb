Option Strict On
Option Explicit On

Imports Privarex.UI.Diagnostics

Namespace Quality

    ''' <summary>
    ''' Builds the developer panel snapshot from runtime fault records, oldest first.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORuntimeFaultDeveloperPanelBuilder

        ''' <summary>The panel shows the diagnostic lines of at most this many recent faults.</summary>
        Friend Const MaxRecentLines As Integer = 32

        Private Sub New()
        End Sub

        ''' <summary>Null records are skipped; the last MaxRecentLines records give the lines.</summary>
        Friend Shared Function CreateSnapshot(faults As IEnumerable(Of DRAVOLIORuntimeFaultRecord), strictness As DRAVOLIORuntimeFaultStrictnessSnapshot) As DRAVOLIORuntimeFaultDeveloperPanelSnapshot
            Dim records As New List(Of DRAVOLIORuntimeFaultRecord)()
            If faults IsNot Nothing Then
                records.AddRange(faults.Where(Function(item) item IsNot Nothing))
            End If

            Dim severityCounts As New Dictionary(Of DRAVOLIOExceptionSeverity, Integer)()
            Dim categoryCounts As New Dictionary(Of DRAVOLIOExceptionHandlingCategory, Integer)()
            For Each record As DRAVOLIORuntimeFaultRecord In records
                Dim count As Integer = 0
                severityCounts.TryGetValue(record.Severity, count)
                severityCounts(record.Severity) = count + 1
                count = 0
                categoryCounts.TryGetValue(record.Category, count)
                categoryCounts(record.Category) = count + 1
            Next

            Dim lines As New List(Of String)()
            For index As Integer = Math.Max(0, records.Count - MaxRecentLines) To records.Count - 1
                lines.Add(records(index).ToDiagnosticLine())
            Next
            Return New DRAVOLIORuntimeFaultDeveloperPanelSnapshot(records.Count, severityCounts, categoryCounts, lines, strictness)
        End Function

    End Class

End Namespace
