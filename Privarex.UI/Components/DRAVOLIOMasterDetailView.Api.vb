' Public API of the master/detail view: a factory, the title, read-only selection queries, and
' chainable methods that edit the item list or move the selection. Every method that changes items
' first drops any bound items source, so manual edits and source projection never mix. Each such
' method then requests a size layout refresh, repaints and raises MasterDetailChanged. Selection
' moves go through MoveBy and SetSelectedIndex in the input part, which keep the top row in step
' and start the selection slide.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports SkiaSharp

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        ''' <summary>
        ''' Sets the backing field directly, so creating a view raises no layout refresh, repaint or
        ''' event. The title still passes through the same NormalizeTitle as the setter.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOMasterDetailView
            Return New DRAVOLIOMasterDetailView() With {
                ._title = DRAVOLIOMasterDetailViewPolicy.NormalizeTitle(title)
            }
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOMasterDetailViewPolicy.NormalizeTitle(value)
                ' The new value is normalized first and then compared ordinally. Assigning a value
                ' that normalizes to the current title does nothing and costs no layout pass.
                If Not String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    _title = normalized
                    RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOMasterDetailView) & "." & NameOf(Title))
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        Public ReadOnly Property SelectedItemKey As String
            Get
                ' Covers the -1 "no selection" value and any index past the end. Callers get an
                ' empty string rather than an exception.
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then
                    Return String.Empty
                End If
                Return _items(_selectedIndex).Key
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                Return DRAVOLIOMasterDetailViewPolicy.BuildSummary(ItemCount, _selectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' Copies the keys into a new list before wrapping it, so the returned collection does not
        ''' follow later edits to the items.
        ''' </summary>
        Public Function GetItemKeys() As IReadOnlyList(Of String)
            Dim keys As List(Of String) = New List(Of String)()
            For Each item As MasterDetailItemState In _items
                keys.Add(item.Key)
            Next
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(keys)
        End Function

        Public Function AddItem(itemKey As String, title As String, Optional subtitle As String = Nothing, Optional detailTitle As String = Nothing, Optional detailText As String = Nothing, Optional badgeText As String = Nothing) As DRAVOLIOMasterDetailView
            ' Runs before the capacity and duplicate checks, so even a rejected add detaches a
            ' bound source and clears the status message.
            ClearMasterDetailSourceLinkForManualMutation()
            ClearMasterDetailStatusState(NameOf(DRAVOLIOMasterDetailView) & "." & NameOf(AddItem))
            ' Manual lists are capped at 96 items. Further adds are ignored but still return Me,
            ' so call chains keep working.
            If _items.Count >= 96 Then
                Return Me
            End If
            ' Count + 1 is the 1-based position the item would take. It is passed to NormalizeKey
            ' together with the fallback prefix.
            Dim normalizedKey As String = DRAVOLIOMasterDetailViewPolicy.NormalizeKey(itemKey, "item", _items.Count + 1)
            ' A key that already exists after normalization (ordinal compare) is ignored; the
            ' existing item is not replaced.
            If FindItemIndex(normalizedKey) >= 0 Then
                Return Me
            End If

            _items.Add(New MasterDetailItemState(normalizedKey, DRAVOLIOMasterDetailViewPolicy.NormalizeItemTitle(title), DRAVOLIOMasterDetailViewPolicy.NormalizeSubtitle(subtitle), DRAVOLIOMasterDetailViewPolicy.NormalizeDetailTitle(detailTitle, title), DRAVOLIOMasterDetailViewPolicy.NormalizeDetailText(detailText), DRAVOLIOMasterDetailViewPolicy.NormalizeBadgeText(badgeText)))
            ' The first item added becomes selected. The field is set directly, so no
            ' SelectedItemChanged is raised for it.
            If _selectedIndex < 0 Then _selectedIndex = 0
            StopSelectionMotion()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOMasterDetailView) & "." & NameOf(AddItem))
            InvalidateVisual()
            RaiseMasterDetailChangedSafe()
            Return Me
        End Function

        Public Function ClearItems() As DRAVOLIOMasterDetailView
            ClearMasterDetailSourceLinkForManualMutation()
            _items.Clear()
            _hits.Clear()
            ' All index state returns to its empty values: -1 for selection, hover and press, and
            ' the viewport goes back to row 0.
            _selectedIndex = -1
            _hoverIndex = -1
            _pressedIndex = -1
            _topIndex = 0
            StopSelectionMotion()
            SetMasterDetailEmptyState("No master items yet", NameOf(DRAVOLIOMasterDetailView) & "." & NameOf(ClearItems))
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOMasterDetailView) & "." & NameOf(ClearItems))
            InvalidateVisual()
            RaiseMasterDetailChangedSafe()
            Return Me
        End Function

        Public Function SelectItem(itemKey As String) As Boolean
            Dim index As Integer = FindItemIndex(itemKey)
            ' An unknown key returns False and leaves the selection alone. A known key raises
            ' SelectedItemChanged only if it differs from the current selection.
            If index < 0 Then Return False
            SetSelectedIndex(index, True)
            Return True
        End Function

        Public Function MovePrevious() As DRAVOLIOMasterDetailView
            MoveBy(-1)
            Return Me
        End Function

        Public Function MoveNext() As DRAVOLIOMasterDetailView
            MoveBy(1)
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOMasterDetailView
            Title = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOMasterDetailView
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class

End Namespace
