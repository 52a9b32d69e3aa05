' Checks layout persistence on a three-widget grid by selecting, resizing and moving widgets, then
' snapshotting the layout. It restores the snapshot into a fresh grid, clears that grid, and
' restores it again. Passes returns False at the first failed step, and also when any call throws,
' after handing the exception to the diagnostic silencer.
Imports Privarex.UI.Diagnostics

Namespace Components

''' <summary>
''' Internal governance gate for bounded DashboardGrid layout snapshots.
''' The gate exercises reorder, resize, snapshot, and restore behavior without files,
''' storage, providers, live data, charts, delivery, or runtime thresholds.
''' </summary>
Friend NotInheritable Class DRAVOLIODashboardGridLayoutPersistenceGate
    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Try
            If Not DRAVOLIODashboardGridPolicy.HasLayoutSnapshotPersistencePath() Then Return False
            If Not DRAVOLIODashboardGridPolicy.HasWidgetReorderResizePath() Then Return False

            Dim grid As DRAVOLIODashboardGrid = DRAVOLIODashboardGrid.Create("Gate dashboard")
            grid.AddWidget("sales", "Sales", "100", "Today", 1, 1)
            grid.AddWidget("orders", "Orders", "12", "Open", 1, 1)
            grid.AddWidget("margin", "Margin", "42%", "Week", 1, 1)

            If Not grid.SelectWidget("orders") Then Return False
            If Not grid.ResizeWidget("orders", 2, 1) Then Return False
            ' After margin moves to index 0 the order is margin, sales, orders, so Widgets(2)
            ' below is the resized orders widget with SpanColumns 2.
            If Not grid.MoveWidget("margin", 0) Then Return False

            Dim snapshot As DRAVOLIODashboardGridLayoutSnapshot = grid.CreateLayoutSnapshot()
            If snapshot Is Nothing OrElse snapshot.Widgets.Count <> 3 Then Return False
            If snapshot.Widgets(0).Key <> "margin" Then Return False
            If snapshot.SelectedWidgetKey <> "orders" Then Return False
            If snapshot.Widgets(2).SpanColumns <> 2 Then Return False

            Dim restoredGrid As DRAVOLIODashboardGrid = DRAVOLIODashboardGrid.Create("empty")
            ' Restoring into an empty grid shows the snapshot alone reproduces order and
            ' selection.
            If Not restoredGrid.RestoreLayoutSnapshot(snapshot) Then Return False
            Dim restoredKeys As IReadOnlyList(Of String) = restoredGrid.GetWidgetKeys()
            If restoredKeys.Count <> 3 OrElse restoredKeys(0) <> "margin" OrElse restoredKeys(2) <> "orders" Then Return False
            If restoredGrid.SelectedWidgetKey <> "orders" Then Return False
            If Not restoredGrid.HasLayoutSnapshotForTests() Then Return False

            ' The snapshot is taken from what ClearWidgets returns and must hold no widgets. The
            ' earlier snapshot is then restored to show that a cleared grid accepts it again with
            ' all three widgets.
            Dim cleared As DRAVOLIODashboardGridLayoutSnapshot = restoredGrid.ClearWidgets().CreateLayoutSnapshot()
            If cleared.Widgets.Count <> 0 Then Return False
            If Not restoredGrid.RestoreLayoutSnapshot(snapshot) Then Return False
            If restoredGrid.ItemCount <> 3 Then Return False

            Return True
        Catch ex As Exception
            ' Any exception becomes a plain False, so the gate reports failure instead of throwing
            ' to its caller.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIODashboardGridLayoutPersistenceGate), NameOf(Passes))
            Return False
        End Try
    End Function
End Class

End Namespace
