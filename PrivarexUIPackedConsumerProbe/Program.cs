/*
 * Console check that configures the UI runtime, builds a button, a toggle and a one-row data view
 * through public APIs, then reports through its exit code: 0 on success, 3 when the diagnostics
 * snapshot check fails, 2 when the control check fails; the snapshot check runs first, so both
 * failing yields 3.
 */
using System;
using Privarex.UI.Application;
using Privarex.UI.Components;
using Privarex.UI.Controls;

internal static class Program
{
    private static int Main()
    {
        DRAVOLIOApplication.ConfigureRuntime(false, false, true, true, false, true, true, false);

        DRAVOLIOButton button = DRAVOLIOButton.Create("Packed consumer button");
        DRAVOLIOToggleSwitch toggle = DRAVOLIOToggleSwitch.Create("Packed consumer toggle", false);
        DRAVOLIODataView view = new DRAVOLIODataView();
        view.AddColumn("id", "ID");
        view.AddColumn("name", "Name");
        view.AddRow(1, "Package row");
        view.SortByColumn("id", DRAVOLIODataGridSortDirection.Ascending);

        DRAVOLIOApplicationDiagnosticsSnapshot diagnostics =
            DRAVOLIOApplication.Diagnostics.GetSnapshot(32);

        // The leading null test short-circuits, so the property reads below never run on a missing
        // snapshot.
        bool gateExercised =
            diagnostics != null
            && diagnostics.RecentFaults != null
            && diagnostics.IsReadOnlySnapshot;

        if (!gateExercised)
        {
            Console.Error.WriteLine("Privarex UI packed consumer probe failed to read the public diagnostics snapshot gateway.");
            return 3;
        }

        // Exactly the one row added above must still be visible after sorting.
        bool exercised = button != null && toggle != null && view.VisibleRowCount == 1;
        if (!exercised)
        {
            Console.Error.WriteLine("Privarex UI packed consumer probe failed to exercise public package APIs.");
            return 2;
        }

        // The full assembly name identifies which build of the package was loaded.
        Console.WriteLine("Privarex UI packed consumer probe PASS: " + typeof(DRAVOLIOButton).Assembly.FullName);
        return 0;
    }
}
