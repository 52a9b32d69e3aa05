' Disposal stops the press pulse and closes the menu, then disposes the renderer in a separate
' guard, so a failing cleanup step does not stop the next one or the base disposal.
Imports Privarex.UI.Diagnostics

Namespace Components
Partial Public NotInheritable Class DRAVOLIOSplitButton

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Try
                StopPressMotion(True)
                CloseMenu()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try

            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
