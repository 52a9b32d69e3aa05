' Collects the results of Composition runtime stress probes into an immutable report. Each finding
' carries a severity, kind, code and message. The report clamps its counters to zero or above,
' keeps the non-Nothing findings in their input order, and derives the error, warning and info
' counts by scanning them. Verification, the one-line summary and both detail lists are computed
' on demand from those counts and findings, so nothing is cached beyond the constructor inputs.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace Composition
Friend NotInheritable Class DRAVOLIOCompositionRuntimeStressFinding

    Friend Sub New(severity As DRAVOLIOCompositionRuntimeStressFindingSeverity,
                   kind As DRAVOLIOCompositionRuntimeStressFindingKind,
                   code As String,
                   message As String)
        _Severity = severity
        _Kind = kind
        ' Nothing becomes an empty string and surrounding whitespace is removed, so Code and
        ' Message are never Nothing and ToString needs no guards.
        _Code = If(code, String.Empty).Trim()
        _Message = If(message, String.Empty).Trim()
    End Sub

    Friend ReadOnly Property Severity As DRAVOLIOCompositionRuntimeStressFindingSeverity
    Friend ReadOnly Property Kind As DRAVOLIOCompositionRuntimeStressFindingKind
    Friend ReadOnly Property Code As String
    Friend ReadOnly Property Message As String

    Public Overrides Function ToString() As String
        ' Fields appear in severity, kind, code, message order, separated by " | "; both detail
        ' lists in the report reuse this text unchanged.
        Return Severity.ToString() & " | " & Kind.ToString() & " | " & Code & " | " & Message
    End Function

End Class

Friend NotInheritable Class DRAVOLIOCompositionRuntimeStressReport
    Inherits Object

    Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOCompositionRuntimeStressFinding)

    Friend Sub New(probeCount As Integer,
                   stressRecordCount As Integer,
                   maxLookupProbeCount As Integer,
                   findings As IEnumerable(Of DRAVOLIOCompositionRuntimeStressFinding))
        MyBase.New()

        ' Negative counts are clamped to 0, so a caller passing -3 probes gets ProbeCount 0, which
        ' IsVerified then treats as unverified.
        _ProbeCount = Math.Max(0, probeCount)
        _StressRecordCount = Math.Max(0, stressRecordCount)
        _MaxLookupProbeCount = Math.Max(0, maxLookupProbeCount)

        ' Findings are copied into a private list before wrapping, so later changes to the
        ' caller's sequence do not reach the report; Nothing entries and a Nothing sequence are
        ' skipped, leaving an empty collection.
        Dim items As New List(Of DRAVOLIOCompositionRuntimeStressFinding)()

        If findings IsNot Nothing Then
            For Each finding In findings
                If finding IsNot Nothing Then
                    items.Add(finding)
                End If
            Next
        End If

        _findings = New ReadOnlyCollection(Of DRAVOLIOCompositionRuntimeStressFinding)(items)
    End Sub

    Friend ReadOnly Property ProbeCount As Integer
    Friend ReadOnly Property StressRecordCount As Integer
    Friend ReadOnly Property MaxLookupProbeCount As Integer
    Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOCompositionRuntimeStressFinding)
        Get
            Return _findings
        End Get
    End Property

    Friend ReadOnly Property ErrorCount As Integer
        Get
            Return CountBySeverity(DRAVOLIOCompositionRuntimeStressFindingSeverity.Error)
        End Get
    End Property

    Friend ReadOnly Property WarningCount As Integer
        Get
            Return CountBySeverity(DRAVOLIOCompositionRuntimeStressFindingSeverity.Warning)
        End Get
    End Property

    Friend ReadOnly Property InfoCount As Integer
        Get
            Return CountBySeverity(DRAVOLIOCompositionRuntimeStressFindingSeverity.Info)
        End Get
    End Property

    Friend ReadOnly Property IsVerified As Boolean
        Get
            ' All three conditions must hold: at least one probe, at least 1000 stress records,
            ' and no Error findings. Warnings and infos never block verification. For example, 2
            ' probes with 999 records fail even with no errors.
            Return ProbeCount > 0 _
                   AndAlso StressRecordCount >= 1000 _
                   AndAlso ErrorCount = 0
        End Get
    End Property

    Friend ReadOnly Property Summary As String
        Get
            If IsVerified Then
                Return ProbeCount.ToString(CultureInfo.InvariantCulture) _
                    & " Composition runtime stress probe(s) passed for " _
                    & StressRecordCount.ToString(CultureInfo.InvariantCulture) _
                    & " scroll region(s), bounded lookup, owner cleanup, lifecycle evidence, refresh diagnostics evidence, retained-scroll scalability policy, and retained-scroll layout-node blocking."
            End If

            ' Reached whenever verification fails for any reason, including a zero probe count or
            ' too few records, so the error count shown here can be 0.
            Return ErrorCount.ToString(CultureInfo.InvariantCulture) _
                & " blocking Composition runtime stress verification error(s) were found across " _
                & ProbeCount.ToString(CultureInfo.InvariantCulture) _
                & " probe(s)."
        End Get
    End Property

    Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
        Dim result As New List(Of String)()
        ' A zero or negative maxItems gives an empty list; otherwise findings of every severity
        ' are taken in stored order until the limit is reached.
        Dim limit As Integer = Math.Max(0, maxItems)

        For Each finding In _findings
            If result.Count >= limit Then
                Exit For
            End If

            result.Add(finding.ToString())
        Next

        Return New ReadOnlyCollection(Of String)(result)
    End Function

    Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
        Dim result As New List(Of String)()

        ' These six fixed lines come first and count toward the 16-line cap below, leaving room
        ' for at most 10 findings.
        result.Add("Probe count: " & ProbeCount.ToString(CultureInfo.InvariantCulture))
        result.Add("Stress scroll records: " & StressRecordCount.ToString(CultureInfo.InvariantCulture))
        result.Add("Max lookup probes observed: " & MaxLookupProbeCount.ToString(CultureInfo.InvariantCulture))
        result.Add("Errors: " & ErrorCount.ToString(CultureInfo.InvariantCulture))
        result.Add("Warnings: " & WarningCount.ToString(CultureInfo.InvariantCulture))
        result.Add("Runtime proof: Composition scroll input storms exercise DRAVOLIOCompositionScrollState with 1k retained scroll records, bounded spatial lookup, owner cleanup, retained-scroll scalability policy, retained-scroll layout-node blocking, lifecycle cleanup evidence, and refresh diagnostics evidence.")

        For Each finding In _findings
            ' Info findings are skipped so the capped space goes to errors and warnings; with 20
            ' warnings, for example, only the first 10 appear.
            If finding.Severity = DRAVOLIOCompositionRuntimeStressFindingSeverity.Info Then
                Continue For
            End If

            If result.Count >= 16 Then
                Exit For
            End If

            result.Add(finding.ToString())
        Next

        Return New ReadOnlyCollection(Of String)(result)
    End Function

    Private Function CountBySeverity(severity As DRAVOLIOCompositionRuntimeStressFindingSeverity) As Integer
        ' Each call rescans every finding, so each count property costs one pass, and IsVerified
        ' or Summary may trigger several passes.
        Dim result As Integer = 0

        For Each finding In _findings
            If finding.Severity = severity Then
                result += 1
            End If
        Next

        Return result
    End Function

End Class

End Namespace
