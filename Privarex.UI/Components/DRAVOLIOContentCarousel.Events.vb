' Declares the carousel's two change notifications and the wrappers that raise them. An exception
' thrown by any subscriber goes to the exception silencer, tagged with the event and raiser name,
' instead of propagating back into the carousel code that triggered it.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Diagnostics

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOContentCarousel

        Public Event ContentCarouselChanged As EventHandler
        Public Event SelectedItemChanged As EventHandler

        ''' <summary>
        ''' Raised after items are added or cleared, once the list and the layout and repaint
        ''' requests are already updated.
        ''' </summary>
        Private Sub RaiseContentCarouselChangedSafe()
            Try
                RaiseEvent ContentCarouselChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOContentCarousel) & "." & NameOf(ContentCarouselChanged), NameOf(RaiseContentCarouselChangedSafe))
            End Try
        End Sub

        Private Sub RaiseSelectedItemChangedSafe()
            Try
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOContentCarousel) & "." & NameOf(SelectedItemChanged), NameOf(RaiseSelectedItemChangedSafe))
            End Try
        End Sub

    End Class

End Namespace
