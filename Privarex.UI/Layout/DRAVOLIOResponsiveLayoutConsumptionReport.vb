Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel

Namespace Layout

    ''' <summary>
    ''' Snapshot of the responsive consumers with a count per status and per fact.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutConsumptionReport

        ''' <summary>
        ''' Built once in the constructor over a private list, so every count stays consistent with
        ''' Items for the report's lifetime.
        ''' </summary>
        Private ReadOnly _items As ReadOnlyCollection(Of DRAVOLIOResponsiveLayoutConsumptionItem)

        Friend Sub New(items As IEnumerable(Of DRAVOLIOResponsiveLayoutConsumptionItem))
            ' Nothing items are dropped and the given order is kept; the auditor passes its rows
            ' already sorted by component name.
            Dim list As New List(Of DRAVOLIOResponsiveLayoutConsumptionItem)()
            If items IsNot Nothing Then
                For Each item As DRAVOLIOResponsiveLayoutConsumptionItem In items
                    If item IsNot Nothing Then list.Add(item)
                Next
            End If
            _items = New ReadOnlyCollection(Of DRAVOLIOResponsiveLayoutConsumptionItem)(list)
        End Sub

        Friend ReadOnly Property Items As ReadOnlyCollection(Of DRAVOLIOResponsiveLayoutConsumptionItem)
            Get
                Return _items
            End Get
        End Property

        Friend ReadOnly Property TotalItems As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend ReadOnly Property LockedItems As Integer
            Get
                ' Each count property runs a fresh LINQ pass over the items on every read.
                Return _items.Where(Function(item) item.Status = DRAVOLIOResponsiveLayoutConsumptionStatus.Locked).Count()
            End Get
        End Property

        Friend ReadOnly Property ProofOnlyItems As Integer
            Get
                Return _items.Where(Function(item) item.Status = DRAVOLIOResponsiveLayoutConsumptionStatus.ProofOnly).Count()
            End Get
        End Property

        ''' <summary>
        ''' Consumers that need work: they have a plan that does not read the responsive profile.
        ''' </summary>
        Friend ReadOnly Property PartialItems As Integer
            Get
                Return _items.Where(Function(item) item.Status = DRAVOLIOResponsiveLayoutConsumptionStatus.NeedsWork).Count()
            End Get
        End Property

        Friend ReadOnly Property PendingItems As Integer
            Get
                ' AuditConsumption assigns only Locked, ProofOnly or NeedsWork, so this count is 0
                ' for the reports it builds.
                Return _items.Where(Function(item) item.Status = DRAVOLIOResponsiveLayoutConsumptionStatus.Pending).Count()
            End Get
        End Property

        Friend ReadOnly Property ProfileConsumerItems As Integer
            Get
                ' For auditor-built reports this equals LockedItems plus ProofOnlyItems, since
                ' usesProfile is True for exactly those two statuses.
                Return _items.Where(Function(item) item.UsesResponsiveProfile).Count()
            End Get
        End Property

        Friend ReadOnly Property TinyProtectedItems As Integer
            Get
                ' The auditor sets ProtectsTinyBounds for Locked rows only, so for its reports
                ' this equals LockedItems.
                Return _items.Where(Function(item) item.ProtectsTinyBounds).Count()
            End Get
        End Property

        ''' <summary>
        ''' Closed when consumers are tracked and none needs work or is pending.
        ''' </summary>
        Friend ReadOnly Property IsClosedForResponsiveLockdown As Boolean
            Get
                ' An empty report is never closed, and ProofOnly rows do not block. For example, 2
                ' Locked plus 3 ProofOnly rows gives True, while adding one NeedsWork row gives
                ' False.
                Return TotalItems > 0 AndAlso PartialItems = 0 AndAlso PendingItems = 0
            End Get
        End Property

    End Class

End Namespace
