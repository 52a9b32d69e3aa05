Option Explicit On
Option Strict On
Option Infer Off

Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace Layout

    ''' <summary>
    ''' Aggregate result of the render/hit-bounds closure audit.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderHitBoundsClosureReport

        ''' <summary>
        ''' A read-only wrapper over a private list filled once in the constructor, so the findings
        ''' cannot change afterwards and every count below is recomputed from the same list.
        ''' </summary>
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIORenderHitBoundsClosureFinding)

        ''' <summary>
        ''' Negative counts become 0; findings are copied without Nothing entries.
        ''' </summary>
        Friend Sub New(probeCount As Integer, registeredVisualControlCount As Integer, hitOverrideCount As Integer, findings As IEnumerable(Of DRAVOLIORenderHitBoundsClosureFinding))
            ' Clamping keeps the counts non-negative: a probe count of -3 becomes 0, which in turn
            ' makes IsClosed False.
            Me.ProbeCount = Math.Max(0, probeCount)
            Me.RegisteredVisualControlCount = Math.Max(0, registeredVisualControlCount)
            Me.HitOverrideCount = Math.Max(0, hitOverrideCount)
            ' The given order is preserved, and it is the order in which CreateFindingDetails and
            ' CreateSummaryDetails print the lines.
            Dim list As New List(Of DRAVOLIORenderHitBoundsClosureFinding)()
            If findings IsNot Nothing Then
                For Each finding As DRAVOLIORenderHitBoundsClosureFinding In findings
                    If finding IsNot Nothing Then list.Add(finding)
                Next
            End If
            _findings = New ReadOnlyCollection(Of DRAVOLIORenderHitBoundsClosureFinding)(list)
        End Sub

        Friend ReadOnly Property ProbeCount As Integer
        Friend ReadOnly Property RegisteredVisualControlCount As Integer
        Friend ReadOnly Property HitOverrideCount As Integer

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIORenderHitBoundsClosureFinding)
            Get
                Return _findings
            End Get
        End Property

        ''' <summary>
        ''' ErrorCount and WarningCount scan the whole list on every read, and Summary and IsClosed
        ''' read them each time they are evaluated.
        ''' </summary>
        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIORenderHitBoundsClosureFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIORenderHitBoundsClosureFindingSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' Closed when at least one probe ran and no Error finding exists; warnings do not block.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                ' Zero probes never counts as closed, even with no findings: ProbeCount 0 gives
                ' False, while ProbeCount 4 with 3 warnings and no errors gives True.
                Return ProbeCount > 0 AndAlso ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                ' The counts use the invariant culture, so the line reads the same under any user
                ' locale.
                Return "Render/hit-bounds closure: " & ProbeCount.ToString(CultureInfo.InvariantCulture) & " probe(s), " &
                       RegisteredVisualControlCount.ToString(CultureInfo.InvariantCulture) & " registered visual control(s), " &
                       HitOverrideCount.ToString(CultureInfo.InvariantCulture) & " hit override(s), " &
                       ErrorCount.ToString(CultureInfo.InvariantCulture) & " error(s), " &
                       WarningCount.ToString(CultureInfo.InvariantCulture) & " warning(s)."
            End Get
        End Property

        ''' <summary>
        ''' At most maxCount finding lines (at least 1), Info findings included.
        ''' </summary>
        Friend Function CreateFindingDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim details As New List(Of String)()
            ' A maxCount of 0 or less still yields one line when any finding exists; with no
            ' findings the list is empty. The check runs after Add, so maxCount 3 over 10 findings
            ' gives the first three lines.
            Dim limit As Integer = Math.Max(1, maxCount)
            For Each finding As DRAVOLIORenderHitBoundsClosureFinding In _findings
                details.Add(finding.ToString())
                If details.Count >= limit Then Exit For
            Next
            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' The summary line followed by up to 15 warning and error lines.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            ' The summary takes the first slot, so the cap of 16 leaves room for 15 finding lines.
            ' Info findings are skipped before the cap check and take no slot.
            Dim details As New List(Of String)() From {Summary}
            For Each finding As DRAVOLIORenderHitBoundsClosureFinding In _findings
                If finding.Severity = DRAVOLIORenderHitBoundsClosureFindingSeverity.Info Then Continue For
                If details.Count >= 16 Then Exit For
                details.Add(finding.ToString())
            Next
            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' A linear count over all findings; the report's own properties ask only for Error and
        ''' Warning.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIORenderHitBoundsClosureFindingSeverity) As Integer
            Dim count As Integer = 0
            For Each finding As DRAVOLIORenderHitBoundsClosureFinding In _findings
                If finding.Severity = severity Then count += 1
            Next
            Return count
        End Function

    End Class

End Namespace
