' Runs a loader delegate on a new background STA thread and blocks until it ends, so shell COM
' calls get a single-threaded apartment whatever the caller's thread model. An exception from the
' loader becomes Nothing.
Option Strict On
Option Explicit On

Imports System.Threading
Imports Privarex.UI.Diagnostics
Imports SkiaSharp

Namespace Platform

    Partial Friend NotInheritable Class WindowsShellImageLoader

        ''' <summary>
        ''' Runs one shell-loading operation on a dedicated STA thread.
        ''' </summary>
        Private Shared Function RunOnSta(ByVal load As Func(Of SKImage)) As SKImage

            If load Is Nothing Then Return Nothing

            Dim result As SKImage = Nothing
            Dim worker As New Thread(
            Sub()
                Try

                    result = load()

                Catch ex As Exception

                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)

                    result = Nothing

                End Try

            End Sub)

            ' As a background thread, the worker does not keep the process alive on shutdown.
            worker.IsBackground = True
            worker.SetApartmentState(ApartmentState.STA)
            worker.Start()
            ' Join blocks the caller until the worker has assigned result, so the read on the next
            ' line sees the loader's value.
            worker.Join()

            Return result

        End Function

    End Class

End Namespace
