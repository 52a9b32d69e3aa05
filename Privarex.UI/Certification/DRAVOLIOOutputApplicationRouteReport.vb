Namespace Certification

    ''' <summary>
    ''' The outcome of the Output product route audit, as findings with a severity. Only errors
    ''' block closure.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOutputApplicationRouteReport
        Inherits DRAVOLIODeadPathClosureReport

        Friend Sub New(findings As IEnumerable(Of DRAVOLIODeadPathClosureFinding))
            MyBase.New(findings, "Output product route")
        End Sub

    End Class

End Namespace
