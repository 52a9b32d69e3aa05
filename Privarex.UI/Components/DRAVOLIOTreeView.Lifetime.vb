' Ties the tree's transient state to attachment and disposal. Attaching flushes a pending icon
' repaint. Detaching stops selection motion, cancels scroll interaction and clears hover and
' pressed state. Disposal also releases the renderer, the scroll adapter and an owned icon
' resolver.
Imports System
Imports Privarex.UI.Diagnostics

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOTreeView

        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()
            FlushPendingTreeIconInvalidation()
        End Sub

        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            StopSelectionMotion()
            CancelScrollInteraction()
            _interaction.ClearAll()
        End Sub

        ''' <summary>
        ''' Motion stops on both dispose paths because its runner holds callbacks into this control.
        ''' Managed resources are released only when disposing, each in its own guarded block so one
        ''' failure does not skip the rest.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            StopSelectionMotion()

            If disposing Then
                Try
                    _renderer?.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\Tree\Core\DRAVOLIOTreeView.Lifetime.vb", 50)
                End Try

                Try
                    _scroll?.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\Tree\Core\DRAVOLIOTreeView.Lifetime.vb", 56)
                End Try

                _renderer = Nothing
                _scroll = Nothing
                _lastTypography = Nothing
                DisposeOwnedIconResolver()
            End If

            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
