Option Strict On
Option Explicit On

Namespace Virtualization

    ''' <summary>
    ''' The dispatcher and lifecycle contract of one virtualization consumer: who dispatches its
    ''' scroll repeat pulses, and how that state is cancelled on unbind or owner detach. A composed
    ''' consumer instead proves the lifecycle of its child consumers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerLifecycleBinding

        Private Const ControlRuntimeServicesOwner As String = "DRAVOLIOControlRuntimeServices"
        Private Const FloatSessionOwner As String = "IMASFloatSession"
        Private Const ComposedChildConsumersOwner As String = "ComposedChildConsumers"

        Friend Sub New(consumerId As String,
                       dispatcherOwner As String,
                       requiresOfficialDispatcher As Boolean,
                       requiresRuntimeUnbindCancellation As Boolean,
                       requiresOwnerDetachCancellation As Boolean,
                       cancelsScrollRepeatOnDetach As Boolean,
                       requiresComposedChildLifecycleProof As Boolean)
            Me.ConsumerId = If(consumerId, String.Empty).Trim()
            Me.DispatcherOwner = If(dispatcherOwner, String.Empty).Trim()
            Me.RequiresOfficialDispatcher = requiresOfficialDispatcher
            Me.RequiresRuntimeUnbindCancellation = requiresRuntimeUnbindCancellation
            Me.RequiresOwnerDetachCancellation = requiresOwnerDetachCancellation
            Me.CancelsScrollRepeatOnDetach = cancelsScrollRepeatOnDetach
            Me.RequiresComposedChildLifecycleProof = requiresComposedChildLifecycleProof
        End Sub

        Friend ReadOnly Property ConsumerId As String
        Friend ReadOnly Property DispatcherOwner As String
        Friend ReadOnly Property RequiresOfficialDispatcher As Boolean
        Friend ReadOnly Property RequiresRuntimeUnbindCancellation As Boolean
        Friend ReadOnly Property RequiresOwnerDetachCancellation As Boolean
        Friend ReadOnly Property CancelsScrollRepeatOnDetach As Boolean
        Friend ReadOnly Property RequiresComposedChildLifecycleProof As Boolean

        Friend ReadOnly Property IsControlRuntimeDispatcher As Boolean
            Get
                Return String.Equals(DispatcherOwner, ControlRuntimeServicesOwner, StringComparison.Ordinal)
            End Get
        End Property

        Friend ReadOnly Property IsFloatSessionDispatcher As Boolean
            Get
                Return String.Equals(DispatcherOwner, FloatSessionOwner, StringComparison.Ordinal)
            End Get
        End Property

        Friend ReadOnly Property IsComposedDispatcher As Boolean
            Get
                Return String.Equals(DispatcherOwner, ComposedChildConsumersOwner, StringComparison.Ordinal)
            End Get
        End Property

        ''' <summary>
        ''' A composed consumer is ready with its child lifecycle proof. Any other consumer needs a
        ''' known dispatcher owner, the official dispatcher, a cancellation path (runtime unbind or
        ''' owner detach) and scroll-repeat cancellation on detach.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                If ConsumerId.Length = 0 Then Return False
                If IsComposedDispatcher Then Return RequiresComposedChildLifecycleProof
                Return (IsControlRuntimeDispatcher OrElse IsFloatSessionDispatcher) AndAlso
                    RequiresOfficialDispatcher AndAlso
                    (RequiresRuntimeUnbindCancellation OrElse RequiresOwnerDetachCancellation) AndAlso
                    CancelsScrollRepeatOnDetach
            End Get
        End Property

    End Class

End Namespace
