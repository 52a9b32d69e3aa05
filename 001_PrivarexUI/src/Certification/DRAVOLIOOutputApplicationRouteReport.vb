Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace Certification

    ''' <summary>
    ''' The outcome of the Output product route audit, as findings with a severity. Only errors
    ''' block closure.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOutputApplicationRouteReport

        Friend Sub New(findings As IEnumerable(Of DRAVOLIODeadPathClosureFinding))
            Me.Findings = New ReadOnlyCollection(Of DRAVOLIODeadPathClosureFinding)(
                If(findings, Enumerable.Empty(Of DRAVOLIODeadPathClosureFinding)()).Where(Function(f) f IsNot Nothing).ToList())
        End Sub

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIODeadPathClosureFinding)

        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return Findings.Where(Function(f) f.Severity = DRAVOLIODeadPathClosureFindingSeverity.Error).Count()
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return Findings.Where(Function(f) f.Severity = DRAVOLIODeadPathClosureFindingSeverity.Warning).Count()
            End Get
        End Property

        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                Return "Output product route: " & ErrorCount.ToString(CultureInfo.InvariantCulture) &
                    " error(s), " & WarningCount.ToString(CultureInfo.InvariantCulture) &
                    " warning(s), " & Findings.Count.ToString(CultureInfo.InvariantCulture) & " finding(s)."
            End Get
        End Property

        Friend Function CreateFindingDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Return Findings.Take(Math.Max(1, maxCount)).Select(Function(f) f.ToString()).ToList().AsReadOnly()
        End Function

        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim lines As New List(Of String) From {Summary}
            lines.AddRange(Findings.Where(Function(f) f.Severity <> DRAVOLIODeadPathClosureFindingSeverity.Info).Select(Function(f) f.ToString()))
            Return lines.AsReadOnly()
        End Function

    End Class

End Namespace
