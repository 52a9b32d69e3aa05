' Runs a scripted editing scenario against throwaway tree grids and returns True only if every
' step behaves as expected. Passes first checks the policy flag. It then builds a two-row grid and
' drives label editing, cell editing on the status column and a canceled edit, checking grid state
' after each call. A second grid, bound to an items source, checks that a direct label write
' leaves the grid with no items source. Any exception goes to the diagnostic silencer and also
' yields False, so callers only ever see a Boolean.
Imports System.Collections.Generic
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components
    Friend NotInheritable Class DRAVOLIOTreeGridEditingGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                If Not DRAVOLIOTreeGridPolicy.HasEditingContractPath() Then
                    Return False
                End If

                ' The child is added under "root" so the edit targets a nested row; each row
                ' carries one value for the single status column.
                Dim grid As DRAVOLIOTreeGrid = DRAVOLIOTreeGrid.Create("Editing gate")
                grid.AddColumn("status", "Status", 1.0F)
                grid.AddRootRow("root", "Root", New String() {"Draft"}, True)
                grid.AddChildRow("root", "child", "Child", New String() {"Ready"}, True)

                If Not grid.SelectRow("child") Then
                    Return False
                End If

                ' Label editing acts on the current selection, so SelectRow must succeed first.
                ' The gate then requires an active edit whose key is "child", compared ignoring
                ' case.
                If Not grid.BeginEditSelectedLabel() Then
                    Return False
                End If

                If Not grid.IsEditingRow Then
                    Return False
                End If

                If Not String.Equals(grid.EditingRowKey, "child", StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                If Not grid.UpdateEditDraft("Updated child") Then
                    Return False
                End If

                ' After a commit, the edit must be closed and the label must equal the draft
                ' exactly.
                If Not grid.CommitEdit() Then
                    Return False
                End If

                If grid.IsEditingRow Then
                    Return False
                End If

                If Not String.Equals(grid.GetRowLabel("child"), "Updated child", StringComparison.Ordinal) Then
                    Return False
                End If

                ' Passing a column key starts cell editing, so the committed draft must appear in
                ' GetRowValue for that column.
                If Not grid.BeginEdit("child", "status") Then
                    Return False
                End If

                If Not String.Equals(grid.EditingColumnKey, "status", StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                If Not grid.UpdateEditDraft("Done") Then
                    Return False
                End If

                If Not grid.CommitEdit() Then
                    Return False
                End If

                If Not String.Equals(grid.GetRowValue("child", "status"), "Done", StringComparison.Ordinal) Then
                    Return False
                End If

                If Not grid.BeginEdit("child") Then
                    Return False
                End If

                If Not grid.UpdateEditDraft("Canceled child") Then
                    Return False
                End If

                ' Cancel must discard the draft, so the label still has to read "Updated child",
                ' the value committed earlier.
                If Not grid.CancelEdit() Then
                    Return False
                End If

                If Not String.Equals(grid.GetRowLabel("child"), "Updated child", StringComparison.Ordinal) Then
                    Return False
                End If

                Dim sourceRows As New List(Of Object)()
                sourceRows.Add(New DRAVOLIOTreeGridSourceRow("source-root", "Source root", New String() {"A"}, "", True))
                Dim observable As DRAVOLIOListItemsSource = DRAVOLIOListItemsSource.FromEnumerable(sourceRows, AddressOf ResolveProbeKey)
                Dim sourceGrid As DRAVOLIOTreeGrid = DRAVOLIOTreeGrid.Create("Editing sourced gate")
                sourceGrid.AddColumn("state", "State", 1.0F)
                sourceGrid.SetItemsSource(observable, NameOf(DRAVOLIOTreeGridEditingGate))

                If Not sourceGrid.HasItemsSource Then
                    Return False
                End If

                ' A direct label write on a sourced row must succeed, leave HasItemsSource False
                ' and keep the new label.
                If Not sourceGrid.TrySetRowLabel("source-root", "Manual source edit") Then
                    Return False
                End If

                If sourceGrid.HasItemsSource Then
                    Return False
                End If

                If Not String.Equals(sourceGrid.GetRowLabel("source-root"), "Manual source edit", StringComparison.Ordinal) Then
                    Return False
                End If

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOTreeGridEditingGate), NameOf(Passes))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Key selector for the items source: returns the row's Key, or an empty string for any
        ''' item that is not a source row.
        ''' </summary>
        Private Shared Function ResolveProbeKey(item As Object) As String
            Dim row As DRAVOLIOTreeGridSourceRow = TryCast(item, DRAVOLIOTreeGridSourceRow)
            If row Is Nothing Then
                Return String.Empty
            End If

            Return row.Key
        End Function

    End Class
End Namespace
