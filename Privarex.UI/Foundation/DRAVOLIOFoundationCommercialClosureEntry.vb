Option Strict On
Option Explicit On

Namespace Foundation

    ''' <summary>
    ''' One foundation hardening stage in the final commercial closure: its owner, closure contract,
    ''' gate and evidence report, its declared status and the ten facts the stage must prove.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationCommercialClosureEntry

        ''' <summary>
        ''' Text arguments may be Nothing or padded; they are stored trimmed, so whitespace-only
        ''' values count as missing.
        ''' </summary>
        Friend Sub New(stageName As String,
                       ownerSystem As String,
                       closureContractName As String,
                       gateName As String,
                       evidenceReportName As String,
                       status As DRAVOLIOFoundationCommercialClosureStatus,
                       inventoryReady As Boolean,
                       lifecycleReady As Boolean,
                       diagnosticsReady As Boolean,
                       regressionReady As Boolean,
                       compatibilityReady As Boolean,
                       driftReady As Boolean,
                       hasNoPublicApiExpansion As Boolean,
                       hasNoRuntimeBehaviorChange As Boolean,
                       hasNoWrapperAdapterBridgePath As Boolean,
                       hasNoParallelFoundationPath As Boolean,
                       summary As String)
            ' Each text is normalized before storing. A whitespace-only owner or gate name becomes
            ' empty, and that alone blocks closure readiness.
            Me.StageName = Normalize(stageName)
            Me.OwnerSystem = Normalize(ownerSystem)
            Me.ClosureContractName = Normalize(closureContractName)
            Me.GateName = Normalize(gateName)
            Me.EvidenceReportName = Normalize(evidenceReportName)
            ' Status is stored as given and is not derived from the flags. A Closed status with a
            ' False fact is still not ready.
            Me.Status = status
            ' The ten facts are stored exactly as passed. Readiness needs every one of them True,
            ' and nothing in this class sets or changes them later.
            Me.InventoryReady = inventoryReady
            Me.LifecycleReady = lifecycleReady
            Me.DiagnosticsReady = diagnosticsReady
            Me.RegressionReady = regressionReady
            Me.CompatibilityReady = compatibilityReady
            Me.DriftReady = driftReady
            Me.HasNoPublicApiExpansion = hasNoPublicApiExpansion
            Me.HasNoRuntimeBehaviorChange = hasNoRuntimeBehaviorChange
            Me.HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePath
            Me.HasNoParallelFoundationPath = hasNoParallelFoundationPath
            ' Summary is normalized like the other texts but has no part in readiness; an empty
            ' summary does not block closure.
            Me.Summary = Normalize(summary)
        End Sub

        Friend ReadOnly Property StageName As String
        Friend ReadOnly Property OwnerSystem As String
        Friend ReadOnly Property ClosureContractName As String
        Friend ReadOnly Property GateName As String
        Friend ReadOnly Property EvidenceReportName As String
        Friend ReadOnly Property Status As DRAVOLIOFoundationCommercialClosureStatus
        Friend ReadOnly Property InventoryReady As Boolean
        Friend ReadOnly Property LifecycleReady As Boolean
        Friend ReadOnly Property DiagnosticsReady As Boolean
        Friend ReadOnly Property RegressionReady As Boolean
        Friend ReadOnly Property CompatibilityReady As Boolean
        Friend ReadOnly Property DriftReady As Boolean
        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean
        Friend ReadOnly Property HasNoRuntimeBehaviorChange As Boolean
        Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean
        Friend ReadOnly Property HasNoParallelFoundationPath As Boolean
        Friend ReadOnly Property Summary As String

        ''' <summary>The stage name is the entry's identity; the report compares keys ignoring case.</summary>
        Friend ReadOnly Property Key As String
            Get
                ' StageName is trimmed, so " Alpha " and "Alpha" produce the same key. Any text
                ' change must go through Normalize to keep keys consistent.
                Return StageName
            End Get
        End Property

        ''' <summary>
        ''' Closed status, every pointer field present and all ten facts True.
        ''' </summary>
        Friend ReadOnly Property ReadyForFinalCommercialClosure As Boolean
            Get
                ' The checks short-circuit in order, starting with Status. Example: a Closed stage
                ' with all five names present and every fact True except DriftReady gives False. A
                ' stage whose EvidenceReportName was "  " also gives False, because trimming left
                ' it empty.
                Return Status = DRAVOLIOFoundationCommercialClosureStatus.Closed _
                   AndAlso StageName.Length > 0 _
                   AndAlso OwnerSystem.Length > 0 _
                   AndAlso ClosureContractName.Length > 0 _
                   AndAlso GateName.Length > 0 _
                   AndAlso EvidenceReportName.Length > 0 _
                   AndAlso InventoryReady _
                   AndAlso LifecycleReady _
                   AndAlso DiagnosticsReady _
                   AndAlso RegressionReady _
                   AndAlso CompatibilityReady _
                   AndAlso DriftReady _
                   AndAlso HasNoPublicApiExpansion _
                   AndAlso HasNoRuntimeBehaviorChange _
                   AndAlso HasNoWrapperAdapterBridgePath _
                   AndAlso HasNoParallelFoundationPath
            End Get
        End Property

        ''' <summary>
        ''' Turns Nothing into an empty string, then trims, so every stored text can be tested with
        ''' Length.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
