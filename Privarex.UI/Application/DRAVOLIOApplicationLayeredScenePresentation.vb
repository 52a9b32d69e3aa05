Imports Privarex.UI.Layout

Namespace Application

    ''' <summary>
    ''' Keeps a layered scene's composition layout in step with its form: a new client size or a
    ''' new size profile invalidates the layout so the next frame lays it out again.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationLayeredScenePresentation
        Implements IDisposable

        ''' <summary>
        ''' Kept so Dispose can remove the ClientSizeChanged handler from the same form.
        ''' </summary>
        Private ReadOnly _owner As Form
        Private ReadOnly _invalidateLayout As Action
        ''' <summary>
        ''' Set once by Dispose. From then on Invalidate ignores any event that still arrives.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub New(owner As Form, invalidateLayout As Action)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If invalidateLayout Is Nothing Then Throw New ArgumentNullException(NameOf(invalidateLayout))
            _owner = owner
            _invalidateLayout = invalidateLayout
            AddHandler _owner.ClientSizeChanged, AddressOf OnOwnerClientSizeChanged
            ' The service's event is Shared, so its delegate keeps this instance reachable and
            ' invalidating until Dispose removes the handler.
            AddHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, AddressOf OnSizeProfileChanged
        End Sub

        Private Sub OnOwnerClientSizeChanged(sender As Object, e As EventArgs)
            Invalidate()
        End Sub

        Private Sub OnSizeProfileChanged(sender As Object, e As DRAVOLIOSizeProfileChangedEventArgs)
            Invalidate()
        End Sub

        Private Sub Invalidate()
            ' Events can still be raised after Dispose, so they are dropped here rather than
            ' calling into a torn-down layout.
            If _disposed Then Return
            Try
                ' A failing callback is only logged. It never escapes into the form's size-change
                ' event or the profile service's notification.
                _invalidateLayout()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOApplicationLayeredScenePresentation.Invalidate")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only the first call removes the handlers; later calls return here.
            If _disposed Then Return
            _disposed = True
            RemoveHandler _owner.ClientSizeChanged, AddressOf OnOwnerClientSizeChanged
            RemoveHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, AddressOf OnSizeProfileChanged
        End Sub

    End Class

End Namespace
