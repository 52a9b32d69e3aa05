' Checks the agenda's week and month range views and the range stepping between them, returning
' True only if every check holds. Passes needs two policy flags, then puts three events on a fixed
' anchor day, the next day and a month later. It compares day, week and month evidence counts and
' ranges, then steps the range forward in week and month modes. Any exception returns False.
Imports Privarex.UI.Diagnostics

Namespace Components
    Friend NotInheritable Class DRAVOLIOAgendaViewRangeViewsGate
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                If Not DRAVOLIOAgendaViewPolicy.HasEventDayOwnershipPath() Then Return False
                If Not DRAVOLIOAgendaViewPolicy.HasWeekMonthRangeViewPath() Then Return False

                Dim anchor As Date = New Date(2026, 2, 11)
                Dim agenda As DRAVOLIOAgendaView = DRAVOLIOAgendaView.Create("Range gate", anchor).WithHours(8, 18)
                agenda.AddEvent("anchor", "Anchor day", anchor.AddHours(9), anchor.AddHours(10), "Visible in day/week/month")
                agenda.AddEvent("next", "Next day", anchor.AddDays(1).AddHours(11), anchor.AddDays(1).AddHours(12), "Week and month only")
                agenda.AddEvent("outside", "Outside month", anchor.AddMonths(1).AddHours(9), anchor.AddMonths(1).AddHours(10), "Outside active month")

                ' Day evidence must hold only the anchor event; the next-day event is excluded.
                Dim dayEvidence As IReadOnlyList(Of DRAVOLIOAgendaView.AgendaEventLayoutEvidence) = agenda.CreateTimedLayoutEvidenceForTests(760F, 420F, 1F, False)
                If dayEvidence.Count <> 1 OrElse dayEvidence(0).EventKey <> "anchor" Then Return False

                Dim weekEvidence As DRAVOLIOAgendaView.AgendaRangeViewEvidence = agenda.CreateRangeViewEvidenceForTests(DRAVOLIOAgendaViewMode.Week)
                If weekEvidence.Mode <> DRAVOLIOAgendaViewMode.Week Then Return False
                If weekEvidence.CellCount <> 7 Then Return False
                If anchor < weekEvidence.RangeStart OrElse anchor > weekEvidence.RangeEnd Then Return False
                ' The anchor day and the next day both fall in this week, while the event a month
                ' later does not, giving a count of 2.
                If weekEvidence.VisibleEventCount <> 2 Then Return False

                Dim monthEvidence As DRAVOLIOAgendaView.AgendaRangeViewEvidence = agenda.CreateRangeViewEvidenceForTests(DRAVOLIOAgendaViewMode.Month)
                If monthEvidence.Mode <> DRAVOLIOAgendaViewMode.Month Then Return False
                If monthEvidence.CellCount <> 42 Then Return False
                If monthEvidence.VisibleEventCount <> 2 Then Return False
                ' The check accepts either the first of the month or an earlier grid start,
                ' because ResolveMonthGridStart can back up into the previous month.
                If monthEvidence.RangeStart > New Date(anchor.Year, anchor.Month, 1) Then Return False

                agenda.ViewMode = DRAVOLIOAgendaViewMode.Week
                ' A week step must move Day by exactly seven days rather than snapping it to the
                ' week start. The month step then adds one month to that day.
                agenda.MoveNextRange()
                If agenda.Day <> anchor.AddDays(7) Then Return False
                agenda.ViewMode = DRAVOLIOAgendaViewMode.Month
                agenda.MoveNextRange()
                If agenda.Day <> anchor.AddDays(7).AddMonths(1) Then Return False

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOAgendaViewRangeViewsGate")
                Return False
            End Try
        End Function
    End Class
End Namespace
