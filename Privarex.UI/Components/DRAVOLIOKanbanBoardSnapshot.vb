' Defines the public read-only data that describes a kanban board: a board holds columns, and each
' column holds cards. Each constructor passes its text through DRAVOLIOKanbanBoardPolicy
' normalizers and clamps its indexes. It also drops Nothing items from the supplied sequence and
' copies the rest into its own list behind a ReadOnlyCollection, so later changes to the caller's
' collection do not show. Selection and scroll positions are stored as keys and indexes and are
' not checked against the columns.
Imports System.Collections.ObjectModel

Namespace Components
    Public NotInheritable Class DRAVOLIOKanbanBoardSnapshot
        Private _Version As Integer
        Private _Title As String
        Private _SelectedColumnKey As String
        Private _SelectedCardKey As String
        Private _LeftColumnIndex As Integer
        Private _Columns As IReadOnlyList(Of DRAVOLIOKanbanColumnSnapshot)

        Public Sub New(version As Integer,
                       title As String,
                       selectedColumnKey As String,
                       selectedCardKey As String,
                       leftColumnIndex As Integer,
                       columns As IEnumerable(Of DRAVOLIOKanbanColumnSnapshot))
            ' Version is floored at 1, so 0 or a negative value becomes 1.
            _Version = Math.Max(1, version)
            _Title = DRAVOLIOKanbanBoardPolicy.NormalizeTitle(title)
            ' The selected keys are passed to NormalizeText with an empty-string fallback and are
            ' not matched against Columns here.
            _SelectedColumnKey = DRAVOLIOKanbanBoardPolicy.NormalizeText(selectedColumnKey, String.Empty, 96)
            _SelectedCardKey = DRAVOLIOKanbanBoardPolicy.NormalizeText(selectedCardKey, String.Empty, 96)
            ' Only the lower bound is applied, so an index past the last column is kept as given.
            ' EnsureVisibleColumnIndex in the layout plan clamps a start index against the column
            ' count.
            _LeftColumnIndex = Math.Max(0, leftColumnIndex)
            ' The sequence is enumerated once into a private list, skipping Nothing entries. That
            ' list is then exposed only through the read-only wrapper.
            Dim values As New List(Of DRAVOLIOKanbanColumnSnapshot)()
            If columns IsNot Nothing Then
                For Each item As DRAVOLIOKanbanColumnSnapshot In columns
                    If item IsNot Nothing Then values.Add(item)
                Next
            End If
            _Columns = New ReadOnlyCollection(Of DRAVOLIOKanbanColumnSnapshot)(values)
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

        Public ReadOnly Property SelectedColumnKey As String
            Get
                Return _SelectedColumnKey
            End Get
        End Property

        Public ReadOnly Property SelectedCardKey As String
            Get
                Return _SelectedCardKey
            End Get
        End Property

        Public ReadOnly Property LeftColumnIndex As Integer
            Get
                Return _LeftColumnIndex
            End Get
        End Property

        Public ReadOnly Property Columns As IReadOnlyList(Of DRAVOLIOKanbanColumnSnapshot)
            Get
                Return _Columns
            End Get
        End Property
    End Class

    Public NotInheritable Class DRAVOLIOKanbanColumnSnapshot
        Private _Key As String
        Private _Title As String
        Private _TopCardIndex As Integer
        Private _Cards As IReadOnlyList(Of DRAVOLIOKanbanCardSnapshot)

        Public Sub New(key As String, title As String, topCardIndex As Integer, cards As IEnumerable(Of DRAVOLIOKanbanCardSnapshot))
            ' Key and title go through the policy normalizers. TopCardIndex, like the board's left
            ' index, is floored at 0 but not bounded by the card count.
            _Key = DRAVOLIOKanbanBoardPolicy.NormalizeKey(key, "column", 1)
            _Title = DRAVOLIOKanbanBoardPolicy.NormalizeColumnTitle(title)
            _TopCardIndex = Math.Max(0, topCardIndex)
            ' Cards are copied the same way as the board's columns: Nothing entries are skipped,
            ' order is kept, and the result is wrapped read-only.
            Dim values As New List(Of DRAVOLIOKanbanCardSnapshot)()
            If cards IsNot Nothing Then
                For Each item As DRAVOLIOKanbanCardSnapshot In cards
                    If item IsNot Nothing Then values.Add(item)
                Next
            End If
            _Cards = New ReadOnlyCollection(Of DRAVOLIOKanbanCardSnapshot)(values)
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

        Public ReadOnly Property TopCardIndex As Integer
            Get
                Return _TopCardIndex
            End Get
        End Property

        Public ReadOnly Property Cards As IReadOnlyList(Of DRAVOLIOKanbanCardSnapshot)
            Get
                Return _Cards
            End Get
        End Property
    End Class

    Public NotInheritable Class DRAVOLIOKanbanCardSnapshot
        Private _Key As String
        Private _Title As String
        Private _Detail As String
        Private _BadgeText As String

        Public Sub New(key As String, title As String, detail As String, badgeText As String)
            ' Each card field goes through its own policy normalizer. The card stores no index, so
            ' its position comes only from its place in the column's Cards list.
            _Key = DRAVOLIOKanbanBoardPolicy.NormalizeKey(key, "card", 1)
            _Title = DRAVOLIOKanbanBoardPolicy.NormalizeCardTitle(title)
            _Detail = DRAVOLIOKanbanBoardPolicy.NormalizeCardDetail(detail)
            _BadgeText = DRAVOLIOKanbanBoardPolicy.NormalizeBadgeText(badgeText)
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

        Public ReadOnly Property Detail As String
            Get
                Return _Detail
            End Get
        End Property

        Public ReadOnly Property BadgeText As String
            Get
                Return _BadgeText
            End Get
        End Property
    End Class
End Namespace
