' Holds the immutable result of one grouping pass: the normalized group column key, the ordered
' buckets and the total number of grouped rows. The shared Empty instance stands for no grouping,
' and IsActive is True only with a key and at least one bucket.
Imports System.Collections.ObjectModel

Namespace Components
Friend NotInheritable Class DRAVOLIODataViewGroupingSnapshot

    Private ReadOnly _buckets As IReadOnlyList(Of DRAVOLIODataViewGroupBucket)

    Friend Shared ReadOnly Empty As New DRAVOLIODataViewGroupingSnapshot(String.Empty, Array.Empty(Of DRAVOLIODataViewGroupBucket)(), 0)

    Friend ReadOnly Property GroupColumnKey As String

    Friend ReadOnly Property Buckets As IReadOnlyList(Of DRAVOLIODataViewGroupBucket)
        Get
            Return Me._buckets
        End Get
    End Property

    Friend ReadOnly Property GroupCount As Integer
        Get
            Return Me._buckets.Count
        End Get
    End Property

    Friend ReadOnly Property TotalRowCount As Integer

    Friend ReadOnly Property IsActive As Boolean
        Get
            Return Me.GroupColumnKey.Length > 0 AndAlso Me.GroupCount > 0
        End Get
    End Property

    Friend Sub New(groupColumnKey As String,
                   buckets As IEnumerable(Of DRAVOLIODataViewGroupBucket),
                   totalRowCount As Integer)
        Dim resolvedGroupColumnKey As String = (If(groupColumnKey, String.Empty)).Trim()
        Me.GroupColumnKey = If(resolvedGroupColumnKey.Length = 0, String.Empty, DRAVOLIODataGridColumn.NormalizeKey(resolvedGroupColumnKey))
        ' Buckets are copied into a new list behind a read-only wrapper, so later changes to the
        ' caller's sequence do not reach the snapshot; a null sequence gives no buckets.
        Me._buckets = New ReadOnlyCollection(Of DRAVOLIODataViewGroupBucket)(New List(Of DRAVOLIODataViewGroupBucket)(If(buckets, Array.Empty(Of DRAVOLIODataViewGroupBucket)())))
        Me.TotalRowCount = Math.Max(0, totalRowCount)
    End Sub

End Class
End Namespace
