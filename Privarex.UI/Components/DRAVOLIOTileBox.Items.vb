' Maintains the tile list that rendering, hit testing and selection read by index. Each added item
' first gets its bitmap render snapshot refreshed, and each mutation then bumps the collection
' revision, marks the frame cache dirty and invalidates. Replace and clear also release bitmaps
' the outgoing items own, clear the selection without raising SelectionChanged, drop hover and
' press, and reset the cached layout. AddItem rejects a Nothing item while AddItems and
' ReplaceItems skip such items, and the public methods return the box so calls can be chained.
Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics

Namespace Components
Partial Public NotInheritable Class DRAVOLIOTileBox

#Region "Items Management"
    Private ReadOnly _items As New List(Of DRAVOLIOTileItem)
    ''' <summary>
    ''' Created on first access from _items.AsReadOnly, which is a live wrapper, so one instance
    ''' reflects every later add, replace and clear.
    ''' </summary>
    Private _itemsView As IReadOnlyList(Of DRAVOLIOTileItem) = Nothing

    ''' <summary>Read-only view of current items.</summary>
    Public ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOTileItem)
        Get
            If _itemsView Is Nothing Then
                _itemsView = _items.AsReadOnly()
            End If
            Return _itemsView
        End Get
    End Property

    ''' <summary>Shortcut: append <see cref="DRAVOLIOTileItem"/> and invalidate.</summary>
    Public Function AddItem(item As DRAVOLIOTileItem) As DRAVOLIOTileBox
        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
        ' The snapshot is refreshed before the item enters the list, so the first paint reads a
        ' resolved bitmap; for provider items this invokes the provider.
        PrepareItemBitmapSnapshot(item)
        _items.Add(item)
        ' Appending keeps existing indices, so selection, hover and press are left as they are.
        MarkTileCollectionChanged()
        MarkFrameCacheDirty()
        Me.InvalidateVisual()
        Return Me
    End Function
    ''' <summary>Shortcut: create and append a basic <see cref="DRAVOLIOTileItem"/>.</summary>
    Public Function AddItem(title As String, subtitle As String, bitmap As SKBitmap) As DRAVOLIOTileBox
        Return AddItem(New DRAVOLIOTileItem(title, subtitle, bitmap))
    End Function

    ''' <summary>Shortcut: create and append a basic <see cref="DRAVOLIOTileItem"/> with explicit ownership.</summary>
    Public Function AddItem(title As String, subtitle As String, bitmap As SKBitmap, takeOwnership As Boolean) As DRAVOLIOTileBox
        Return AddItem(New DRAVOLIOTileItem(title, subtitle, bitmap, takeOwnership))
    End Function

    ''' <summary>Shortcut: create and append a basic <see cref="DRAVOLIOTileItem"/> with custom bitmap disposal policy.</summary>
    Public Function AddItem(title As String, subtitle As String, bitmap As SKBitmap, bitmapDisposer As Action(Of SKBitmap)) As DRAVOLIOTileBox
        Return AddItem(New DRAVOLIOTileItem(title, subtitle, bitmap, bitmapDisposer))
    End Function

    ''' <summary>Shortcut: create and append a provider-backed <see cref="DRAVOLIOTileItem"/>.</summary>
    Public Function AddItem(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap)) As DRAVOLIOTileBox
        ' Checked here as well as in the item constructor, so the error names this method's
        ' parameter before an item is built.
        If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
        Return AddItem(New DRAVOLIOTileItem(title, subtitle, iconId, provider))
    End Function

    ''' <summary>Shortcut: create and append a provider-backed <see cref="DRAVOLIOTileItem"/> with explicit ownership.</summary>
    Public Function AddItem(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap), takeOwnership As Boolean) As DRAVOLIOTileBox
        If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
        Return AddItem(New DRAVOLIOTileItem(title, subtitle, iconId, provider, takeOwnership))
    End Function

    ''' <summary>Shortcut: create and append a provider-backed <see cref="DRAVOLIOTileItem"/> with custom provider bitmap disposal policy.</summary>
    Public Function AddItem(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap), bitmapDisposer As Action(Of SKBitmap)) As DRAVOLIOTileBox
        If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
        Return AddItem(New DRAVOLIOTileItem(title, subtitle, iconId, provider, bitmapDisposer))
    End Function

    ''' <summary>Append multiple items at once and invalidate.</summary>
    Public Function AddItems(items As IEnumerable(Of DRAVOLIOTileItem)) As DRAVOLIOTileBox
        If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
        For Each item In items
            If item IsNot Nothing Then
                PrepareItemBitmapSnapshot(item)
                _items.Add(item)
            End If
        Next
        ' One revision bump and one invalidate cover the whole batch, not one per item.
        MarkTileCollectionChanged()
        MarkFrameCacheDirty()
        Me.InvalidateVisual()
        Return Me
    End Function

    ''' <summary>Replace all items with the provided collection, reset selection/hover/press, and invalidate.</summary>
    Public Function ReplaceItems(items As IEnumerable(Of DRAVOLIOTileItem)) As DRAVOLIOTileBox
        If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
        ' Outgoing items release only the bitmaps their disposal contract owns; the items
        ' themselves are not disposed, so callers can keep using them.
        ReleaseOwnedBitmapResourcesForItems(_items)
        _items.Clear()
        For Each item In items
            If item IsNot Nothing Then
                PrepareItemBitmapSnapshot(item)
                _items.Add(item)
            End If
        Next
        MarkTileCollectionChanged()
        ' Selection is cleared with raiseChanged and invalidate set to False: no SelectionChanged
        ' is raised, and the single InvalidateVisual below does the repaint.
        SetSelectionInternal(Guid.Empty, Nothing, False, False)
        _hoverIndex = -1
        _pressedIndex = -1
        ResetLayoutCache()
        MarkFrameCacheDirty()
        Me.InvalidateVisual()
        Return Me
    End Function

    ''' <summary>Clear all items, reset selection/hover/press, and invalidate.</summary>
    Public Function ClearItems() As DRAVOLIOTileBox
        ReleaseOwnedBitmapResourcesForItems(_items)
        _items.Clear()
        MarkTileCollectionChanged()
        SetSelectionInternal(Guid.Empty, Nothing, False, False)
        _hoverIndex = -1
        _pressedIndex = -1
        ResetLayoutCache()
        MarkFrameCacheDirty()
        Me.InvalidateVisual()
        Return Me
    End Function

    Private Shared Sub PrepareItemBitmapSnapshot(item As DRAVOLIOTileItem)
        If item Is Nothing Then Return
        item.RefreshBitmapRenderSnapshot()
    End Sub

    Private Shared Sub ReleaseOwnedBitmapResourcesForItems(items As IEnumerable(Of DRAVOLIOTileItem))
        If items Is Nothing Then Return
        For Each item In items
            If item Is Nothing Then Continue For
            ' Each release is isolated so one failing disposer does not stop the remaining items
            ' from being released.
            Try
                item.ReleaseOwnedBitmapResources()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        Next
    End Sub

    Private Sub MarkTileCollectionChanged()
        ' After the change, the motion indices may point at different items, so any selection
        ' animation is stopped first.
        StopSelectionMotion()
        ' The revision wraps from Integer.MaxValue to 0 because incrementing past it would
        ' overflow. Dropping the plan forces the next render to request a new one.
        If _itemCollectionRevision = Integer.MaxValue Then
            _itemCollectionRevision = 0
        Else
            _itemCollectionRevision += 1
        End If
        _lastVirtualizationPlan = Nothing
    End Sub

#End Region

End Class
End Namespace
