Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' Whether each runtime surface visual consumer is ready for material selection.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport

        ''' <summary>
        ''' Filled once in the constructor and never replaced, so every property reads the same
        ''' snapshot.
        ''' </summary>
        Private ReadOnly _entries As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry()

        Friend Sub New(entries As IEnumerable(Of DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry))
            ' A null sequence becomes an empty array and null items are filtered out, so the
            ' properties below never dereference a null entry.
            _entries = If(entries Is Nothing, Array.Empty(Of DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry)(), entries.Where(Function(e) e IsNot Nothing).ToArray())
        End Sub

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Length
            End Get
        End Property

        Friend ReadOnly Property ReadySurfaceCount As Integer
            Get
                ' Recounted from each entry's IsReady on every read rather than cached.
                Return _entries.Count(Function(e) e.IsReady)
            End Get
        End Property

        Friend ReadOnly Property ReadyForSurfaceVisualMaterialSelection As Boolean
            Get
                ' An empty report is not ready, even though ReadySurfaceCount = EntryCount would
                ' hold as 0 = 0.
                Return _entries.Length > 0 AndAlso ReadySurfaceCount = _entries.Length
            End Get
        End Property

        Friend ReadOnly Property ExcludesInteractiveControls As Boolean
            Get
                ' Unlike the readiness check, All returns True for an empty report.
                Return _entries.All(Function(e) e.ExcludesInteractiveControls)
            End Get
        End Property

        Friend Function Contains(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            ' Matches on consumer kind only, whatever the entry's status.
            Return _entries.Any(Function(e) e.ConsumerKind = consumerKind)
        End Function

    End Class

End Namespace
