' Models command bindings from a ViewModel source to a command registry, along with the records
' that describe their lifecycle state. A lease holds only weak references to the registry and the
' source, so it keeps neither of them alive. Its Status, CanExecute and Execute first check
' whether the lease was released and then whether the source is still reachable. Release asks the
' registry to drop the command once and marks the lease released. ToRecord copies the current
' status into an immutable record whose computed flags classify it as command or subscription
' evidence.
Imports Privarex.UI.CommandActions

Namespace DataBinding
Friend NotInheritable Class DRAVOLIOViewModelBindingLifecycleRecord
    Friend Sub New(status As DRAVOLIOViewModelBindingLifecycleStatus, detail As String, Optional commandId As String = "", Optional usesWeakSourceReference As Boolean = False, Optional canRelease As Boolean = False, Optional isLoopGuardEvidence As Boolean = False, Optional isReflectionCacheEvidence As Boolean = False)
        Me.Status = status
        Me.Detail = Normalize(detail)
        Me.CommandId = Normalize(commandId)
        Me.UsesWeakSourceReference = usesWeakSourceReference
        Me.CanRelease = canRelease
        Me.IsLoopGuardEvidence = isLoopGuardEvidence
        Me.IsReflectionCacheEvidence = isReflectionCacheEvidence
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOViewModelBindingLifecycleStatus

    Friend ReadOnly Property Detail As String

    Friend ReadOnly Property CommandId As String

    Friend ReadOnly Property UsesWeakSourceReference As Boolean

    Friend ReadOnly Property CanRelease As Boolean

    Friend ReadOnly Property IsLoopGuardEvidence As Boolean

    Friend ReadOnly Property IsReflectionCacheEvidence As Boolean

    ''' <summary>
    ''' True only for a record with a non-empty command id that reports weak source use,
    ''' releasability and a registered or released status; a lease record whose source was collected
    ''' reports SourceUnavailable and so fails this check.
    ''' </summary>
    Friend ReadOnly Property IsCommandLifecycleEvidence As Boolean
        Get
            Return CommandId.Length > 0 AndAlso UsesWeakSourceReference AndAlso CanRelease AndAlso (Status = DRAVOLIOViewModelBindingLifecycleStatus.CommandRegistered OrElse Status = DRAVOLIOViewModelBindingLifecycleStatus.CommandReleased)
        End Get
    End Property

    Friend ReadOnly Property IsSourceSubscriptionEvidence As Boolean
        Get
            Return Status = DRAVOLIOViewModelBindingLifecycleStatus.SourceNotificationSubscribed OrElse Status = DRAVOLIOViewModelBindingLifecycleStatus.SourceNotificationUnsubscribed
        End Get
    End Property

    Private Shared Function Normalize(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function
End Class

Friend NotInheritable Class DRAVOLIOViewModelCommandBindingLease
    Private ReadOnly _registry As WeakReference
    Private ReadOnly _source As WeakReference
    Private _released As Boolean

    ''' <summary>
    ''' A null registry or source throws at once, so both weak references start with a target.
    ''' </summary>
    Friend Sub New(registry As DRAVOLIOCommandRegistry, source As DRAVOLIOViewModelBindingSource, commandId As String, executeMemberName As String, canExecuteMemberName As String)
        If registry Is Nothing Then Throw New ArgumentNullException("registry")
        If source Is Nothing Then Throw New ArgumentNullException("source")

        _registry = New WeakReference(registry)
        _source = New WeakReference(source)
        ' The id is normalized by the registry's shared helper, and this same value is what
        ' Release later passes to ReleaseRegisteredCommand.
        Me.CommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
        Me.ExecuteMemberName = Normalize(executeMemberName)
        Me.CanExecuteMemberName = Normalize(canExecuteMemberName)
    End Sub

    Friend ReadOnly Property CommandId As String

    Friend ReadOnly Property ExecuteMemberName As String

    Friend ReadOnly Property CanExecuteMemberName As String

    ''' <summary>
    ''' This flag and CanRelease are True for every lease, so records built by ToRecord always carry
    ''' both.
    ''' </summary>
    Friend ReadOnly Property UsesWeakSourceReference As Boolean
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property CanRelease As Boolean
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property IsReleased As Boolean
        Get
            Return _released
        End Get
    End Property

    Friend ReadOnly Property Status As DRAVOLIOViewModelBindingLifecycleStatus
        Get
            ' Release takes priority: a released lease reports CommandReleased even after its
            ' source has been collected.
            If _released Then Return DRAVOLIOViewModelBindingLifecycleStatus.CommandReleased
            If _source.Target Is Nothing Then Return DRAVOLIOViewModelBindingLifecycleStatus.SourceUnavailable
            Return DRAVOLIOViewModelBindingLifecycleStatus.CommandRegistered
        End Get
    End Property

    Friend Function CanExecute(context As DRAVOLIOCommandExecutionContext) As Boolean
        If _released Then Return False
        Dim source As DRAVOLIOViewModelBindingSource = TryCast(_source.Target, DRAVOLIOViewModelBindingSource)
        ' A collected source disables the command instead of raising an error.
        If source Is Nothing Then Return False
        Return source.EvaluateCanExecute(CanExecuteMemberName, context)
    End Function

    Friend Sub Execute(context As DRAVOLIOCommandExecutionContext)
        ' Executing a released lease does nothing, whereas a collected source throws
        ' ObjectDisposedException and a failed invocation throws InvalidOperationException
        ' carrying the source's diagnostics text.
        If _released Then Exit Sub
        Dim source As DRAVOLIOViewModelBindingSource = TryCast(_source.Target, DRAVOLIOViewModelBindingSource)
        If source Is Nothing Then Throw New ObjectDisposedException("DRAVOLIOViewModelBinder")
        Dim diagnostics As String = String.Empty
        If Not source.TryInvokeCommandAction(ExecuteMemberName, context, diagnostics) Then Throw New InvalidOperationException(diagnostics)
    End Sub

    Friend Function Release() As DRAVOLIOViewModelBindingLifecycleStatus
        ' Repeated calls return the same status without calling the registry again; if the
        ' registry was already collected, the lease is still marked released.
        If _released Then Return DRAVOLIOViewModelBindingLifecycleStatus.CommandReleased
        Dim registry As DRAVOLIOCommandRegistry = TryCast(_registry.Target, DRAVOLIOCommandRegistry)
        If registry IsNot Nothing Then registry.ReleaseRegisteredCommand(CommandId)
        _released = True
        Return DRAVOLIOViewModelBindingLifecycleStatus.CommandReleased
    End Function

    Friend Function ToRecord() As DRAVOLIOViewModelBindingLifecycleRecord
        ' The loop-guard and reflection-cache flags stay at their False defaults in lease records.
        Return New DRAVOLIOViewModelBindingLifecycleRecord(Status, If(_released, "Command binding lease has been released.", "Command binding lease uses a weak ViewModel source route."), CommandId, UsesWeakSourceReference, CanRelease)
    End Function

    Private Shared Function Normalize(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function
End Class
End Namespace
