' Checks that a master-detail view's state survives a snapshot and restore. It fills a view with
' twelve keyed items, selects "item-9" and steps the selection forward and back. It then snapshots
' the view and restores the snapshot into a new view, where item count and selected key must
' match. Resetting the master viewport must bring the snapshot's TopIndex to 0. Any failed check
' returns False, and any exception is logged through the silencer and also yields False.
Imports Privarex.UI.Diagnostics
Imports System.Globalization

Namespace Components

Friend NotInheritable Class DRAVOLIOMasterDetailViewPersistenceGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Try
            If Not DRAVOLIOMasterDetailViewPolicy.HasViewSnapshotPersistencePath() Then Return False

            Dim view = DRAVOLIOMasterDetailView.Create("Snapshot master detail")
            ' Twelve items give a list long enough to scroll. Keys run "item-1" to "item-12", so
            ' "item-9" sits at index 8.
            For i = 1 To 12
                view.AddItem(
                    "item-" & i.ToString(CultureInfo.InvariantCulture),
                    "Item " & i.ToString(CultureInfo.InvariantCulture),
                    "Subtitle " & i.ToString(CultureInfo.InvariantCulture),
                    "Detail " & i.ToString(CultureInfo.InvariantCulture),
                    "Body " & i.ToString(CultureInfo.InvariantCulture),
                    "B" & i.ToString(CultureInfo.InvariantCulture))
            Next

            If Not view.SelectItem("item-9") Then Return False

            ' Stepping forward and then back should return the selection to "item-9", so the key
            ' check on the snapshot also tests that navigation round-trips.
            view.MoveNext()
            view.MovePrevious()

            Dim snapshot = view.CreateViewSnapshot()
            If snapshot Is Nothing OrElse snapshot.Items.Count <> 12 Then Return False
            If snapshot.SelectedItemKey <> "item-9" Then Return False
            ' Checks that the source view records the snapshot it just produced, separately from
            ' checking the returned object.
            If Not view.HasViewSnapshotForTests() Then Return False

            Dim restored = DRAVOLIOMasterDetailView.Create("Restored")
            If Not restored.RestoreViewSnapshot(snapshot) Then Return False
            If restored.ItemCount <> 12 Then Return False
            If restored.SelectedItemKey <> "item-9" Then Return False
            ' Snapshotting the restored view again must still give twelve items, so a restore
            ' feeds cleanly into a later snapshot.
            If restored.CreateViewSnapshot().Items.Count <> 12 Then Return False

            restored.ResetMasterViewport()
            If restored.CreateViewSnapshot().TopIndex <> 0 Then Return False

            Return True
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOMasterDetailViewPersistenceGate", "Passes", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\MasterDetailView\Governance\DRAVOLIOMasterDetailViewPersistenceGate.vb", 47)
            Return False
        End Try
    End Function

End Class

End Namespace
