Imports System.Globalization

Namespace DataBinding
''' <summary>
''' List-first data source adapter backed by a snapshot of caller-provided items.
''' </summary>
Friend NotInheritable Class DRAVOLIOListItemsSource
  Implements IMASItemsSource

  ''' <summary>
  ''' Holds its own list of the caller's items. Later changes to the source enumerable are not seen
  ''' until ReplaceItems is called.
  ''' </summary>
  Private ReadOnly _items As List(Of Object)
  Private ReadOnly _keySelector As Func(Of Object, String)
  ''' <summary>
  ''' After the constructor this is 1, since the initial fill also increments it.
  ''' </summary>
  Private _revision As Integer
  Private _batchDepth As Integer

  ''' <summary>
  ''' Creates a list-source snapshot from a caller-provided enumerable.
  ''' </summary>
  Private Sub New(ByVal items As System.Collections.IEnumerable,
                  ByVal keySelector As Func(Of Object, String))
    _items = New List(Of Object)()
    _keySelector = keySelector
    ' No Changed event is raised here, because no handler can be attached before construction
    ' finishes.
    ReplaceItemsCore(items, False, "Initial list-source snapshot.")
  End Sub

  ''' <summary>
  ''' Creates a list-source snapshot from a caller-provided enumerable.
  ''' </summary>
  Friend Shared Function FromEnumerable(ByVal items As System.Collections.IEnumerable,
                                        Optional ByVal keySelector As Func(Of Object, String) = Nothing) As DRAVOLIOListItemsSource
    Return New DRAVOLIOListItemsSource(items, keySelector)
  End Function

  ''' <summary>
  ''' Number of items in the snapshot.
  ''' </summary>
  Friend ReadOnly Property Count As Integer Implements IMASItemsSource.Count
    Get
      Return _items.Count
    End Get
  End Property

  ''' <summary>
  ''' Monotonic revision incremented on item mutations.
  ''' </summary>
  Friend ReadOnly Property Revision As Integer Implements IMASItemsSource.Revision
    Get
      Return _revision
    End Get
  End Property

  ''' <summary>
  ''' Gets the underlying row object by index.
  ''' </summary>
  Friend Function GetItem(ByVal index As Integer) As Object Implements IMASItemsSource.GetItem
    ' Out of range returns Nothing, which cannot be told apart from a stored Nothing item.
    If index < 0 OrElse index >= _items.Count Then Return Nothing
    Return _items(index)
  End Function

  ''' <summary>
  ''' Gets a stable key by index.
  ''' </summary>
  Friend Function GetStableKey(ByVal index As Integer) As String Implements IMASItemsSource.GetStableKey
    If index < 0 OrElse index >= _items.Count Then Return String.Empty
    Return ResolveStableKey(_items(index), index)
  End Function

  ''' <summary>
  ''' Creates a minimal snapshot of items and metadata.
  ''' </summary>
  Friend Function Snapshot() As DRAVOLIOItemsSourceSnapshot Implements IMASItemsSource.Snapshot
    Dim items As New List(Of DRAVOLIOItemsSourceItem)()
    For i As Integer = 0 To _items.Count - 1
      items.Add(New DRAVOLIOItemsSourceItem(ResolveStableKey(_items(i), i), _items(i)))
    Next
    Return New DRAVOLIOItemsSourceSnapshot(items, _revision)
  End Function

  ''' <summary>
  ''' Replaces the full snapshot.
  ''' </summary>
  Friend Sub ReplaceItems(ByVal items As System.Collections.IEnumerable,
                          Optional ByVal reason As String = "")
    ReplaceItemsCore(items, True, reason)
  End Sub

  ''' <summary>
  ''' Adds one item to the snapshot.
  ''' </summary>
  Friend Sub Add(ByVal item As Object)
    _items.Add(item)
    ' The key is resolved after the add, so the positional fallback uses the new last index, e.g.
    ' "item:4" for a fifth item.
    TouchAndRaise(New DRAVOLIODataSourceChangeRecord(DRAVOLIODataSourceChangeKind.Add, _items.Count - 1, -1, 1,
                                                ResolveStableKey(item, _items.Count - 1), ""))
  End Sub

  ''' <summary>
  ''' Removes an item at an index.
  ''' </summary>
  Friend Function RemoveAt(ByVal index As Integer) As Boolean
    If index < 0 OrElse index >= _items.Count Then Return False
    ' The key is read before removal because the fallback key depends on the index. Without a key
    ' selector, every later item's key shifts down by one.
    Dim stableKey As String = ResolveStableKey(_items(index), index)
    _items.RemoveAt(index)
    TouchAndRaise(New DRAVOLIODataSourceChangeRecord(DRAVOLIODataSourceChangeKind.Remove, index, -1, 1, stableKey, ""))
    Return True
  End Function

  ''' <summary>
  ''' Replaces an item at an index.
  ''' </summary>
  Friend Function ReplaceAt(ByVal index As Integer, ByVal item As Object) As Boolean
    If index < 0 OrElse index >= _items.Count Then Return False
    _items(index) = item
    TouchAndRaise(New DRAVOLIODataSourceChangeRecord(DRAVOLIODataSourceChangeKind.Replace, index, -1, 1,
                                                ResolveStableKey(item, index), ""))
    Return True
  End Function

  ''' <summary>
  ''' Finds an item index by stable key.
  ''' </summary>
  Friend Function IndexOfStableKey(ByVal stableKey As String) As Integer
    Dim target As String = (If(stableKey, String.Empty)).Trim()
    If target.Length = 0 Then Return -1
    For i As Integer = 0 To _items.Count - 1
      ' Linear, case-insensitive scan; if the selector yields duplicate keys, the first index
      ' wins.
      If String.Equals(ResolveStableKey(_items(i), i), target, StringComparison.OrdinalIgnoreCase) Then Return i
    Next
    Return -1
  End Function

  ''' <summary>
  ''' Moves an item to a new index.
  ''' </summary>
  Friend Function Move(ByVal oldIndex As Integer,
                       ByVal newIndex As Integer) As Boolean
    If oldIndex < 0 OrElse oldIndex >= _items.Count Then Return False
    If _items.Count = 0 Then Return False
    ' The target is clamped and counts positions after the removal. Example: A,B,C,D with Move(0,
    ' 2) gives B,C,A,D, and Move(1, 99) puts B last.
    Dim safeNewIndex As Integer = Math.Max(0, Math.Min(newIndex, _items.Count - 1))
    If safeNewIndex = oldIndex Then Return True

    Dim item As Object = _items(oldIndex)
    Dim stableKey As String = ResolveStableKey(item, oldIndex)
    _items.RemoveAt(oldIndex)
    _items.Insert(safeNewIndex, item)
    ' The reported key is taken at the old index, so a positional fallback key names where the
    ' item was.
    TouchAndRaise(New DRAVOLIODataSourceChangeRecord(DRAVOLIODataSourceChangeKind.Move, safeNewIndex, oldIndex, 1, stableKey, ""))
    Return True
  End Function

  ''' <summary>
  ''' Starts a batch operation; controls may defer effect processing until source changes end.
  ''' </summary>
  Friend Sub BeginBatch(Optional ByVal reason As String = "")
    _batchDepth += 1
    ' BatchBegin bypasses TouchAndRaise, so it does not advance Revision.
    RaiseChanged(New DRAVOLIODataSourceChangeRecord(DRAVOLIODataSourceChangeKind.BatchBegin, -1, -1, 0, "", reason))
  End Sub

  ''' <summary>
  ''' Ends a batch operation.
  ''' </summary>
  Friend Sub EndBatch(Optional ByVal reason As String = "")
    If _batchDepth > 0 Then
      _batchDepth -= 1
      ' Every matched EndBatch raises BatchEnd, including the inner ones of nested batches.
      ' Unmatched calls do nothing.
      TouchAndRaise(New DRAVOLIODataSourceChangeRecord(DRAVOLIODataSourceChangeKind.BatchEnd, -1, -1, 0, "", reason))
    End If
  End Sub

  ''' <summary>
  ''' Replaces all items and increments revision.
  ''' </summary>
  Private Sub ReplaceItemsCore(ByVal items As System.Collections.IEnumerable,
                               ByVal raiseChange As Boolean,
                               ByVal reason As String)
    _items.Clear()
    If items IsNot Nothing Then
      For Each item As Object In items
        _items.Add(item)
      Next
    End If
    _revision += 1
    ' Reset is raised directly rather than through TouchAndRaise, so ReplaceItems notifies even
    ' inside a batch.
    If raiseChange Then RaiseChanged(DRAVOLIODataSourceChangeRecord.Reset(reason))
  End Sub

  ''' <summary>
  ''' Increments revision and raises Changed when batching is not active.
  ''' </summary>
  Private Sub TouchAndRaise(ByVal change As DRAVOLIODataSourceChangeRecord)
    _revision += 1
    ' Inside a batch Revision still advances, but individual change records are not raised.
    ' Listeners see only BatchEnd and must resynchronise from the source.
    If _batchDepth <= 0 OrElse change Is Nothing OrElse change.Kind = DRAVOLIODataSourceChangeKind.BatchEnd Then
      RaiseChanged(change)
    End If
  End Sub

  Public Event Changed As EventHandler(Of DRAVOLIOItemsSourceChangedEventArgs) Implements IMASItemsSource.Changed

  ''' <summary>
  ''' Raises controller update event.
  ''' </summary>
  Private Sub RaiseChanged(ByVal change As DRAVOLIODataSourceChangeRecord)
    Try
      ' A handler exception is swallowed. The mutation has already happened and is not undone.
      ' Handlers after the throwing one in the invocation list are not called for that change.
      RaiseEvent Changed(Me, New DRAVOLIOItemsSourceChangedEventArgs(change))
    Catch ex As Exception
      Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOListItemsSource.Changed", "RaiseChanged")
    End Try
  End Sub

  ''' <summary>
  ''' Resolves a stable key. Key selector wins, otherwise a clear item:index fallback is used.
  ''' </summary>
  Private Function ResolveStableKey(ByVal item As Object,
                                    ByVal index As Integer) As String
    If _keySelector IsNot Nothing Then
      Try
        ' A selector result is trimmed. A result of Nothing or whitespace, or a thrown exception,
        ' falls back to the positional key for that item.
        Dim selected As String = (If(_keySelector(item), String.Empty)).Trim()
        If selected.Length > 0 Then Return selected
      Catch ex As Exception
        Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOListItemsSource.ResolveStableKey", "ResolveStableKey")
      End Try
    End If

    ' Positional keys change when items move or are removed, so they stay stable only while the
    ' order is unchanged.
    Return "item:" & Math.Max(0, index).ToString(CultureInfo.InvariantCulture)
  End Function
End Class
End Namespace
