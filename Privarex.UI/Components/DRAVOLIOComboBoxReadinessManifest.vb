' Records whether the combo box control meets a fixed set of readiness criteria, held as a status
' value plus seven Boolean capability flags. All of them are set once in the private constructor
' and exposed read-only. IsReady combines them into one answer. CreateCurrent is the only member
' that builds an instance, and it returns a manifest with Ready status and every flag set.
Namespace Components
Friend NotInheritable Class DRAVOLIOComboBoxReadinessManifest

    ''' <summary>
    ''' IsReady checks the status separately from the flags, so a status other than Ready makes the
    ''' manifest not ready even when all seven flags are true.
    ''' </summary>
    Private ReadOnly _Status As DRAVOLIOComboBoxReadinessStatus
    Private ReadOnly _ControlName As String
    Private ReadOnly _HasOfficialFloatDropdown As Boolean
    Private ReadOnly _HasReadOnlyItemGateway As Boolean
    Private ReadOnly _HasDropdownLifecycleForItemMutation As Boolean
    Private ReadOnly _HasKeyboardTraversalAndSearch As Boolean
    Private ReadOnly _HasSelectionSyncForOpenDropdown As Boolean
    Private ReadOnly _HasMeasuredDropdownGeometryPolicy As Boolean
    ''' <summary>
    ''' This flag is named for something being absent, but True still means the criterion is met,
    ''' and IsReady requires it to be True like the other flags.
    ''' </summary>
    Private ReadOnly _HasNoParallelDropdownOrNativeWrapper As Boolean

    Private Sub New(
        status As DRAVOLIOComboBoxReadinessStatus,
        controlName As String,
        hasOfficialFloatDropdown As Boolean,
        hasReadOnlyItemGateway As Boolean,
        hasDropdownLifecycleForItemMutation As Boolean,
        hasKeyboardTraversalAndSearch As Boolean,
        hasSelectionSyncForOpenDropdown As Boolean,
        hasMeasuredDropdownGeometryPolicy As Boolean,
        hasNoParallelDropdownOrNativeWrapper As Boolean)

        _Status = status
        ' A null name is stored as an empty string, so ControlName never returns null.
        _ControlName = If(controlName, String.Empty)
        _HasOfficialFloatDropdown = hasOfficialFloatDropdown
        _HasReadOnlyItemGateway = hasReadOnlyItemGateway
        _HasDropdownLifecycleForItemMutation = hasDropdownLifecycleForItemMutation
        _HasKeyboardTraversalAndSearch = hasKeyboardTraversalAndSearch
        _HasSelectionSyncForOpenDropdown = hasSelectionSyncForOpenDropdown
        _HasMeasuredDropdownGeometryPolicy = hasMeasuredDropdownGeometryPolicy
        _HasNoParallelDropdownOrNativeWrapper = hasNoParallelDropdownOrNativeWrapper

    End Sub

    Friend ReadOnly Property Status As DRAVOLIOComboBoxReadinessStatus
        Get
            Return _Status
        End Get
    End Property

    Friend ReadOnly Property ControlName As String
        Get
            Return _ControlName
        End Get
    End Property

    Friend ReadOnly Property HasOfficialFloatDropdown As Boolean
        Get
            Return _HasOfficialFloatDropdown
        End Get
    End Property

    Friend ReadOnly Property HasReadOnlyItemGateway As Boolean
        Get
            Return _HasReadOnlyItemGateway
        End Get
    End Property

    Friend ReadOnly Property HasDropdownLifecycleForItemMutation As Boolean
        Get
            Return _HasDropdownLifecycleForItemMutation
        End Get
    End Property

    Friend ReadOnly Property HasKeyboardTraversalAndSearch As Boolean
        Get
            Return _HasKeyboardTraversalAndSearch
        End Get
    End Property

    Friend ReadOnly Property HasSelectionSyncForOpenDropdown As Boolean
        Get
            Return _HasSelectionSyncForOpenDropdown
        End Get
    End Property

    Friend ReadOnly Property HasMeasuredDropdownGeometryPolicy As Boolean
        Get
            Return _HasMeasuredDropdownGeometryPolicy
        End Get
    End Property

    Friend ReadOnly Property HasNoParallelDropdownOrNativeWrapper As Boolean
        Get
            Return _HasNoParallelDropdownOrNativeWrapper
        End Get
    End Property

    ''' <summary>
    ''' True only when the status is Ready and all seven flags are set. One false flag is enough to
    ''' make the whole manifest not ready, however many other criteria hold.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIOComboBoxReadinessStatus.Ready AndAlso
                HasOfficialFloatDropdown AndAlso
                HasReadOnlyItemGateway AndAlso
                HasDropdownLifecycleForItemMutation AndAlso
                HasKeyboardTraversalAndSearch AndAlso
                HasSelectionSyncForOpenDropdown AndAlso
                HasMeasuredDropdownGeometryPolicy AndAlso
                HasNoParallelDropdownOrNativeWrapper
        End Get
    End Property

    ''' <summary>
    ''' Builds the manifest for the current control from hard-coded values. The status is Ready and
    ''' every flag passed is True, so IsReady on the result is True. Changing any one of these
    ''' arguments to False changes that result.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOComboBoxReadinessManifest
        Return New DRAVOLIOComboBoxReadinessManifest(
            DRAVOLIOComboBoxReadinessStatus.Ready,
            "DRAVOLIOComboBox",
            True,
            True,
            True,
            True,
            True,
            True,
            True)

    End Function

End Class
End Namespace
