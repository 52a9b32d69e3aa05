' Runs a live smoke test of the tree grid's items-source path and reports any failure as False. It
' first requires two policy reflection probes, then binds a two-row list source to a fresh
' one-column grid. It checks row counts, scrolling and visible keys, adds a third row through the
' source, and expects the grid to reflect it. Every exception is caught and reported as diagnostic
' only.
Imports System
Imports System.Collections.Generic
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components

    Friend NotInheritable Class DRAVOLIOTreeGridSourceProjectionGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                If Not DRAVOLIOTreeGridPolicy.HasItemsSourceProjectionPath() Then Return False
                If Not DRAVOLIOTreeGridPolicy.HasViewportWindowingPath() Then Return False
                ' The child rows give "root" in the argument position where the first row passes
                ' an empty string.
                Dim rows As New List(Of Object)()
                rows.Add(New DRAVOLIOTreeGridSourceRow("root", "Root", New String() {"A"}, "", True))
                rows.Add(New DRAVOLIOTreeGridSourceRow("child", "Child", New String() {"B"}, "root", True))
                ' ResolveProbeKey supplies each item's key.
                Dim source As DRAVOLIOListItemsSource = DRAVOLIOListItemsSource.FromEnumerable(rows, AddressOf ResolveProbeKey)
                Dim grid As DRAVOLIOTreeGrid = DRAVOLIOTreeGrid.Create("Projection gate")
                grid.AddColumn("value", "Value", 1.0F)
                grid.SetItemsSource(source, "DRAVOLIOTreeGridSourceProjectionGate")
                If Not grid.HasItemsSource Then Return False
                If grid.ItemsSourceRevision < 0 Then Return False
                If grid.RowCount <> 2 Then Return False
                If grid.VisibleRowCount <> 2 Then Return False
                If Not grid.EnsureRowVisible("child") Then Return False
                If grid.GetVisibleSourceKeys().Count <= 0 Then Return False
                ' The row is added to the source, not the grid, so the RowCount of 3 checked next
                ' requires the grid to observe source changes.
                source.Add(New DRAVOLIOTreeGridSourceRow("child-2", "Child 2", New String() {"C"}, "root", True))
                If grid.RowCount <> 3 Then Return False
                If Not grid.SelectRow("child-2") Then Return False
                Return True
            Catch ex As Exception
                ' Any throw, including one from the reflection probes, is reported and turned into
                ' False.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOTreeGridSourceProjectionGate", "Passes",
                                                           "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\TreeGrid\Governance\DRAVOLIOTreeGridSourceProjectionGate.vb",
                                                           45)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Items that are not source rows get an empty key.
        ''' </summary>
        Private Shared Function ResolveProbeKey(ByVal item As Object) As String
            Dim row As DRAVOLIOTreeGridSourceRow = TryCast(item, DRAVOLIOTreeGridSourceRow)
            If row Is Nothing Then Return String.Empty
            Return row.Key
        End Function

    End Class

End Namespace
