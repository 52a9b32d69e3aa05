' Holds one immutable row of the property grid's render list: either a category header or a
' property entry. Each row carries its display strings and the pixel rectangles for the whole row
' and for its name and value cells. Every value is fixed at construction and exposed only through
' read-only properties.
Namespace Components
    Friend NotInheritable Class DRAVOLIOPropertyGridRenderRow
        ''' <summary>
        ''' Null strings are stored as empty, so readers can measure or draw them without null
        ''' checks. The category-only arguments default to zero items and expanded, so entry rows
        ''' can leave them out.
        ''' </summary>
        Friend Sub New(
            isCategory As Boolean,
            entryIndex As Integer,
            category As String,
            name As String,
            valueText As String,
            kindName As String,
            isEditable As Boolean,
            rowRectPx As SkiaSharp.SKRect,
            nameRectPx As SkiaSharp.SKRect,
            valueRectPx As SkiaSharp.SKRect,
            Optional categoryItemCount As Integer = 0,
            Optional isCategoryCollapsed As Boolean = False)
            Me.IsCategory = isCategory
            ' EntryIndex is stored as given, with no range check.
            Me.EntryIndex = entryIndex
            Me.Category = If(category, String.Empty)
            Me.Name = If(name, String.Empty)
            Me.ValueText = If(valueText, String.Empty)
            Me.KindName = If(kindName, String.Empty)
            Me.IsEditable = isEditable
            Me.RowRectPx = rowRectPx
            Me.NameRectPx = nameRectPx
            Me.ValueRectPx = valueRectPx
            ' A negative count is stored as 0.
            Me.CategoryItemCount = Math.Max(0, categoryItemCount)
            Me.IsCategoryCollapsed = isCategoryCollapsed
        End Sub

        Friend ReadOnly Property IsCategory As Boolean
        Friend ReadOnly Property EntryIndex As Integer
        Friend ReadOnly Property Category As String
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property ValueText As String
        Friend ReadOnly Property KindName As String
        Friend ReadOnly Property IsEditable As Boolean
        Friend ReadOnly Property RowRectPx As SkiaSharp.SKRect
        Friend ReadOnly Property NameRectPx As SkiaSharp.SKRect
        Friend ReadOnly Property ValueRectPx As SkiaSharp.SKRect
        Friend ReadOnly Property CategoryItemCount As Integer
        Friend ReadOnly Property IsCategoryCollapsed As Boolean
    End Class
End Namespace
