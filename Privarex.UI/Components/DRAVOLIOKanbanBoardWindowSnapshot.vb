' Describes which part of the board is currently realized: a column range, the card keys
' materialized in it, the board totals, the requested capacities and a projection revision. The
' constructor clamps counts and indexes and copies non-blank card keys into a fixed array. The
' derived properties then compare the realized range with the totals and capacities. They report
' whether the window is empty, whether it stays within its requested capacity, and whether it
' shows only part of the board.
Imports System.Collections.ObjectModel

Namespace Components
    Friend NotInheritable Class DRAVOLIOKanbanBoardWindowSnapshot
        Private ReadOnly _cardKeys As IReadOnlyList(Of String)
        Private _FirstColumnIndex As Integer
        Private _LastColumnIndex As Integer
        Private _TotalColumns As Integer
        Private _TotalCards As Integer
        Private _RequestedColumnCapacity As Integer
        Private _RequestedCardCapacityPerColumn As Integer
        Private _ProjectionRevision As Integer

        Friend Sub New(firstColumnIndex As Integer,
                       lastColumnIndex As Integer,
                       totalColumns As Integer,
                       totalCards As Integer,
                       requestedColumnCapacity As Integer,
                       requestedCardCapacityPerColumn As Integer,
                       projectionRevision As Integer,
                       cardKeys As IEnumerable(Of String))
            ' FirstColumnIndex is floored at 0, but LastColumnIndex and ProjectionRevision are
            ' stored as passed. A LastColumnIndex below FirstColumnIndex, such as -1, gives zero
            ' realized columns.
            _FirstColumnIndex = Math.Max(0, firstColumnIndex)
            _LastColumnIndex = lastColumnIndex
            _TotalColumns = Math.Max(0, totalColumns)
            _TotalCards = Math.Max(0, totalCards)
            ' Both capacities are floored at 1, so RequestedCardCapacity is never 0.
            _RequestedColumnCapacity = Math.Max(1, requestedColumnCapacity)
            _RequestedCardCapacityPerColumn = Math.Max(1, requestedCardCapacityPerColumn)
            _ProjectionRevision = projectionRevision
            ' Keys are trimmed and blank ones dropped, while duplicates and order are kept.
            ' ToArray separates the stored keys from the caller's sequence.
            Dim values As New List(Of String)()
            If cardKeys IsNot Nothing Then
                For Each item As String In cardKeys
                    Dim key As String = If(item, String.Empty).Trim()
                    If key.Length > 0 Then values.Add(key)
                Next
            End If
            _cardKeys = New ReadOnlyCollection(Of String)(values.ToArray())
        End Sub

        Friend ReadOnly Property FirstColumnIndex As Integer
            Get
                Return _FirstColumnIndex
            End Get
        End Property

        Friend ReadOnly Property LastColumnIndex As Integer
            Get
                Return _LastColumnIndex
            End Get
        End Property

        Friend ReadOnly Property TotalColumns As Integer
            Get
                Return _TotalColumns
            End Get
        End Property

        Friend ReadOnly Property TotalCards As Integer
            Get
                Return _TotalCards
            End Get
        End Property

        Friend ReadOnly Property RequestedColumnCapacity As Integer
            Get
                Return _RequestedColumnCapacity
            End Get
        End Property

        Friend ReadOnly Property RequestedCardCapacityPerColumn As Integer
            Get
                Return _RequestedCardCapacityPerColumn
            End Get
        End Property

        Friend ReadOnly Property ProjectionRevision As Integer
            Get
                Return _ProjectionRevision
            End Get
        End Property

        Friend ReadOnly Property RealizedCardKeys As IReadOnlyList(Of String)
            Get
                Return _cardKeys
            End Get
        End Property

        Friend ReadOnly Property RealizedColumnCount As Integer
            Get
                ' Returns 0 when the board has no columns or the range is inverted. Otherwise the
                ' range is inclusive, so indexes 2 to 4 give 3. The count is not capped by
                ' TotalColumns.
                If TotalColumns <= 0 OrElse LastColumnIndex < FirstColumnIndex Then Return 0
                Return LastColumnIndex - FirstColumnIndex + 1
            End Get
        End Property

        Friend ReadOnly Property RealizedCardCount As Integer
            Get
                Return _cardKeys.Count
            End Get
        End Property

        Friend ReadOnly Property RequestedCardCapacity As Integer
            Get
                ' Multiplies in Long so that large capacities cannot overflow, then caps the
                ' result at Integer.MaxValue. For example, 4 columns × 5 cards gives 20.
                Return CInt(Math.Min(CLng(RequestedColumnCapacity) * CLng(RequestedCardCapacityPerColumn), CLng(Integer.MaxValue)))
            End Get
        End Property

        Friend ReadOnly Property IsEmpty As Boolean
            Get
                ' A zero total or an empty key list makes the window empty, even when the other
                ' totals are positive.
                Return TotalColumns <= 0 OrElse TotalCards <= 0 OrElse RealizedCardCount <= 0
            End Get
        End Property

        Friend ReadOnly Property IsBounded As Boolean
            Get
                ' True only when the realized column count and the realized card count both fit
                ' within their requested capacities.
                Return RealizedColumnCount <= RequestedColumnCapacity AndAlso
                       RealizedCardCount <= RequestedCardCapacity
            End Get
        End Property

        Friend ReadOnly Property CoversPartialBoard As Boolean
            Get
                ' True when either total exceeds its realized count. For example, 6 columns with 4
                ' realized counts as a partial board even if every card is realized.
                Return TotalColumns > RealizedColumnCount OrElse
                       TotalCards > RealizedCardCount
            End Get
        End Property

        ''' <summary>
        ''' Trims the query, then does a linear, case-insensitive ordinal search over the realized
        ''' keys. Nothing or a blank query returns False.
        ''' </summary>
        Friend Function ContainsCardKey(cardKey As String) As Boolean
            Dim key As String = If(cardKey, String.Empty).Trim()
            If key.Length = 0 Then Return False
            For Each item As String In _cardKeys
                If String.Equals(item, key, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function
    End Class
End Namespace
