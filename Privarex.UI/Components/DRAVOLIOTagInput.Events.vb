Imports Privarex.UI.Diagnostics

Namespace Components
Partial Public NotInheritable Class DRAVOLIOTagInput

    ' Contained delegate invocation: a faulting public subscriber must not propagate
    ' into the internal interaction flow.
    Private Sub RaiseTagsChangedSafe()
        ' Raises TagsChanged and SelectedIndexChanged for the control's mutation and selection
        ' paths, which call these only after their state is updated. A subscriber exception goes
        ' to the silencer, tagged with the event and method name, and is not rethrown.
        Try
            RaiseEvent TagsChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTagInput.TagsChanged",
                                                      "RaiseTagsChangedSafe")
        End Try
    End Sub

    ''' <summary>
    ''' Each event has its own guard, so when RemoveTagAt or ClearTags raise both in turn, a
    ''' throwing TagsChanged handler does not stop this raise.
    ''' </summary>
    Private Sub RaiseSelectedIndexChangedSafe()
        Try
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTagInput.SelectedIndexChanged",
                                                      "RaiseSelectedIndexChangedSafe")
        End Try
    End Sub
End Class
End Namespace
