' Runs a self-check of the app-layout snapshot round trip. It builds a layout with known text and
' visibility, captures a snapshot and checks it, resets the slots, restores the snapshot and
' checks the restored state. It returns True only if every check passes. Any exception is reported
' as diagnostic-only and yields False.
Imports Privarex.UI.Diagnostics

Namespace Components
    Friend NotInheritable Class DRAVOLIOAppLayoutPersistenceGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                If Not DRAVOLIOAppLayoutPolicy.HasLayoutSnapshotPersistencePath() Then Return False

                Dim appLayout = DRAVOLIOAppLayout.Create("Gate app")
                appLayout.SetNavigation("Nav", "Navigation content")
                appLayout.SetContent("Content", "Main content")
                appLayout.SetDetails("Details", "Detail content")
                appLayout.StatusText = "Ready"
                ' These flags are set opposite to what the later reset is expected to produce, so
                ' the restore step has something visible to undo.
                appLayout.ShowNavigation = False
                appLayout.ShowDetails = True
                appLayout.ShowStatusBar = False

                Dim snapshot = appLayout.CreateLayoutSnapshot()
                If snapshot Is Nothing Then Return False
                If snapshot.Title <> "Gate app" Then Return False
                If snapshot.NavigationTitle <> "Nav" Then Return False
                If snapshot.ShowNavigation Then Return False
                If Not snapshot.ShowDetails Then Return False
                If snapshot.ShowStatusBar Then Return False

                appLayout.ResetLayoutSlots()
                ' If the reset did not turn navigation and the status bar back on, the restore
                ' checks below could pass without the restore doing anything.
                If Not appLayout.ShowNavigation OrElse Not appLayout.ShowStatusBar Then Return False

                If Not appLayout.RestoreLayoutSnapshot(snapshot) Then Return False
                If appLayout.NavigationTitle <> "Nav" Then Return False
                If appLayout.ContentTitle <> "Content" Then Return False
                If appLayout.DetailTitle <> "Details" Then Return False
                If appLayout.ShowNavigation Then Return False
                If Not appLayout.ShowDetails Then Return False
                If appLayout.ShowStatusBar Then Return False

                Return appLayout.HasLayoutSnapshotForTests()
            Catch ex As Exception
                ' After the exception is recorded, control falls through to the False below.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOAppLayoutPersistenceGate), NameOf(Passes))
            End Try

            Return False
        End Function

    End Class
End Namespace
