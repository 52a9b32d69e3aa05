Option Strict On
Option Explicit On

Imports System.Globalization

Namespace Performance

    ''' <summary>
    ''' The timed outcome of one performance scenario run, judged against the harness budget.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceScenarioResult

        ''' <summary>
        ''' Only the elapsed time is clamped, so -1.5 reads 0. The verdict is stored as passed in
        ''' and is not recomputed from ElapsedMs against TargetMs and WarningMs, so Failed and
        ''' HasWarning report whatever the caller decided.
        ''' </summary>
        Friend Sub New(kind As DRAVOLIOPerformanceScenarioKind, name As String, elapsedMs As Double, targetMs As Double, warningMs As Double, verdict As DRAVOLIOPerformanceScenarioVerdict)
            Me.Kind = kind
            Me.Name = If(name, String.Empty).Trim()
            Me.ElapsedMs = Math.Max(0.0R, elapsedMs)
            Me.TargetMs = targetMs
            Me.WarningMs = warningMs
            Me.Verdict = verdict
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOPerformanceScenarioKind
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property ElapsedMs As Double
        Friend ReadOnly Property TargetMs As Double
        Friend ReadOnly Property WarningMs As Double
        Friend ReadOnly Property Verdict As DRAVOLIOPerformanceScenarioVerdict

        ''' <summary>
        ''' A Pass verdict makes both Failed and HasWarning False.
        ''' </summary>
        Friend ReadOnly Property Failed As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Fail
            End Get
        End Property

        Friend ReadOnly Property HasWarning As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Warning
            End Get
        End Property

        ''' <summary>For example "TileBoxScroll 'Tile scroll' took 42.10 ms (target 100 ms, warning 250 ms): Pass."</summary>
        Friend ReadOnly Property Message As String
            Get
                ' Invariant culture keeps "." as the decimal mark in every locale. Elapsed time
                ' always shows two decimals, while the limits drop trailing zeros. A ThemeSwitch
                ' run taking 250 ms reads "took 250.00 ms (target 200 ms, warning 500 ms):
                ' Warning."
                Return Kind.ToString() & " '" & Name & "' took " & ElapsedMs.ToString("0.00", CultureInfo.InvariantCulture) &
                    " ms (target " & TargetMs.ToString("0.##", CultureInfo.InvariantCulture) &
                    " ms, warning " & WarningMs.ToString("0.##", CultureInfo.InvariantCulture) & " ms): " & Verdict.ToString() & "."
            End Get
        End Property

    End Class

End Namespace
