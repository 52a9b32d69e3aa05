' Records in one object whether the transfer list control meets its readiness conditions and which
' status follows from them. CreateDefault reads the constant flags from
' DRAVOLIOTransferListPolicy, fixes the control-surface flag at True and derives the status by
' checking the flags in order, so later checks overwrite earlier ones. Since every flag it reads
' is True, the default status is Ready. The virtualization flag is stored and shown but plays no
' part in choosing the status.
Option Strict On
Option Explicit On

Namespace Components
    Friend NotInheritable Class DRAVOLIOTransferListReadinessManifest
        ''' <summary>
        ''' Stores every argument exactly as given. The status is not recalculated from the flags
        ''' here, so only CreateDefault guarantees that they agree.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOTransferListReadinessStatus, hasOfficialControlSurface As Boolean,
                       hasNoBindingEnginePath As Boolean, hasNoPermissionModelPath As Boolean,
                       hasNoDragDropRuntimePath As Boolean, hasNoVirtualizationSubsystemPath As Boolean,
                       hasNoDualListBoxWrapperPath As Boolean)
            _Status = status
            _HasOfficialControlSurface = hasOfficialControlSurface
            _HasNoBindingEnginePath = hasNoBindingEnginePath
            _HasNoPermissionModelPath = hasNoPermissionModelPath
            _HasNoDragDropRuntimePath = hasNoDragDropRuntimePath
            _HasNoVirtualizationSubsystemPath = hasNoVirtualizationSubsystemPath
            _HasNoDualListBoxWrapperPath = hasNoDualListBoxWrapperPath
        End Sub

        Friend Shared Function CreateDefault() As DRAVOLIOTransferListReadinessManifest
            ' The control-surface flag is fixed here rather than read from the policy, so the
            ' IncompleteEvidence branch can be reached only through the dual-list-box wrapper
            ' flag.
            Dim hasSurface As Boolean = True
            Dim noBindingEnginePath As Boolean = DRAVOLIOTransferListPolicy.HasNoBindingEnginePath()
            Dim noPermissionModelPath As Boolean = DRAVOLIOTransferListPolicy.HasNoPermissionModelPath()
            Dim noDragDropRuntimePath As Boolean = DRAVOLIOTransferListPolicy.HasNoDragDropRuntimePath()
            Dim noVirtualizationSubsystemPath As Boolean =
                DRAVOLIOTransferListPolicy.HasNoVirtualizationSubsystemPath()
            Dim noDualListBoxWrapperPath As Boolean = DRAVOLIOTransferListPolicy.HasNoDualListBoxWrapperPath()
            Dim resolvedStatus As DRAVOLIOTransferListReadinessStatus = DRAVOLIOTransferListReadinessStatus.Ready
            ' The checks run from lowest to highest priority, and each one that fails replaces the
            ' status. If both the binding and drag-drop flags are False, the result is
            ' BlockedByDragDropRuntimeLeak.
            If Not hasSurface OrElse Not noDualListBoxWrapperPath Then
                resolvedStatus = DRAVOLIOTransferListReadinessStatus.IncompleteEvidence
            End If
            If Not noBindingEnginePath Then
                resolvedStatus = DRAVOLIOTransferListReadinessStatus.BlockedByParallelBinding
            End If
            If Not noPermissionModelPath Then
                resolvedStatus = DRAVOLIOTransferListReadinessStatus.BlockedByPermissionOwnershipLeak
            End If
            If Not noDragDropRuntimePath Then
                resolvedStatus = DRAVOLIOTransferListReadinessStatus.BlockedByDragDropRuntimeLeak
            End If

            Return New DRAVOLIOTransferListReadinessManifest(
                resolvedStatus, hasSurface, noBindingEnginePath, noPermissionModelPath, noDragDropRuntimePath,
                noVirtualizationSubsystemPath, noDualListBoxWrapperPath)
        End Function

        Friend ReadOnly Property Status As DRAVOLIOTransferListReadinessStatus
        Friend ReadOnly Property HasOfficialControlSurface As Boolean
        Friend ReadOnly Property HasNoBindingEnginePath As Boolean
        Friend ReadOnly Property HasNoPermissionModelPath As Boolean
        Friend ReadOnly Property HasNoDragDropRuntimePath As Boolean
        Friend ReadOnly Property HasNoVirtualizationSubsystemPath As Boolean
        Friend ReadOnly Property HasNoDualListBoxWrapperPath As Boolean
    End Class
End Namespace
