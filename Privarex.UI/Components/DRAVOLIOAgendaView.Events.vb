' Raises the agenda's two public change notifications inside a catch-all guard, so an exception
' thrown by a subscriber is caught and passed to DRAVOLIOExceptionSilencer with a source tag
' instead of escaping into the mutation or input code that raised it. Handlers after the throwing
' one are not invoked for that raise.
Option Strict On
Option Explicit On

Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics
Imports System.Windows.Forms

Namespace Components
''' <summary>
''' Public composite-boundary event delegation for DRAVOLIOAgendaView.
''' </summary>
Partial Public NotInheritable Class DRAVOLIOAgendaView

    #Region "Composite events"

    Private Sub RaiseAgendaChangedSafe()
        Try
            RaiseEvent AgendaChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAgendaView.AgendaChanged", "RaiseAgendaChangedSafe")
        End Try
    End Sub

    Private Sub RaiseSelectedEventChangedSafe()
        Try
            RaiseEvent SelectedEventChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAgendaView.SelectedEventChanged", "RaiseSelectedEventChangedSafe")
        End Try
    End Sub

    #End Region

End Class
End Namespace
