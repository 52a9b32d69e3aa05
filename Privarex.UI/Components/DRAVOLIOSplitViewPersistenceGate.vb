' Checks that a split view's layout survives a snapshot round trip. It configures a fresh view
' with titles, pane texts, ratios and a collapsed right pane, then captures a snapshot, resets the
' layout, restores the snapshot and compares the result. No state is kept, so each call builds its
' own view. It returns True only when every comparison holds, and any failed check or exception
' yields False.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Components
Friend NotInheritable Class DRAVOLIOSplitViewPersistenceGate

    ''' <summary>
    ''' The private constructor stops instances from being created; Passes is reached as a Shared
    ''' member of the type.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Try
            If Not DRAVOLIOSplitViewPolicy.HasLayoutSnapshotPersistencePath() Then Return False

            Dim source As DRAVOLIOSplitView = DRAVOLIOSplitView.Create("Gate split")
            source.LeftPaneTitle = "Left"
            source.ContentPaneTitle = "Work"
            source.RightPaneTitle = "Right"
            source.SetPaneTexts("Navigation", "Content", "Inspector")
            source.LeftPaneRatio = 0.2F
            source.RightPaneRatio = 0.25F
            source.CollapseRight(True)

            Dim snapshot As DRAVOLIOSplitViewLayoutSnapshot = source.CreateLayoutSnapshot()
            If snapshot Is Nothing Then Return False
            If snapshot.Title <> "Gate split" Then Return False
            If snapshot.LeftPaneTitle <> "Left" Then Return False
            If Not snapshot.RightPaneCollapsed Then Return False
            If snapshot.LeftPaneRatio < 0.14F Then Return False
            If snapshot.RightPaneRatio < 0.14F Then Return False

            ' The reset has to clear the collapse first, or a restore that ignored the collapsed
            ' flag would still pass the later check.
            source.ResetPaneLayout()
            If source.IsRightPaneCollapsed Then Return False
            If Not source.RestoreLayoutSnapshot(snapshot) Then Return False

            If source.LeftPaneTitle <> "Left" Then Return False
            If source.ContentPaneTitle <> "Work" Then Return False
            If source.RightPaneTitle <> "Right" Then Return False
            If Not source.IsRightPaneCollapsed Then Return False
            ' Ratios are Single values, so they are compared within a 0.001 tolerance instead of
            ' exactly.
            If Math.Abs(source.LeftPaneRatio - snapshot.LeftPaneRatio) > 0.001F Then Return False
            If Math.Abs(source.RightPaneRatio - snapshot.RightPaneRatio) > 0.001F Then Return False
            If Not source.HasLayoutSnapshotForTests() Then Return False

            Return True
        Catch exception As Exception
            ' The exception is only passed on as a diagnostic, so a step that throws counts as a
            ' failed gate.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(exception, NameOf(DRAVOLIOSplitViewPersistenceGate), NameOf(Passes), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Container\SplitView\Governance\DRAVOLIOSplitViewPersistenceGate.vb", 51)
            Return False
        End Try
    End Function

End Class
End Namespace
