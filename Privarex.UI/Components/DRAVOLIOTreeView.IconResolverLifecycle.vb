' Manages the icon resolver's change notifications and ownership. An icon change sets a pending
' flag, which is flushed as a repaint posted to the UI thread only while runtime services are
' bound. A change raised before binding is replayed later by BindControlRuntimeServices or
' OnAttached. The resolver is disposed only when the tree was told it owns it.
Imports System
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOTreeView

        ''' <summary>
        ''' Detaches first so repeated calls never leave a duplicate handler. A resolver without the
        ''' invalidation interface simply gets no subscription.
        ''' </summary>
        Private Sub AttachIconResolverEvents()
            DetachIconResolverEvents()

            _iconInvalidationSource = TryCast(_iconResolver, IMASIconInvalidationSource)

            If _iconInvalidationSource IsNot Nothing Then
                AddHandler _iconInvalidationSource.IconChanged, AddressOf OnTreeIconChanged
            End If
        End Sub

        ''' <summary>
        ''' A failed removal is swallowed and the source is cleared anyway, so disposal paths do not
        ''' throw here.
        ''' </summary>
        Private Sub DetachIconResolverEvents()
            If _iconInvalidationSource IsNot Nothing Then
                Try
                    RemoveHandler _iconInvalidationSource.IconChanged, AddressOf OnTreeIconChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(DetachIconResolverEvents), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\Tree\Core\DRAVOLIOTreeView.IconResolverLifecycle.vb", 45)
                End Try
                _iconInvalidationSource = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Unbinding with Nothing cancels any active scroll interaction first, since scroll repeats
        ''' post through these services. A new binding immediately flushes any icon change that
        ''' arrived while unbound.
        ''' </summary>
        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices)
            If services Is Nothing AndAlso _scroll IsNot Nothing Then
                _scroll.CancelInteraction()
            End If
            _runtimeServices = services
            FlushPendingTreeIconInvalidation()
        End Sub

        Private Sub BindControlRuntimeServices_Interface(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            BindControlRuntimeServices(services)
        End Sub

        ''' <summary>
        ''' The flag holds the change until a post is possible.
        ''' </summary>
        Private Sub OnTreeIconChanged(sender As Object, e As EventArgs)
            _pendingIconInvalidation = True
            FlushPendingTreeIconInvalidation()
        End Sub

        Private Sub FlushPendingTreeIconInvalidation()
            If Not _pendingIconInvalidation OrElse _runtimeServices Is Nothing Then Return

            ' The flag is cleared inside the posted action, just before the repaint.
            _runtimeServices.PostToUiThread(Sub()
                                                _pendingIconInvalidation = False
                                                InvalidateVisual()
                                            End Sub, NameOf(DRAVOLIOTreeView) & ".IconChanged")
        End Sub

        ''' <summary>
        ''' Always detaches events. A resolver supplied without ownership is only forgotten, while
        ''' an owned one is disposed if it is disposable, with failures swallowed.
        ''' </summary>
        Private Sub DisposeOwnedIconResolver()
            DetachIconResolverEvents()

            If Not _ownsIconResolver Then
                _iconResolver = Nothing
                Return
            End If

            Dim disposable = TryCast(_iconResolver, IDisposable)
            If disposable IsNot Nothing Then
                Try
                    disposable.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(DisposeOwnedIconResolver), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\Tree\Core\DRAVOLIOTreeView.IconResolverLifecycle.vb", 93)
                End Try
            End If

            _iconResolver = Nothing
        End Sub

    End Class

End Namespace
