' Immutable list of item-source entries captured together with a revision number.
Namespace DataBinding
    Friend NotInheritable Class DRAVOLIOItemsSourceSnapshot
        Private ReadOnly _items As IReadOnlyList(Of DRAVOLIOItemsSourceItem)
        Private ReadOnly _Revision As Integer

        ''' <summary>
        ''' Null input gives an empty snapshot and null entries are skipped, so Count can be smaller
        ''' than the input. For example, three entries with one Nothing give Count 2.
        ''' </summary>
        Friend Sub New(items As IEnumerable(Of DRAVOLIOItemsSourceItem), revision As Integer)
            Dim itemList As New List(Of DRAVOLIOItemsSourceItem)()
            If items IsNot Nothing Then
                For Each item As DRAVOLIOItemsSourceItem In items
                    If item IsNot Nothing Then itemList.Add(item)
                Next
            End If

            ' Copying into a new array before wrapping it means later changes to the caller's
            ' sequence do not show in the snapshot.
            _items = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOItemsSourceItem)(itemList.ToArray())
            _Revision = revision
        End Sub

        Friend ReadOnly Property Revision As Integer
            Get
                Return _Revision
            End Get
        End Property

        Friend ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOItemsSourceItem)
            Get
                Return _items
            End Get
        End Property
    End Class
End Namespace
