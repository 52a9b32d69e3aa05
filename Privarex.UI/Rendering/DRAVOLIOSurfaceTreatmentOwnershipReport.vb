Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' The ownership inventory: one entry per surface-treatment consumer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentOwnershipReport

        ''' <summary>
        ''' A snapshot array with Nothing entries removed. It is never Nothing.
        ''' </summary>
        Private ReadOnly _entries As DRAVOLIOSurfaceTreatmentInventoryEntry()

        Friend Sub New(entries As IEnumerable(Of DRAVOLIOSurfaceTreatmentInventoryEntry))
            _entries = If(entries Is Nothing, Array.Empty(Of DRAVOLIOSurfaceTreatmentInventoryEntry)(), entries.Where(Function(e) e IsNot Nothing).ToArray())
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOSurfaceTreatmentInventoryEntry)
            Get
                ' Each call wraps the array in a new read-only view. Callers cannot replace
                ' elements, and the view reads the same array.
                Return Array.AsReadOnly(_entries)
            End Get
        End Property

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Length
            End Get
        End Property

        ''' <summary>
        ''' True when there are entries, each with a known owner and none on a parallel path.
        ''' </summary>
        Friend ReadOnly Property HasCompleteOwnershipInventory As Boolean
            Get
                ' An empty inventory is incomplete. A single Unknown or BlockedByParallelPath
                ' entry among many makes the whole inventory incomplete.
                Return _entries.Length > 0 AndAlso
                       _entries.All(Function(e) e.Status <> DRAVOLIOSurfaceTreatmentOwnershipStatus.Unknown AndAlso
                                                e.Status <> DRAVOLIOSurfaceTreatmentOwnershipStatus.BlockedByParallelPath)
            End Get
        End Property

        Friend Function ContainsConsumerKind(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            ' A linear scan. Duplicate entries for one consumer are allowed, and any match returns
            ' True.
            Return _entries.Any(Function(e) e.ConsumerKind = consumerKind)
        End Function

    End Class

End Namespace
