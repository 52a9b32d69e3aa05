Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' The surface-only scope boundary: the stage counts it was checked against and whether
    ''' interactive controls and parallel material or frame paths stay out.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentScopeBoundaryReport

        ''' <summary>
        ''' Stores every value as given, with no clamping and no check that the status agrees with
        ''' the two Boolean flags.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOSurfaceTreatmentScopeBoundaryStatus,
                       inventoryEntryCount As Integer,
                       capturedLowRiskSurfaceCount As Integer,
                       runtimeAlignedSurfaceCount As Integer,
                       frameRuntimeProofPlanCount As Integer,
                       keepsInteractiveControlsOutOfSurfaceTreatment As Boolean,
                       hasNoParallelMaterialOrFramePath As Boolean)
            Me.Status = status
            Me.InventoryEntryCount = inventoryEntryCount
            Me.CapturedLowRiskSurfaceCount = capturedLowRiskSurfaceCount
            Me.RuntimeAlignedSurfaceCount = runtimeAlignedSurfaceCount
            Me.FrameRuntimeProofPlanCount = frameRuntimeProofPlanCount
            Me.KeepsInteractiveControlsOutOfSurfaceTreatment = keepsInteractiveControlsOutOfSurfaceTreatment
            Me.HasNoParallelMaterialOrFramePath = hasNoParallelMaterialOrFramePath
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentScopeBoundaryStatus
        ''' <summary>
        ''' Copied from the stage reports: inventory entries, low-risk captured count, low-risk
        ''' aligned count and frame-proof entries.
        ''' </summary>
        Friend ReadOnly Property InventoryEntryCount As Integer
        Friend ReadOnly Property CapturedLowRiskSurfaceCount As Integer
        Friend ReadOnly Property RuntimeAlignedSurfaceCount As Integer
        Friend ReadOnly Property FrameRuntimeProofPlanCount As Integer
        ''' <summary>
        ''' Equals the audit's combined check: the catalog-wide flag, every ownership consumer and
        ''' every stage path.
        ''' </summary>
        Friend ReadOnly Property KeepsInteractiveControlsOutOfSurfaceTreatment As Boolean
        Friend ReadOnly Property HasNoParallelMaterialOrFramePath As Boolean

        Friend ReadOnly Property IsSurfaceOnlyScopeLocked As Boolean
            Get
                ' Locked is decided by the status alone; the two Boolean properties are not
                ' consulted.
                Return Status = DRAVOLIOSurfaceTreatmentScopeBoundaryStatus.SurfaceOnlyScopeLocked
            End Get
        End Property

    End Class

End Namespace
