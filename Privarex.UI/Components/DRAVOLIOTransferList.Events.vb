' Declares the two public change notifications of the transfer list and the private helpers that
' raise them. Selection and item changes elsewhere in the class call these helpers rather than
' raising the events directly. An exception thrown by a subscriber is caught here and handed to
' the exception silencer with an event and method label, so it does not leave the calling mutation
' half finished.
Imports System
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOTransferList
        Inherits DRAVOLIOControlBase

#Region "Events"
        ''' <summary>
        ''' Occurs when list selection changes.
        ''' </summary>
        Public Event SelectionChanged As EventHandler

        ''' <summary>
        ''' Occurs when item movement completes.
        ''' </summary>
        Public Event ItemsTransferred As EventHandler
#End Region

#Region "Runtime State"
        ''' <summary>
        ''' Raises listener notification safely.
        ''' </summary>
        Private Sub RaiseSelectionChangedSafe()
            Try
                ' The sender is the list itself and the arguments are empty, so subscribers read
                ' the new state through the public index and item properties.
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTransferList.SelectionChanged", "RaiseSelectionChangedSafe", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\TransferList\DRAVOLIOTransferList.Events.vb", 29)
            End Try
        End Sub

        ''' <summary>
        ''' Raises listener notification safely.
        ''' </summary>
        Private Sub RaiseItemsTransferredSafe()
            Try
                ' In every path that raises both events, this one follows SelectionChanged, so
                ' listeners see the selection update before the transfer notice.
                RaiseEvent ItemsTransferred(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTransferList.ItemsTransferred", "RaiseItemsTransferredSafe", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\TransferList\DRAVOLIOTransferList.Events.vb", 37)
            End Try
        End Sub
#End Region

    End Class

End Namespace
