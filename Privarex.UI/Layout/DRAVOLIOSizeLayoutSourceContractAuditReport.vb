Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel

Namespace Layout

    ''' <summary>
    ''' Snapshot of the source-contract rows with a count per status; Nothing rows are dropped.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutSourceContractAuditReport

        Private ReadOnly _items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutSourceContractAuditItem)

        ''' <summary>
        ''' The rows are copied into a fresh list and Nothing rows are skipped, so every stored row
        ''' can be read without a null check. A Nothing sequence yields zero rows.
        ''' </summary>
        Friend Sub New(items As IEnumerable(Of DRAVOLIOSizeLayoutSourceContractAuditItem))
            Dim list As New List(Of DRAVOLIOSizeLayoutSourceContractAuditItem)()
            If items IsNot Nothing Then
                For Each item As DRAVOLIOSizeLayoutSourceContractAuditItem In items
                    If item IsNot Nothing Then list.Add(item)
                Next
            End If
            _items = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutSourceContractAuditItem)(list)
        End Sub

        Friend ReadOnly Property Items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutSourceContractAuditItem)
            Get
                Return _items
            End Get
        End Property

        Friend ReadOnly Property TotalItems As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Each status count is a fresh scan of the fixed row set, so repeated reads agree with one
        ''' another.
        ''' </summary>
        Friend ReadOnly Property ClosedItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutSourceContractStatus.Closed)
            End Get
        End Property

        Friend ReadOnly Property EngineOwnedItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutSourceContractStatus.EngineOwned)
            End Get
        End Property

        Friend ReadOnly Property CompatibilityItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutSourceContractStatus.CompatibilityAllowed)
            End Get
        End Property

        Friend ReadOnly Property PendingReviewItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutSourceContractStatus.PendingReview)
            End Get
        End Property

        ''' <summary>
        ''' True when no row is pending review.
        ''' </summary>
        Friend ReadOnly Property IsClosedForFinalLockdown As Boolean
            Get
                ' An empty report counts as closed because it has zero pending rows. The migration
                ' report's ready check differs, since it also needs at least one row. Example:
                ' eight rows with one PendingReview give false.
                Return PendingReviewItems = 0
            End Get
        End Property

        ''' <summary>
        ''' This is a linear scan per call. Statuses are compared by equality, so each row adds to
        ''' exactly one status count.
        ''' </summary>
        Private Function CountByStatus(status As DRAVOLIOSizeLayoutSourceContractStatus) As Integer
            Dim count As Integer = 0
            For Each item As DRAVOLIOSizeLayoutSourceContractAuditItem In _items
                If item.Status = status Then count += 1
            Next
            Return count
        End Function

    End Class

End Namespace
