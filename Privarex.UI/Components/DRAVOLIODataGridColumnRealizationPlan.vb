Imports System.Collections.Generic

Namespace Components

    ''' <summary>
    ''' Which columns a layout pass placed: pinned columns first, then the scrollable columns of
    ''' the visible window (with overscan), in column order.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridColumnRealizationPlan
        Friend Shared ReadOnly Empty As New DRAVOLIODataGridColumnRealizationPlan(New List(Of Integer)(), -1, -1, 0F)

        Private ReadOnly _realizedColumnIndexes As IReadOnlyList(Of Integer)

        Friend Sub New(realizedColumnIndexes As IEnumerable(Of Integer),
                       firstScrollableColumnIndex As Integer,
                       lastScrollableColumnIndex As Integer,
                       overscanPx As Single)
            _realizedColumnIndexes = If(realizedColumnIndexes Is Nothing, New List(Of Integer)(), New List(Of Integer)(realizedColumnIndexes)).AsReadOnly()
        End Sub

        Friend ReadOnly Property RealizedColumnIndexes As IReadOnlyList(Of Integer)
            Get
                Return _realizedColumnIndexes
            End Get
        End Property

    End Class

End Namespace
