' Declares the surfaces whose visible-item projection is owned by the surface itself rather than
' by the virtualization core, and checks each declaration. Each binding trims its text fields on
' construction and turns Nothing into an empty string, so its validity checks are plain length
' tests that never meet null. The catalog holds a fixed, read-only list of two bindings, one for
' the data view and one for the tree view. That list is built once in a shared field and returned
' as the same instance on every call.
Namespace Virtualization

    ''' <summary>
    ''' Immutable description of one surface's projection ownership; every value is set in the
    ''' constructor and exposed through read-only properties.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationProjectionScopeBinding
        Friend Sub New(ByVal id As String,
                       ByVal displayName As String,
                       ByVal surfaceType As Type,
                       ByVal scope As DRAVOLIOVirtualizationProjectionScope,
                       ByVal sourceProjectionOwnerName As String,
                       ByVal projectionOperationName As String,
                       ByVal renderWindowProofName As String,
                       ByVal projectionScaleContractName As String,
                       ByVal admitsFullProjectionPass As Boolean,
                       ByVal virtualizationCoreOwnsProjection As Boolean,
                       ByVal projectionScaleRequiresSeparateGate As Boolean)
            ' Every string goes through Normalize, so a whitespace-only argument is stored as an
            ' empty string and later fails IsStructurallyValid.
            Me.Id = Normalize(id)
            Me.DisplayName = Normalize(displayName)
            ' SurfaceType and Scope are stored unchecked; their rules are enforced only by
            ' IsStructurallyValid.
            Me.SurfaceType = surfaceType
            Me.Scope = scope
            Me.SourceProjectionOwnerName = Normalize(sourceProjectionOwnerName)
            Me.ProjectionOperationName = Normalize(projectionOperationName)
            Me.RenderWindowProofName = Normalize(renderWindowProofName)
            Me.ProjectionScaleContractName = Normalize(projectionScaleContractName)
            Me.AdmitsFullProjectionPass = admitsFullProjectionPass
            Me.VirtualizationCoreOwnsProjection = virtualizationCoreOwnsProjection
            Me.ProjectionScaleRequiresSeparateGate = projectionScaleRequiresSeparateGate
        End Sub

        Friend ReadOnly Property Id() As String
        Friend ReadOnly Property DisplayName() As String
        Friend ReadOnly Property SurfaceType() As Type
        Friend ReadOnly Property Scope() As DRAVOLIOVirtualizationProjectionScope
        Friend ReadOnly Property SourceProjectionOwnerName() As String
        Friend ReadOnly Property ProjectionOperationName() As String
        Friend ReadOnly Property RenderWindowProofName() As String
        Friend ReadOnly Property ProjectionScaleContractName() As String
        Friend ReadOnly Property AdmitsFullProjectionPass() As Boolean
        Friend ReadOnly Property VirtualizationCoreOwnsProjection() As Boolean
        Friend ReadOnly Property ProjectionScaleRequiresSeparateGate() As Boolean

        ''' <summary>
        ''' True only for the exact combination both catalog entries use: surface-owned scope, full
        ''' projection pass admitted, core not owning the projection, and a separate scale gate
        ''' required. Flipping any one flag, for example virtualizationCoreOwnsProjection to True,
        ''' makes this False and therefore also IsStructurallyValid.
        ''' </summary>
        Friend ReadOnly Property IsSurfaceOwnedProjection() As Boolean
            Get
                Return Scope = DRAVOLIOVirtualizationProjectionScope.SurfaceOwnedFullProjection AndAlso
                       AdmitsFullProjectionPass AndAlso
                       Not VirtualizationCoreOwnsProjection AndAlso
                       ProjectionScaleRequiresSeparateGate
            End Get
        End Property

        ''' <summary>
        ''' Requires every text field to be non-empty after trimming, a class type for the surface,
        ''' and a Scope value defined by the enum (a value cast from an out-of-range integer fails).
        ''' It also requires the surface-owned combination above.
        ''' </summary>
        Friend ReadOnly Property IsStructurallyValid() As Boolean
            Get
                Return Id.Length > 0 AndAlso
                       DisplayName.Length > 0 AndAlso
                       SurfaceType IsNot Nothing AndAlso
                       SurfaceType.IsClass AndAlso
                       [Enum].IsDefined(GetType(DRAVOLIOVirtualizationProjectionScope), Scope) AndAlso
                       SourceProjectionOwnerName.Length > 0 AndAlso
                       ProjectionOperationName.Length > 0 AndAlso
                       RenderWindowProofName.Length > 0 AndAlso
                       ProjectionScaleContractName.Length > 0 AndAlso
                       IsSurfaceOwnedProjection
            End Get
        End Property

        ''' <summary>
        ''' Nothing becomes an empty string before trimming, so Trim never runs on null; an argument
        ''' with spaces around DRAVOLIOTreeView becomes DRAVOLIOTreeView.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOVirtualizationProjectionScopeCatalog
        ''' <summary>
        ''' Wrapped in a ReadOnlyCollection so code receiving the list cannot add, remove or replace
        ''' bindings through it.
        ''' </summary>
        Private Shared ReadOnly CurrentProjectionScopes As IReadOnlyList(Of DRAVOLIOVirtualizationProjectionScopeBinding) =
            New ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationProjectionScopeBinding)(
                New DRAVOLIOVirtualizationProjectionScopeBinding() {
                    New DRAVOLIOVirtualizationProjectionScopeBinding(
                        id:="DRAVOLIODataView",
                        displayName:="DRAVOLIODataView DataGrid visible-row projection",
                        surfaceType:=GetType(Components.DRAVOLIODataView),
                        scope:=DRAVOLIOVirtualizationProjectionScope.SurfaceOwnedFullProjection,
                        sourceProjectionOwnerName:="DRAVOLIODataView",
                        projectionOperationName:="RebuildVisibleProjection",
                        renderWindowProofName:="DRAVOLIOVirtualizationConsumerBehaviorGate.DRAVOLIODataGrid",
                        projectionScaleContractName:="DRAVOLIODataGridLargeDataSummaryPolicyGate separates projection refresh from summary aggregation",
                        admitsFullProjectionPass:=True,
                        virtualizationCoreOwnsProjection:=False,
                        projectionScaleRequiresSeparateGate:=True),
                    New DRAVOLIOVirtualizationProjectionScopeBinding(
                        id:="DRAVOLIOTreeView",
                        displayName:="DRAVOLIOTreeView flattened visible-node projection",
                        surfaceType:=GetType(Components.DRAVOLIOTreeView),
                        scope:=DRAVOLIOVirtualizationProjectionScope.SurfaceOwnedFullProjection,
                        sourceProjectionOwnerName:="DRAVOLIOTreeView",
                        projectionOperationName:="EnsureFlattenedProjection",
                        renderWindowProofName:="DRAVOLIOVirtualizationConsumerBehaviorGate.DRAVOLIOTreeView",
                        projectionScaleContractName:="Tree expand/collapse flattening remains a TreeView source-projection contract",
                        admitsFullProjectionPass:=True,
                        virtualizationCoreOwnsProjection:=False,
                        projectionScaleRequiresSeparateGate:=True)})

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the same shared list on every call without copying it. Validity is not checked
        ''' here.
        ''' </summary>
        Friend Shared Function GetCurrentProjectionScopes() As IReadOnlyList(Of DRAVOLIOVirtualizationProjectionScopeBinding)
            Return CurrentProjectionScopes
        End Function

    End Class

End Namespace
