' Builds a 1,000-widget layout snapshot in memory and restores it into a DashboardGrid whose
' viewport capacity is 12. It then checks that the widget window stays bounded while the grid
' shows the first, middle and last widgets. Next it moves and resizes the last widget, snapshots
' the layout, restores that snapshot into a second grid, and checks that order, spans, selection
' and the bounded window survive the round trip. Evaluate runs every check and returns the failure
' messages, and Passes is true only when that list is empty. All keys come from BuildWidgetKey, so
' the keys looked up match the keys generated.
Namespace Components

''' <summary>
''' Internal governance gate for bounded DashboardGrid widget windows.
''' It validates the large-layout windowing contract without files, storage,
''' providers, live data, charts, delivery, or runtime thresholds.
''' </summary>
Friend NotInheritable Class DRAVOLIODashboardGridLargeLayoutWindowingGate
    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs the whole evaluation on each call; any single failure message makes this False.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Return Evaluate().Count = 0
    End Function

    ''' <summary>
    ''' Checks do not stop at the first failure: each one appends its message and the method
    ''' continues, so the caller sees every failed expectation at once. An early failure, such as a
    ''' failed restore, usually brings follow-on messages from later checks.
    ''' </summary>
    Friend Shared Function Evaluate() As IReadOnlyList(Of String)
        Dim failureReasons As New List(Of String)()

        ' The policy answer is recorded as a failure but does not skip the behavioral proof that
        ' follows.
        If Not DRAVOLIODashboardGridPolicy.HasLargeLayoutWindowingProofPath() Then
            failureReasons.Add("DashboardGrid large-layout windowing proof path is missing.")
        End If

        ' widgetCount far exceeds maxVisibleWidgets, so a correctly bounded window can realize
        ' only part of the dashboard.
        Const widgetCount As Integer = 1000
        Const maxVisibleWidgets As Integer = 12

        ' Selects widget-0000 and passes 0 as the final argument, so the first window is expected
        ' to include the first key.
        Dim largeSnapshot As DRAVOLIODashboardGridLayoutSnapshot = CreateLargeLayoutSnapshot(
            widgetCount,
            BuildWidgetKey(0),
            0)

        Dim grid As DRAVOLIODashboardGrid = DRAVOLIODashboardGrid.Create("Large Dashboard")
        ' Capacity is set before the restore and window calls so that IsBounded and the
        ' RealizedWidgetCount comparisons measure against 12.
        grid.SetDiagnosticWidgetViewportCapacity(maxVisibleWidgets)

        If Not grid.RestoreLayoutSnapshotForLargeLayoutProof(largeSnapshot) Then
            failureReasons.Add("DashboardGrid could not restore the large layout snapshot.")
        End If

        If grid.ItemCount <> widgetCount Then
            failureReasons.Add("DashboardGrid did not retain the full large-layout widget count.")
        End If

        ' BuildWidgetKey(0) yields widget-0000, the key the snapshot was created with as selected.
        If grid.SelectedWidgetKey <> BuildWidgetKey(0) Then
            failureReasons.Add("DashboardGrid did not retain the first selected widget after large restore.")
        End If

        If grid.GetWidgetKeys().Count <> widgetCount Then
            failureReasons.Add("DashboardGrid widget-key count does not match the large layout.")
        End If

        Dim firstWidgetKey As String = BuildWidgetKey(0)
        Dim initialWindow As DRAVOLIODashboardGridWidgetWindowSnapshot = grid.CreateWidgetWindowSnapshot(0)
        If initialWindow.TotalWidgets <> widgetCount Then
            failureReasons.Add("Initial widget-window total does not match the large layout.")
        End If

        If Not initialWindow.IsBounded Then
            failureReasons.Add("Initial widget-window realizes more widgets than requested capacity.")
        End If

        If initialWindow.RealizedWidgetCount > maxVisibleWidgets Then
            failureReasons.Add("Initial widget-window exceeds MaxVisibleWidgets.")
        End If

        ' With 1000 widgets and at most 12 realized, a window covering the whole dashboard would
        ' mean the bound was ignored.
        If Not initialWindow.CoversPartialDashboard Then
            failureReasons.Add("Initial widget-window should cover only a partial dashboard for large layouts.")
        End If

        If Not initialWindow.ContainsWidgetKey(firstWidgetKey) Then
            failureReasons.Add("Initial widget-window does not contain the first stable widget key.")
        End If

        ' Compares two separate ways of reading the same window so they cannot drift apart
        ' unnoticed.
        If grid.GetRealizedWidgetKeys(0).Count <> initialWindow.RealizedWidgetCount Then
            failureReasons.Add("Realized widget-key helper does not match the window snapshot.")
        End If

        ' Integer division: 1000 \ 2 = 500, giving widget-0500.
        Dim middleWidgetKey As String = BuildWidgetKey(widgetCount \ 2)
        If Not grid.EnsureWidgetVisible(middleWidgetKey) Then
            failureReasons.Add("DashboardGrid could not ensure a middle large-layout widget visible.")
        End If

        Dim middleWindow As DRAVOLIODashboardGridWidgetWindowSnapshot = grid.CreateWidgetWindowSnapshot(0)
        If Not middleWindow.ContainsWidgetKey(middleWidgetKey) Then
            failureReasons.Add("Middle widget was not realized after EnsureWidgetVisible.")
        End If

        If Not middleWindow.IsBounded Then
            failureReasons.Add("Middle widget-window realizes more widgets than requested capacity.")
        End If

        ' No select call happens between the restore and this check, so the gate expects
        ' EnsureWidgetVisible to move the selection to the widget it reveals.
        If grid.SelectedWidgetKey <> middleWidgetKey Then
            failureReasons.Add("Middle-widget selection was not retained.")
        End If

        ' widgetCount - 1 = 999 gives widget-0999, the last generated key.
        Dim finalWidgetKey As String = BuildWidgetKey(widgetCount - 1)
        If Not grid.EnsureWidgetVisible(finalWidgetKey) Then
            failureReasons.Add("DashboardGrid could not ensure the final large-layout widget visible.")
        End If

        Dim finalWindow As DRAVOLIODashboardGridWidgetWindowSnapshot = grid.CreateWidgetWindowSnapshot(0)
        If Not finalWindow.ContainsWidgetKey(finalWidgetKey) Then
            failureReasons.Add("Final widget was not realized in the bounded window.")
        End If

        If finalWindow.RealizedWidgetCount > maxVisibleWidgets Then
            failureReasons.Add("Final widget-window exceeds MaxVisibleWidgets.")
        End If

        ' Holding widget-0999 within at most 12 realized widgets is expected to push the window's
        ' first index above 0; a value of 0 means the window did not scroll.
        If finalWindow.FirstWidgetIndex <= 0 Then
            failureReasons.Add("Final widget-window did not scroll away from the first widget.")
        End If

        If grid.SelectedWidgetKey <> finalWidgetKey Then
            failureReasons.Add("Final-widget selection was not retained.")
        End If

        If Not grid.HasBoundedWidgetWindow(widgetCount, maxVisibleWidgets) Then
            failureReasons.Add("Bounded widget-window helper did not recognize the large-layout proof.")
        End If

        ' Moving the last widget to index 0 and then resizing it to 2 by 2 sets up the key and
        ' spans the snapshot checks below expect at Widgets(0).
        If Not grid.MoveWidget(finalWidgetKey, 0) Then
            failureReasons.Add("DashboardGrid could not reorder a large-layout widget.")
        End If

        If Not grid.ResizeWidget(finalWidgetKey, 2, 2) Then
            failureReasons.Add("DashboardGrid could not resize a large-layout widget.")
        End If

        Dim reorderedSnapshot As DRAVOLIODashboardGridLayoutSnapshot = grid.CreateLayoutSnapshot()
        If reorderedSnapshot Is Nothing Then
            failureReasons.Add("DashboardGrid did not create a large reordered snapshot.")
        End If

        ' Inner checks run only when a snapshot exists, and the Count > 0 guards keep Widgets(0)
        ' from being read on an empty snapshot whose size is already reported.
        If reorderedSnapshot IsNot Nothing Then
            If reorderedSnapshot.Widgets.Count <> widgetCount Then
                failureReasons.Add("Large reordered snapshot did not retain all widgets.")
            End If

            If reorderedSnapshot.Widgets.Count > 0 AndAlso reorderedSnapshot.Widgets(0).Key <> finalWidgetKey Then
                failureReasons.Add("Large reordered snapshot did not persist the moved widget at index 0.")
            End If

            If reorderedSnapshot.Widgets.Count > 0 AndAlso reorderedSnapshot.Widgets(0).SpanColumns <> 2 Then
                failureReasons.Add("Large reordered snapshot did not persist the resized span columns.")
            End If

            If reorderedSnapshot.Widgets.Count > 0 AndAlso reorderedSnapshot.Widgets(0).SpanRows <> 2 Then
                failureReasons.Add("Large reordered snapshot did not persist the resized span rows.")
            End If

            If reorderedSnapshot.SelectedWidgetKey <> finalWidgetKey Then
                failureReasons.Add("Large reordered snapshot did not retain selected widget key.")
            End If
        End If

        ' A fresh grid with the same capacity shows that the snapshot alone carries order, spans
        ' and selection.
        Dim restoredGrid As DRAVOLIODashboardGrid = DRAVOLIODashboardGrid.Create("Restored Large Dashboard")
        restoredGrid.SetDiagnosticWidgetViewportCapacity(maxVisibleWidgets)

        ' OrElse short-circuits, so a missing snapshot is reported without handing Nothing to the
        ' restore call.
        If reorderedSnapshot Is Nothing OrElse
           Not restoredGrid.RestoreLayoutSnapshotForLargeLayoutProof(reorderedSnapshot) Then
            failureReasons.Add("DashboardGrid could not restore the reordered large snapshot.")
        End If

        If restoredGrid.ItemCount <> widgetCount Then
            failureReasons.Add("Restored large dashboard did not retain all widgets.")
        End If

        If restoredGrid.SelectedWidgetKey <> finalWidgetKey Then
            failureReasons.Add("Restored large dashboard did not retain selected widget.")
        End If

        Dim restoredWindow As DRAVOLIODashboardGridWidgetWindowSnapshot = restoredGrid.CreateWidgetWindowSnapshot(0)
        If Not restoredWindow.IsBounded Then
            failureReasons.Add("Restored large dashboard widget-window is not bounded.")
        End If

        ' The moved widget sits at index 0 and is still selected, so the restored window must
        ' contain it.
        If Not restoredWindow.ContainsWidgetKey(finalWidgetKey) Then
            failureReasons.Add("Restored large dashboard window does not contain the selected moved widget.")
        End If

        If Not restoredGrid.HasLayoutSnapshotForTests() Then
            failureReasons.Add("Restored large dashboard did not pass layout snapshot self-check.")
        End If

        Return failureReasons
    End Function

    ''' <summary>
    ''' Each widget gets its generated key, a title such as Widget 7, a value of ten times its index
    ''' (index 7 gives 70) and a 1 by 1 span.
    ''' </summary>
    Private Shared Function CreateLargeLayoutSnapshot(
        widgetCount As Integer,
        selectedWidgetKey As String,
        topIndex As Integer) As DRAVOLIODashboardGridLayoutSnapshot

        ' Math.Max keeps the initial capacity from going negative, which List rejects; a zero or
        ' negative count then gives an empty list because the loop body never runs.
        Dim widgets As New List(Of DRAVOLIODashboardGridWidgetSnapshot)(Math.Max(0, widgetCount))
        For index As Integer = 0 To widgetCount - 1
            widgets.Add(New DRAVOLIODashboardGridWidgetSnapshot(
                        BuildWidgetKey(index),
                        "Widget " & index.ToString(System.Globalization.CultureInfo.InvariantCulture),
                        (index * 10).ToString(System.Globalization.CultureInfo.InvariantCulture),
                        "Large layout proof",
                        1,
                        1))
        Next

        Return New DRAVOLIODashboardGridLayoutSnapshot(1, "Large dashboard proof", selectedWidgetKey, topIndex, widgets)
    End Function

    Private Shared Function BuildWidgetKey(index As Integer) As String
        ' Negative indexes clamp to 0, and the invariant four-digit format pads keys: 5 gives
        ' widget-0005 and 999 gives widget-0999, while indexes of 10000 or more get five digits.
        Return "widget-" & Math.Max(0, index).ToString("0000", System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

End Namespace
