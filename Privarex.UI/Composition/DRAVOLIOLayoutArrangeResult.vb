' Accumulates the placements and scroll requests produced by one Arrange pass, in the order they
' are added, and discards nulls.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Composition
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutArrangeResult
        Private ReadOnly _placements As New List(Of DRAVOLIOLayoutPlacement)()
        Private ReadOnly _scrollRequests As New List(Of DRAVOLIOLayoutScrollRequest)()

        Public Sub New()
        End Sub

        Friend Sub Add(placement As DRAVOLIOLayoutPlacement)
            If placement IsNot Nothing Then
                _placements.Add(placement)
            End If
        End Sub

        ''' <summary>
        ''' Merges a child layout's result by copying its snapshots in order, and ignores a null
        ''' argument.
        ''' </summary>
        Friend Sub AddRange(other As DRAVOLIOLayoutArrangeResult)
            If other Is Nothing Then
                Return
            End If

            For Each placement In other.Placements
                Add(placement)
            Next

            For Each scrollRequest In other.ScrollRequests
                AddScrollRequest(scrollRequest)
            Next
        End Sub

        Friend Sub AddScrollRequest(request As DRAVOLIOLayoutScrollRequest)
            If request IsNot Nothing Then
                _scrollRequests.Add(request)
            End If
        End Sub

        ''' <summary>
        ''' Each read returns a new array copy, so callers cannot change the internal list and later
        ''' additions do not affect a snapshot they hold.
        ''' </summary>
        Friend ReadOnly Property Placements As DRAVOLIOLayoutPlacement()
            Get
                Return _placements.ToArray()
            End Get
        End Property

        Friend ReadOnly Property ScrollRequests As DRAVOLIOLayoutScrollRequest()
            Get
                Return _scrollRequests.ToArray()
            End Get
        End Property
    End Class
End Namespace
