Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel

Namespace Layout

    ''' <summary>
    ''' Snapshot of the migration audit rows; Nothing rows are dropped.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutMigrationAuditReport

        Private ReadOnly _items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutMigrationAuditItem)

        ''' <summary>
        ''' The rows are copied into a new list, so later changes to the source sequence do not
        ''' reach the report. A Nothing sequence gives an empty report.
        ''' </summary>
        Friend Sub New(items As IEnumerable(Of DRAVOLIOSizeLayoutMigrationAuditItem))
            Dim list As New List(Of DRAVOLIOSizeLayoutMigrationAuditItem)()
            If items IsNot Nothing Then
                For Each item As DRAVOLIOSizeLayoutMigrationAuditItem In items
                    If item IsNot Nothing Then list.Add(item)
                Next
            End If
            _items = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutMigrationAuditItem)(list)
        End Sub

        Friend ReadOnly Property Items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutMigrationAuditItem)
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
        ''' This is recounted on every read. Migrated and RuntimeOwned rows are not counted here.
        ''' </summary>
        Friend ReadOnly Property PendingItems As Integer
            Get
                Return _items.Where(Function(item) item.Status = DRAVOLIOSizeLayoutMigrationAuditStatus.PendingMigration).Count()
            End Get
        End Property

        ''' <summary>
        ''' Ready when there is at least one row and none is pending migration.
        ''' </summary>
        Friend ReadOnly Property IsReadyForLockdown As Boolean
            Get
                ' Example: three rows, two Migrated and one RuntimeOwned, give 0 pending and a
                ' ready report. An empty report is never ready.
                Return TotalItems > 0 AndAlso PendingItems = 0
            End Get
        End Property

    End Class

End Namespace
