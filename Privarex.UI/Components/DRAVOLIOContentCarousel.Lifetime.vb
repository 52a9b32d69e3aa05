' Handles teardown. Detaching stops any selection animation and clears hover and press state.
' Disposing stops the animation and releases the primitives painter, and each step is guarded
' separately so one failure does not skip the next step or the base disposal.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Diagnostics

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOContentCarousel

        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()

            CancelSelectionMotion()
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' Managed cleanup runs only when disposing is true; the base Dispose call sits outside the
        ''' guards and runs on both paths.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try
                    CancelSelectionMotion()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, NameOf(DRAVOLIOContentCarousel) & "." & NameOf(Dispose) & ".CancelSelectionMotion", NameOf(Dispose))
                End Try

                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, NameOf(DRAVOLIOContentCarousel) & "." & NameOf(Dispose) & ".Primitives", NameOf(Dispose))
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        Friend Function CreateContentCarouselReadinessManifest() As DRAVOLIOContentCarouselReadinessManifest
            Return DRAVOLIOContentCarouselReadinessManifest.CreateDefault()
        End Function

    End Class

End Namespace
