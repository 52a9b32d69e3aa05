' Checks overlap layout and injected-clock behavior for the agenda view, returning True only if
' every check holds. Passes requires three policy flags, then builds four events on a fixed day
' and reads their timed layout evidence. It finds each entry with FindEvidence and tests lanes and
' geometry with RectsHorizontallyOverlap. Any exception makes it return False.
Imports Privarex.UI.Diagnostics

Namespace Components
    Friend NotInheritable Class DRAVOLIOAgendaViewOverlapLayoutGate
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                If Not DRAVOLIOAgendaViewPolicy.HasOverlapLayoutPath() Then Return False
                If Not DRAVOLIOAgendaViewPolicy.HasDeterministicNowProviderPath() Then Return False
                If Not DRAVOLIOAgendaViewPolicy.HasSingleDayTimeWindowPath() Then Return False

                Dim baseDay As Date = New Date(2026, 1, 7)
                Dim agenda As DRAVOLIOAgendaView = DRAVOLIOAgendaView.Create("Overlap gate", baseDay).WithHours(8, 12)
                agenda.AddEvent("early", "Early", baseDay.AddHours(8), baseDay.AddHours(9), "No overlap")
                ' Left spans 540–600 minutes and right 570–630, a 30-minute overlap. Early ends at
                ' 540 as left starts, and after starts at 630 as right ends, so those pairs only
                ' touch.
                agenda.AddEvent("left", "Left", baseDay.AddHours(9), baseDay.AddMinutes(600), "First overlap")
                agenda.AddEvent("right", "Right", baseDay.AddMinutes(570), baseDay.AddMinutes(630), "Second overlap")
                agenda.AddEvent("after", "After", baseDay.AddMinutes(630), baseDay.AddHours(11), "Touches overlap end")

                Dim evidence As IReadOnlyList(Of DRAVOLIOAgendaView.AgendaEventLayoutEvidence) = agenda.CreateTimedLayoutEvidenceForTests(760F, 420F, 1F, False)
                If evidence.Count <> 4 Then Return False

                Dim early As DRAVOLIOAgendaView.AgendaEventLayoutEvidence = FindEvidence(evidence, "early")
                Dim left As DRAVOLIOAgendaView.AgendaEventLayoutEvidence = FindEvidence(evidence, "left")
                Dim right As DRAVOLIOAgendaView.AgendaEventLayoutEvidence = FindEvidence(evidence, "right")
                Dim after As DRAVOLIOAgendaView.AgendaEventLayoutEvidence = FindEvidence(evidence, "after")
                If early Is Nothing OrElse left Is Nothing OrElse right Is Nothing OrElse after Is Nothing Then Return False
                ' The overlapping pair must sit in at least two lanes with different indexes, and
                ' their rectangles must not share horizontal space.
                If left.LaneCount < 2 OrElse right.LaneCount < 2 Then Return False
                If left.LaneIndex = right.LaneIndex Then Return False
                If RectsHorizontallyOverlap(left.Rect.Left, left.Rect.Right, right.Rect.Left, right.Rect.Right) Then Return False
                ' Tops must follow start order: early at 480 above left at 540 above after at 630.
                If Not (early.Rect.Top < left.Rect.Top) OrElse Not (left.Rect.Top < after.Rect.Top) Then Return False

                ' The check expects MoveToday to take today from this injected 9:45 clock rather
                ' than the system clock, so Day must equal the base day.
                agenda.SetNowProviderForTests(Function() baseDay.AddHours(9).AddMinutes(45))
                agenda.MoveToday()
                If agenda.Day <> baseDay Then Return False

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOAgendaViewOverlapLayoutGate")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the first non-null entry whose key matches by ordinal, case-insensitive
        ''' comparison, or Nothing for a null list or no match.
        ''' </summary>
        Private Shared Function FindEvidence(items As IReadOnlyList(Of DRAVOLIOAgendaView.AgendaEventLayoutEvidence), key As String) As DRAVOLIOAgendaView.AgendaEventLayoutEvidence
            If items Is Nothing Then Return Nothing
            For Each item As DRAVOLIOAgendaView.AgendaEventLayoutEvidence In items
                If item IsNot Nothing AndAlso String.Equals(item.EventKey, key, StringComparison.OrdinalIgnoreCase) Then Return item
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The comparison is strict: spans 0–100 and 100–200 give 100 &lt; 100 = False, so shared
        ''' edges are not overlap.
        ''' </summary>
        Private Shared Function RectsHorizontallyOverlap(leftA As Single, rightA As Single, leftB As Single, rightB As Single) As Boolean
            Return Math.Max(leftA, leftB) < Math.Min(rightA, rightB)
        End Function
    End Class
End Namespace
