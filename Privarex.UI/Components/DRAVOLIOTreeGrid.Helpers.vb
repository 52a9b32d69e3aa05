' Declares the private state types the tree grid works with: column state, row state, the
' flattened visible row with its depth, the hit rectangles recorded while drawing, and the
' descriptor that the source paths build before rows are created. Parent and Children are linked
' by the code that places a row. Both the row and descriptor constructors normalize each cell
' value as they copy it.
Namespace Components
    Partial Public NotInheritable Class DRAVOLIOTreeGrid
        Private NotInheritable Class TreeGridColumnState
            Friend Sub New(key As String, header As String, widthWeight As Single)
                Me.Key = key
                Me.Header = header
                Me.WidthWeight = widthWeight
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Header As String
            Friend Property WidthWeight As Single
        End Class

        ''' <summary>
        ''' Copies the values into a new list, so later changes to the caller's sequence do not
        ''' reach the row. The label is stored as given, so callers normalize it first.
        ''' </summary>
        Private NotInheritable Class TreeGridRowState
            Friend Sub New(key As String,
                           label As String,
                           values As IEnumerable(Of String),
                           expanded As Boolean)
                Me.Key = key
                Me.Label = label
                Me.Values = New List(Of String)()
                If values IsNot Nothing Then
                    For Each value In values
                        Me.Values.Add(DRAVOLIOTreeGridPolicy.NormalizeCellText(value))
                    Next
                End If
                Me.Children = New List(Of TreeGridRowState)()
                Me.Expanded = expanded
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Label As String
            Friend ReadOnly Property Values As List(Of String)
            Friend ReadOnly Property Children As List(Of TreeGridRowState)
            Friend Property Parent As TreeGridRowState
            Friend Property Expanded As Boolean
        End Class

        ''' <summary>
        ''' One entry of the flattened projection; Depth is the nesting level used for indent and
        ''' guide lines.
        ''' </summary>
        Private NotInheritable Class VisibleTreeGridRow
            Friend Sub New(row As TreeGridRowState, depth As Integer)
                Me.Row = row
                Me.Depth = depth
            End Sub

            Friend ReadOnly Property Row As TreeGridRowState
            Friend ReadOnly Property Depth As Integer
        End Class

        ''' <summary>
        ''' Rectangles from the most recent render, used by pointer hit tests; a click in
        ''' ExpanderRect toggles the row.
        ''' </summary>
        Private NotInheritable Class TreeGridRowHit
            Friend Sub New(rowKey As String, rect As SkiaSharp.SKRect, expanderRect As SkiaSharp.SKRect)
                Me.RowKey = rowKey
                Me.Rect = rect
                Me.ExpanderRect = expanderRect
            End Sub

            Friend ReadOnly Property RowKey As String
            Friend ReadOnly Property Rect As SkiaSharp.SKRect
            Friend ReadOnly Property ExpanderRect As SkiaSharp.SKRect
        End Class


        ''' <summary>
        ''' Immutable input for ReplaceRowsFromSource and the incremental paths; ParentKey is empty
        ''' for a root.
        ''' </summary>
        Private NotInheritable Class TreeGridSourceDescriptor
            Friend Sub New(key As String,
                           parentKey As String,
                           label As String,
                           values As IEnumerable(Of String),
                           expanded As Boolean)
                Me.Key = key
                Me.ParentKey = parentKey
                Me.Label = label
                Me.Values = New List(Of String)()
                If values IsNot Nothing Then
                    For Each value In values
                        Me.Values.Add(DRAVOLIOTreeGridPolicy.NormalizeCellText(value))
                    Next
                End If
                Me.Expanded = expanded
            End Sub

            Friend ReadOnly Property Key As String
            Friend ReadOnly Property ParentKey As String
            Friend ReadOnly Property Label As String
            Friend ReadOnly Property Values As List(Of String)
            Friend ReadOnly Property Expanded As Boolean
        End Class

    End Class
End Namespace
