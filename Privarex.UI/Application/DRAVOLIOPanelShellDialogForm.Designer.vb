Imports Privarex.UI.Diagnostics

Namespace Application
Partial Class DRAVOLIOPanelShellDialogForm
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _isClosingDialog = True

            Try
                _sceneHost?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "DRAVOLIOPanelShellDialogForm.Dispose.SceneHost"
                )
            Finally
                _isHostDisposed = True
            End Try

            Try
                _app?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "DRAVOLIOPanelShellDialogForm.Dispose.Application"
                )
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
