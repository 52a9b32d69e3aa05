Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports Privarex.UI.Diagnostics

Namespace Quality

    ''' <summary>
    ''' Read model of runtime faults for the internal developer panel: counts by severity and
    ''' category, the diagnostic lines of the most recent faults (newest last) and the strictness
    ''' switches in force.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORuntimeFaultDeveloperPanelSnapshot

        ''' <summary>
        ''' Severity and category counts come from separate dictionaries, so one fault adds to one
        ''' severity count and one category count. Severities or categories not named below still
        ''' add to TotalFaultCount but to no named count. A dictionary that is Nothing, or lacks a
        ''' key, gives 0 for that count.
        ''' </summary>
        Friend Sub New(totalFaultCount As Integer,
                       severityCounts As IReadOnlyDictionary(Of DRAVOLIOExceptionSeverity, Integer),
                       categoryCounts As IReadOnlyDictionary(Of DRAVOLIOExceptionHandlingCategory, Integer),
                       recentDiagnosticLines As IEnumerable(Of String),
                       strictness As DRAVOLIORuntimeFaultStrictnessSnapshot)
            ' A negative total is clamped to 0, so ReadyForDeveloperDisplay never expects a
            ' negative number of lines.
            Me.TotalFaultCount = Math.Max(0, totalFaultCount)
            RecoverableCount = CountOf(severityCounts, DRAVOLIOExceptionSeverity.Recoverable)
            BoundaryFailureCount = CountOf(severityCounts, DRAVOLIOExceptionSeverity.BoundaryFailure)
            CriticalStateTransitionCount = CountOf(severityCounts, DRAVOLIOExceptionSeverity.CriticalStateTransition)
            RenderFallbackCount = CountOf(categoryCounts, DRAVOLIOExceptionHandlingCategory.RenderFallback)
            InputBoundaryCount = CountOf(categoryCounts, DRAVOLIOExceptionHandlingCategory.InputBoundary)
            LifecycleBreakingCount = CountOf(categoryCounts, DRAVOLIOExceptionHandlingCategory.LifecycleBreaking)
            ' Nothing becomes an empty list, and blank or whitespace lines are dropped before the
            ' copy. A record whose diagnostic line is blank therefore shortens the list and makes
            ' ReadyForDeveloperDisplay false. The lines are copied into a new list, so later
            ' changes to the source sequence do not show here.
            Me.RecentDiagnosticLines = New ReadOnlyCollection(Of String)(If(recentDiagnosticLines, Array.Empty(Of String)()).Where(Function(line) Not String.IsNullOrWhiteSpace(line)).ToList())
            Me.Strictness = strictness
        End Sub

        Friend ReadOnly Property TotalFaultCount As Integer
        Friend ReadOnly Property RecoverableCount As Integer
        Friend ReadOnly Property BoundaryFailureCount As Integer
        Friend ReadOnly Property CriticalStateTransitionCount As Integer
        Friend ReadOnly Property RenderFallbackCount As Integer
        Friend ReadOnly Property InputBoundaryCount As Integer
        Friend ReadOnly Property LifecycleBreakingCount As Integer
        Friend ReadOnly Property RecentDiagnosticLines As IReadOnlyList(Of String)
        Friend ReadOnly Property Strictness As DRAVOLIORuntimeFaultStrictnessSnapshot

        ''' <summary>The newest diagnostic line, or an empty string.</summary>
        Friend ReadOnly Property MostRecentDiagnosticLine As String
            Get
                ' The lines keep the builder's oldest-first order, so the last entry is the newest
                ' fault.
                Return If(RecentDiagnosticLines.Count = 0, String.Empty, RecentDiagnosticLines(RecentDiagnosticLines.Count - 1))
            End Get
        End Property

        ''' <summary>
        ''' Ready when the strictness switches are known and every fault, or every fault of the
        ''' recent window, has a diagnostic line.
        ''' </summary>
        Friend ReadOnly Property ReadyForDeveloperDisplay As Boolean
            Get
                ' For example, 40 faults expect min(40, 32) = 32 lines and 5 faults expect 5. If
                ' one of those 5 lines was blank and dropped, 4 ≠ 5 and the result is false. Zero
                ' faults with known strictness give 0 = 0, which is ready.
                Return Strictness IsNot Nothing AndAlso
                    RecentDiagnosticLines.Count = Math.Min(TotalFaultCount, DRAVOLIORuntimeFaultDeveloperPanelBuilder.MaxRecentLines)
            End Get
        End Property

        ''' <summary>
        ''' This one generic helper reads both the severity and the category dictionaries. A missing
        ''' dictionary or key yields 0 rather than throwing.
        ''' </summary>
        Private Shared Function CountOf(Of TKey)(counts As IReadOnlyDictionary(Of TKey, Integer), key As TKey) As Integer
            Dim value As Integer = 0
            If counts IsNot Nothing AndAlso counts.TryGetValue(key, value) Then Return value
            Return 0
        End Function

    End Class

End Namespace
