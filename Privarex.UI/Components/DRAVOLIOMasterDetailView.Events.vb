' Raises the view's two change events through wrappers that pass any exception thrown by a
' subscriber to the exception silencer. A failing handler therefore cannot abort the edit,
' projection or selection change that raised the event.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        Private Sub RaiseMasterDetailChangedSafe()
            Try
                ' The sender is the view and the arguments are always empty, so handlers must
                ' query the view for the new state.
                RaiseEvent MasterDetailChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMasterDetailView.MasterDetailChanged", NameOf(RaiseMasterDetailChangedSafe),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\MasterDetailView\DRAVOLIOMasterDetailView.Events.vb", 29)
            End Try
        End Sub

        Private Sub RaiseSelectedItemChangedSafe()
            Try
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMasterDetailView.SelectedItemChanged", NameOf(RaiseSelectedItemChangedSafe),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\MasterDetailView\DRAVOLIOMasterDetailView.Events.vb", 37)
            End Try
        End Sub

    End Class

End Namespace
