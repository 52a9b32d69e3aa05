' Immutable snapshot types describe a master-detail view. There is a versioned public snapshot
' with a title, a selected key, a top index and an item list. Each item snapshot carries its key,
' its texts and a badge. Two internal records cover the Normal, Empty and Faulted content state
' and the window of realized items. Each constructor clamps its numbers, routes strings through
' DRAVOLIOMasterDetailViewPolicy and copies incoming sequences into new lists, so later changes to
' the caller's collection do not reach the snapshot. The getters only return values that were
' normalized once at construction.
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Snapshot versionado de DRAVOLIOMasterDetailView.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOMasterDetailViewSnapshot

        ''' <summary>
        ''' These fields are assigned only in the constructor, so every getter returns the clamped
        ''' or normalized value computed there.
        ''' </summary>
        Private ReadOnly _Version As Integer
        Private ReadOnly _Title As String
        Private ReadOnly _SelectedItemKey As String
        Private ReadOnly _TopIndex As Integer
        Private ReadOnly _Items As IReadOnlyList(Of DRAVOLIOMasterDetailItemSnapshot)

        ''' <summary>
        ''' Out-of-range input is adjusted rather than rejected. A version of 0 or less becomes 1, a
        ''' negative topIndex becomes 0, and a Nothing items sequence yields an empty list.
        ''' </summary>
        Public Sub New(version As Integer,
                       title As String,
                       selectedItemKey As String,
                       topIndex As Integer,
                       items As IEnumerable(Of DRAVOLIOMasterDetailItemSnapshot))
            ' For example, a version of -3 is stored as 1, and a version of 4 stays 4.
            _Version = Math.Max(1, version)
            _Title = DRAVOLIOMasterDetailViewPolicy.NormalizeTitle(title)
            Dim selected = DRAVOLIOMasterDetailViewPolicy.NormalizeText(selectedItemKey)
            ' Checking the length first keeps a blank selection as an empty string instead of
            ' passing it to NormalizeKey. A non-blank key gets the same "item", 1 arguments that
            ' DRAVOLIOMasterDetailItemSnapshot uses for its Key, so both sides are normalized
            ' alike.
            _SelectedItemKey = If(selected.Length = 0, String.Empty, DRAVOLIOMasterDetailViewPolicy.NormalizeKey(selected, "item", 1))
            ' TopIndex is only floored at zero and is not compared with the item count, so it can
            ' exceed Items.Count.
            _TopIndex = Math.Max(0, topIndex)

            ' Entries that are Nothing are skipped while the order of the rest is kept, so
            ' Items.Count can be smaller than the source count. Duplicate keys are not filtered
            ' out.
            Dim list As New List(Of DRAVOLIOMasterDetailItemSnapshot)()
            If items IsNot Nothing Then
                For Each item In items
                    If item IsNot Nothing Then list.Add(item)
                Next
            End If
            ' Only this read-only wrapper holds the private list, so nobody can add or remove
            ' items through the snapshot.
            _Items = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOMasterDetailItemSnapshot)(list)
        End Sub

        Public ReadOnly Property Version As Integer
            Get
                Return _Version
            End Get
        End Property

        Public ReadOnly Property Title As String
            Get
                Return _Title
            End Get
        End Property

        Public ReadOnly Property SelectedItemKey As String
            Get
                Return _SelectedItemKey
            End Get
        End Property

        Public ReadOnly Property TopIndex As Integer
            Get
                Return _TopIndex
            End Get
        End Property

        Public ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOMasterDetailItemSnapshot)
            Get
                Return _Items
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Item publico del master: id, textos visibles y detalle asociado.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOMasterDetailItemSnapshot

        ''' <summary>
        ''' Each field is produced by its own Policy normalizer in the constructor and never
        ''' reassigned afterwards.
        ''' </summary>
        Private ReadOnly _Key As String
        Private ReadOnly _Title As String
        Private ReadOnly _Subtitle As String
        Private ReadOnly _DetailTitle As String
        Private ReadOnly _DetailText As String
        Private ReadOnly _BadgeText As String

        Public Sub New(key As String,
                       title As String,
                       subtitle As String,
                       detailTitle As String,
                       detailText As String,
                       badgeText As String)
            ' The key uses the same NormalizeKey arguments as the view snapshot's SelectedItemKey,
            ' so a selected key and an item key are normalized the same way.
            _Key = DRAVOLIOMasterDetailViewPolicy.NormalizeKey(key, "item", 1)
            _Title = DRAVOLIOMasterDetailViewPolicy.NormalizeItemTitle(title)
            _Subtitle = DRAVOLIOMasterDetailViewPolicy.NormalizeSubtitle(subtitle)
            ' The raw title argument, not the normalized _Title, is the second input to
            ' NormalizeDetailTitle.
            _DetailTitle = DRAVOLIOMasterDetailViewPolicy.NormalizeDetailTitle(detailTitle, title)
            _DetailText = DRAVOLIOMasterDetailViewPolicy.NormalizeDetailText(detailText)
            _BadgeText = DRAVOLIOMasterDetailViewPolicy.NormalizeBadgeText(badgeText)
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return _Key
            End Get
        End Property

        Public ReadOnly Property Title As String
            Get
                Return _Title
            End Get
        End Property

        Public ReadOnly Property Subtitle As String
            Get
                Return _Subtitle
            End Get
        End Property

        Public ReadOnly Property DetailTitle As String
            Get
                Return _DetailTitle
            End Get
        End Property

        Public ReadOnly Property DetailText As String
            Get
                Return _DetailText
            End Get
        End Property

        Public ReadOnly Property BadgeText As String
            Get
                Return _BadgeText
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Snapshot estructural de Empty/Error y estado Normal de DRAVOLIOMasterDetailView.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMasterDetailContentStateSnapshot

        ''' <summary>
        ''' _Kind is stored exactly as passed, while the text and count fields below are normalized
        ''' or clamped.
        ''' </summary>
        Private ReadOnly _Kind As DRAVOLIOMasterDetailContentStateKind
        Private ReadOnly _Message As String
        Private ReadOnly _Reason As String
        Private ReadOnly _Revision As Integer
        Private ReadOnly _ItemCount As Integer
        Private ReadOnly _SelectedItemKey As String
        Private ReadOnly _SourceRevision As Integer

        Friend Sub New(kind As DRAVOLIOMasterDetailContentStateKind,
                       message As String,
                       reason As String,
                       revision As Integer,
                       itemCount As Integer,
                       selectedItemKey As String,
                       sourceRevision As Integer)
            _Kind = kind
            ' The message is normalized and then cut to at most 420 characters by ClampText.
            ' Reason on the next line is normalized but not length-limited.
            _Message = DRAVOLIOMasterDetailViewPolicy.ClampText(DRAVOLIOMasterDetailViewPolicy.NormalizeText(message), 420)
            _Reason = DRAVOLIOMasterDetailViewPolicy.NormalizeText(reason)
            ' Revision and ItemCount are floored at zero, but SourceRevision is stored unchanged
            ' and may be negative.
            _Revision = Math.Max(0, revision)
            _ItemCount = Math.Max(0, itemCount)
            _SelectedItemKey = DRAVOLIOMasterDetailViewPolicy.NormalizeText(selectedItemKey)
            _SourceRevision = sourceRevision
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOMasterDetailContentStateKind
            Get
                Return _Kind
            End Get
        End Property

        Friend ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property

        Friend ReadOnly Property Reason As String
            Get
                Return _Reason
            End Get
        End Property

        Friend ReadOnly Property Revision As Integer
            Get
                Return _Revision
            End Get
        End Property

        Friend ReadOnly Property ItemCount As Integer
            Get
                Return _ItemCount
            End Get
        End Property

        Friend ReadOnly Property SelectedItemKey As String
            Get
                Return _SelectedItemKey
            End Get
        End Property

        Friend ReadOnly Property SourceRevision As Integer
            Get
                Return _SourceRevision
            End Get
        End Property

        ''' <summary>
        ''' An Empty kind alone is not enough. With Kind Empty and ItemCount 3, this returns False.
        ''' </summary>
        Friend ReadOnly Property IsEmptyStateVisible As Boolean
            Get
                Return _Kind = DRAVOLIOMasterDetailContentStateKind.Empty AndAlso _ItemCount = 0
            End Get
        End Property

        ''' <summary>
        ''' A Faulted state with a blank message returns False, so the error state is shown only
        ''' when there is text to display.
        ''' </summary>
        Friend ReadOnly Property IsErrorStateVisible As Boolean
            Get
                Return _Kind = DRAVOLIOMasterDetailContentStateKind.Faulted AndAlso _Message.Length > 0
            End Get
        End Property

        Friend ReadOnly Property IsNormalState As Boolean
            Get
                Return _Kind = DRAVOLIOMasterDetailContentStateKind.Normal
            End Get
        End Property

        ''' <summary>
        ''' Normal is always valid whatever its texts are. Empty and Faulted need both a Message and
        ''' a Reason, so Faulted with a message but a blank reason returns False.
        ''' </summary>
        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                Return _Kind = DRAVOLIOMasterDetailContentStateKind.Normal OrElse
                       (_Message.Length > 0 AndAlso _Reason.Length > 0)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Ventana estructural del master para medir cardinalidad sin saturar el layout.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMasterDetailItemWindowSnapshot

        ''' <summary>
        ''' The window fields are set once in the constructor. Only FirstVisibleItemIndex and the
        ''' counts are clamped there.
        ''' </summary>
        Private ReadOnly _Version As Integer
        Private ReadOnly _FirstVisibleItemIndex As Integer
        Private ReadOnly _LastVisibleItemIndex As Integer
        Private ReadOnly _RequestedViewportCapacity As Integer
        Private ReadOnly _RealizedItemCount As Integer
        Private ReadOnly _TotalItemCount As Integer
        Private ReadOnly _SelectedItemKey As String
        Private ReadOnly _SourceRevision As Integer
        Private ReadOnly _RealizedItemKeys As IReadOnlyList(Of String)

        ''' <summary>
        ''' The index, count and capacity arguments are clamped independently and are not checked
        ''' against each other.
        ''' </summary>
        Friend Sub New(version As Integer,
                       firstVisibleItemIndex As Integer,
                       lastVisibleItemIndex As Integer,
                       requestedViewportCapacity As Integer,
                       realizedItemCount As Integer,
                       totalItemCount As Integer,
                       selectedItemKey As String,
                       sourceRevision As Integer,
                       realizedItemKeys As IEnumerable(Of String))
            _Version = Math.Max(1, version)
            _FirstVisibleItemIndex = Math.Max(0, firstVisibleItemIndex)
            ' Unlike the first index, LastVisibleItemIndex is stored unclamped, and nothing
            ' requires it to be at least FirstVisibleItemIndex.
            _LastVisibleItemIndex = lastVisibleItemIndex
            ' A capacity of at least 1 keeps the comparisons in HasBoundedItemWindow and
            ' CoversPartialList against a positive value.
            _RequestedViewportCapacity = Math.Max(1, requestedViewportCapacity)
            _RealizedItemCount = Math.Max(0, realizedItemCount)
            _TotalItemCount = Math.Max(0, totalItemCount)
            _SelectedItemKey = DRAVOLIOMasterDetailViewPolicy.NormalizeText(selectedItemKey)
            _SourceRevision = sourceRevision

            ' Keys are normalized and blank ones are dropped, so RealizedItemKeys.Count can be
            ' lower than realizedItemCount.
            Dim keys As New List(Of String)()
            If realizedItemKeys IsNot Nothing Then
                For Each key In realizedItemKeys
                    Dim value = DRAVOLIOMasterDetailViewPolicy.NormalizeText(key)
                    If value.Length > 0 Then keys.Add(value)
                Next
            End If
            _RealizedItemKeys = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(keys)
        End Sub

        Friend ReadOnly Property Version As Integer
            Get
                Return _Version
            End Get
        End Property

        Friend ReadOnly Property FirstVisibleItemIndex As Integer
            Get
                Return _FirstVisibleItemIndex
            End Get
        End Property

        Friend ReadOnly Property LastVisibleItemIndex As Integer
            Get
                Return _LastVisibleItemIndex
            End Get
        End Property

        Friend ReadOnly Property RequestedViewportCapacity As Integer
            Get
                Return _RequestedViewportCapacity
            End Get
        End Property

        Friend ReadOnly Property RealizedItemCount As Integer
            Get
                Return _RealizedItemCount
            End Get
        End Property

        Friend ReadOnly Property TotalItemCount As Integer
            Get
                Return _TotalItemCount
            End Get
        End Property

        Friend ReadOnly Property SelectedItemKey As String
            Get
                Return _SelectedItemKey
            End Get
        End Property

        Friend ReadOnly Property SourceRevision As Integer
            Get
                Return _SourceRevision
            End Get
        End Property

        Friend ReadOnly Property RealizedItemKeys As IReadOnlyList(Of String)
            Get
                Return _RealizedItemKeys
            End Get
        End Property

        ''' <summary>
        ''' This is True only when the realized count is within the requested capacity, matches the
        ''' number of kept keys, and is at most 7. Capacity 5 with 4 realized items and 4 keys gives
        ''' True. Capacity 10 with 8 realized gives False. A dropped blank key breaks the count
        ''' match and also gives False.
        ''' </summary>
        Friend ReadOnly Property HasBoundedItemWindow As Boolean
            Get
                Return _RealizedItemCount <= _RequestedViewportCapacity AndAlso
                       _RealizedItemCount = _RealizedItemKeys.Count AndAlso
                       _RealizedItemCount <= Math.Max(1, 7)
            End Get
        End Property

        ''' <summary>
        ''' The total must exceed both the realized count and the capacity. Total 20, realized 7 and
        ''' capacity 7 gives True. Total 6 with capacity 7 gives False even when only 3 items are
        ''' realized.
        ''' </summary>
        Friend ReadOnly Property CoversPartialList As Boolean
            Get
                Return _TotalItemCount > _RealizedItemCount AndAlso _TotalItemCount > _RequestedViewportCapacity
            End Get
        End Property

    End Class

End Namespace
