' Holds a read-only record describing one surface-treatment consumer: its kind, name, status,
' material keys, capability flags and notes. The constructor trims the text fields and replaces
' blank ones with fixed defaults, and IsReady combines the status with four of the flags.
Namespace Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry

        Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        Friend ReadOnly Property ConsumerName As String
        Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus
        Friend ReadOnly Property DefaultMaterialKey As String
        Friend ReadOnly Property ExampleMaterialKey As String
        Friend ReadOnly Property ResolvedExampleMaterialKey As String
        Friend ReadOnly Property PreservesDefaultVisualWithAuto As Boolean
        Friend ReadOnly Property UsesOfficialResolver As Boolean
        Friend ReadOnly Property UsesOfficialMaterialRegistry As Boolean
        Friend ReadOnly Property IsPublicSurfaceGateway As Boolean
        Friend ReadOnly Property ExcludesInteractiveControls As Boolean
        Friend ReadOnly Property Notes As String

        Friend Sub New(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                       consumerName As String,
                       status As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus,
                       defaultMaterialKey As String,
                       exampleMaterialKey As String,
                       resolvedExampleMaterialKey As String,
                       preservesDefaultVisualWithAuto As Boolean,
                       usesOfficialResolver As Boolean,
                       usesOfficialMaterialRegistry As Boolean,
                       isPublicSurfaceGateway As Boolean,
                       excludesInteractiveControls As Boolean,
                       notes As String)

            Me.ConsumerKind = consumerKind
            ' A blank name falls back to the enum member's text, so every entry has a non-empty
            ' ConsumerName.
            Me.ConsumerName = Normalize(consumerName, consumerKind.ToString())
            Me.Status = status
            ' Blank keys get fixed text defaults: for example Nothing or whitespace becomes auto,
            ' while a padded value such as " crystal " is stored trimmed as crystal.
            Me.DefaultMaterialKey = Normalize(defaultMaterialKey, "auto")
            Me.ExampleMaterialKey = Normalize(exampleMaterialKey, "crystal")
            Me.ResolvedExampleMaterialKey = Normalize(resolvedExampleMaterialKey, "surface.material.crystal-ice")
            Me.PreservesDefaultVisualWithAuto = preservesDefaultVisualWithAuto
            Me.UsesOfficialResolver = usesOfficialResolver
            Me.UsesOfficialMaterialRegistry = usesOfficialMaterialRegistry
            Me.IsPublicSurfaceGateway = isPublicSurfaceGateway
            Me.ExcludesInteractiveControls = excludesInteractiveControls
            ' Notes defaults to an empty string, so it is never Nothing even when no notes are
            ' given.
            Me.Notes = Normalize(notes, String.Empty)
        End Sub

        ''' <summary>
        ''' True only when the status is the ready value and four flags hold together.
        ''' IsPublicSurfaceGateway is stored but takes no part, so an entry can be ready whether or
        ''' not it is a public gateway.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Me.Status = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus.ReadyForSurfaceVisualMaterialSelection _
                       AndAlso Me.PreservesDefaultVisualWithAuto _
                       AndAlso Me.UsesOfficialResolver _
                       AndAlso Me.UsesOfficialMaterialRegistry _
                       AndAlso Me.ExcludesInteractiveControls
            End Get
        End Property

        ''' <summary>
        ''' Treats Nothing like an empty string, trims surrounding whitespace, and returns fallback
        ''' when nothing remains; the fallback itself is returned without trimming.
        ''' </summary>
        Private Shared Function Normalize(value As String,
                                           fallback As String) As String

            Dim normalized = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then Return fallback
            Return normalized
        End Function

    End Class
End Namespace
