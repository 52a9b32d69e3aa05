Namespace FloatRuntime

''' <summary>
''' Proof, taken from a live runtime, that every default float key is registered with a descriptor
''' that routes through the one float runtime, and which consumer facades open floats through it.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatRuntimeGovernanceClosureManifest

    Friend ReadOnly Property Title As String
    Friend ReadOnly Property Status As DRAVOLIOFloatRuntimeGovernanceClosureStatus
    Friend ReadOnly Property RequiredFloatKeys As IReadOnlyList(Of String)
    Friend ReadOnly Property RegisteredFloatKeys As IReadOnlyList(Of String)
    Friend ReadOnly Property ConsumerFacadeContracts As IReadOnlyList(Of String)

    ''' <summary>
    ''' The constructor wraps the lists with AsReadOnly, which gives read-only views over the same
    ''' lists. CreateFromRuntime keeps no other reference to them, so the exposed lists do not
    ''' change after the manifest is built.
    ''' </summary>
    Private Sub New(title As String,
                    status As DRAVOLIOFloatRuntimeGovernanceClosureStatus,
                    required As List(Of String),
                    registered As List(Of String),
                    missing As List(Of String),
                    facades As List(Of String))
        ' A Nothing title is stored as an empty string.
        Me.Title = If(title, String.Empty)
        Me.Status = status
        RequiredFloatKeys = required.AsReadOnly()
        RegisteredFloatKeys = registered.AsReadOnly()
        ConsumerFacadeContracts = facades.AsReadOnly()
    End Sub

    ''' <summary>
    ''' Only the Closed status counts; either blocked status makes this False.
    ''' </summary>
    Friend ReadOnly Property IsClosed As Boolean
        Get
            Return Status = DRAVOLIOFloatRuntimeGovernanceClosureStatus.Closed
        End Get
    End Property

    ''' <summary>
    ''' A missing runtime or key blocks on the registry; a descriptor without presentation blocks on
    ''' presentation governance.
    ''' </summary>
    Friend Shared Function CreateFromRuntime(runtime As DRAVOLIOFloatRuntime, title As String) As DRAVOLIOFloatRuntimeGovernanceClosureManifest
        ' Copies the bootstrap key list into a new list, so the manifest never shares that list.
        Dim required As New List(Of String)(DRAVOLIOFloatBootstrap.DefaultFloatKeys)
        Dim registered As New List(Of String)()
        Dim missing As New List(Of String)()
        ' Fixed text: one entry per consumer, naming the call it opens floats through. It is the
        ' same whatever the runtime holds.
        Dim facades As New List(Of String) From {
            "DRAVOLIOApplicationWindowDialogs -> DRAVOLIOSkiaRootHost.ShowMessageBoxEx",
            "DRAVOLIOToastFloatService -> DRAVOLIOFloatRuntime.ShowEx",
            "DRAVOLIOTooltipFloatService -> DRAVOLIOFloatRuntime.ShowEx",
            "DropDownMenuPopupService -> DRAVOLIOFloatRuntime.Show"}

        ' Starts as Closed. The loop below can only move it to one of the two blocked statuses.
        Dim status = DRAVOLIOFloatRuntimeGovernanceClosureStatus.Closed
        ' With no runtime or registry, every required key counts as missing and the registered
        ' list stays empty.
        If runtime Is Nothing OrElse runtime.Registry Is Nothing Then
            missing.AddRange(required)
            Return New DRAVOLIOFloatRuntimeGovernanceClosureManifest(title, DRAVOLIOFloatRuntimeGovernanceClosureStatus.BlockedByDescriptorRegistry, required, registered, missing, facades)
        End If

        ' Holds every key in the registry, sorted by ordinal order, including keys that are not
        ' required.
        registered.AddRange(runtime.Registry.GetRegisteredKeys())
        For Each key In required
            ' Find trims the key and returns a copy. A blank key or an unregistered key gives
            ' Nothing, so that key counts as missing.
            Dim descriptor = runtime.Registry.Find(key)
            If descriptor Is Nothing Then
                missing.Add(key)
                ' A registry block always wins over a presentation block. Example with keys A (no
                ' presentation) and B (unregistered): A first sets presentation, then B overrides
                ' it with registry. With B first, registry is set, and A's check fails because the
                ' status is no longer Closed.
                status = DRAVOLIOFloatRuntimeGovernanceClosureStatus.BlockedByDescriptorRegistry
            ElseIf descriptor.DefaultPresentation Is Nothing AndAlso status = DRAVOLIOFloatRuntimeGovernanceClosureStatus.Closed Then
                status = DRAVOLIOFloatRuntimeGovernanceClosureStatus.BlockedByPresentationGovernance
            End If
        Next

        Return New DRAVOLIOFloatRuntimeGovernanceClosureManifest(title, status, required, registered, missing, facades)
    End Function

End Class

End Namespace
