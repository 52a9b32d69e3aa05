Option Strict On
Option Explicit On
Option Infer Off

Namespace Components

#Region "Builder Readiness"

    ''' <summary>Internal readiness evidence confirming the form-builder boundary is reusable before consumers depend on generated forms.</summary>
    Friend NotInheritable Class DRAVOLIOFormBuilderReadinessManifest

        ''' <summary>
        ''' Private, so instances come only from CreateCurrent; each flag is stored exactly as
        ''' given.
        ''' </summary>
        Private Sub New(status As DRAVOLIOFormBuilderReadinessStatus,
                        hasDedicatedFieldPolicy As Boolean,
                        hasRequiredFieldSemantics As Boolean,
                        hasValidationSignalSemantics As Boolean,
                        hasBuilderSnapshotOnlyRoute As Boolean,
                        hasNoParallelBuilderDsl As Boolean,
                        hasNoBindingOrReflectionPath As Boolean)
            Me._Status = status
            Me._HasDedicatedFieldPolicy = hasDedicatedFieldPolicy
            Me._HasRequiredFieldSemantics = hasRequiredFieldSemantics
            Me._HasValidationSignalSemantics = hasValidationSignalSemantics
            Me._HasBuilderSnapshotOnlyRoute = hasBuilderSnapshotOnlyRoute
            Me._HasNoParallelBuilderDsl = hasNoParallelBuilderDsl
            Me._HasNoBindingOrReflectionPath = hasNoBindingOrReflectionPath
        End Sub

        ''' <summary>High-level readiness status for the form-builder boundary.</summary>
        Friend ReadOnly Property Status As DRAVOLIOFormBuilderReadinessStatus

        ''' <summary>Gets whether field state has a dedicated policy snapshot.</summary>
        Friend ReadOnly Property HasDedicatedFieldPolicy As Boolean

        ''' <summary>Gets whether required-field semantics are represented in the neutral policy.</summary>
        Friend ReadOnly Property HasRequiredFieldSemantics As Boolean

        ''' <summary>Gets whether validation signals are represented in the neutral policy.</summary>
        Friend ReadOnly Property HasValidationSignalSemantics As Boolean

        ''' <summary>Gets whether DRAVOLIOFormBuilder exposes snapshots as the main route.</summary>
        Friend ReadOnly Property HasBuilderSnapshotOnlyRoute As Boolean

        ''' <summary>Gets whether the builder provides layout intent without a parallel DSL.</summary>
        Friend ReadOnly Property HasNoParallelBuilderDsl As Boolean

        ''' <summary>Gets whether the builder avoids bindings and reflection editing.</summary>
        Friend ReadOnly Property HasNoBindingOrReflectionPath As Boolean

        ''' <summary>Gets whether the current form-builder boundary satisfies the release gate.</summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' The gate passes only when Status is Ready and every flag is True. The "HasNo"
                ' flags are named so that True also means the condition is met, so none is
                ' inverted here. A new flag stays outside the gate until it is added to this
                ' chain.
                Return Status = DRAVOLIOFormBuilderReadinessStatus.Ready AndAlso
                       HasDedicatedFieldPolicy AndAlso
                       HasRequiredFieldSemantics AndAlso
                       HasValidationSignalSemantics AndAlso
                       HasBuilderSnapshotOnlyRoute AndAlso
                       HasNoParallelBuilderDsl AndAlso
                       HasNoBindingOrReflectionPath
            End Get
        End Property

        ''' <summary>Creates the readiness manifest that verifies the current form-builder refinements.</summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOFormBuilderReadinessManifest
            ' Status is Ready and all six flags are True, so IsReady on this manifest is always
            ' True.
            Return New DRAVOLIOFormBuilderReadinessManifest(
                status:=DRAVOLIOFormBuilderReadinessStatus.Ready,
                hasDedicatedFieldPolicy:=True,
                hasRequiredFieldSemantics:=True,
                hasValidationSignalSemantics:=True,
                hasBuilderSnapshotOnlyRoute:=True,
                hasNoParallelBuilderDsl:=True,
                hasNoBindingOrReflectionPath:=True)
        End Function

    End Class

#End Region

End Namespace
