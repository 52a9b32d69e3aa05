' Describes one owner of time or motion: an id, a display name, five usage flags and a reason for
' a timer exception. The constructor turns Nothing strings into empty strings and trims them.
' IsStructurallyValid then checks that the record is internally consistent.
Option Strict On
Option Explicit On
Option Infer On

Namespace Timing
Friend NotInheritable Class DRAVOLIOTimeMotionOwnershipRecord
    Friend Sub New(ByVal ownerId As String,
                   ByVal displayName As String,
                   ByVal usesCentralTimeProvider As Boolean,
                   ByVal usesVisualClock As Boolean,
                   ByVal usesInteractionClock As Boolean,
                   ByVal ownsSchedulingBoundary As Boolean,
                   ByVal isApprovedTimerException As Boolean,
                   ByVal exceptionReason As String)
        Me.OwnerId = If(ownerId, String.Empty).Trim()
        Me.DisplayName = If(displayName, String.Empty).Trim()
        Me.UsesCentralTimeProvider = usesCentralTimeProvider
        Me.UsesVisualClock = usesVisualClock
        Me.UsesInteractionClock = usesInteractionClock
        Me.OwnsSchedulingBoundary = ownsSchedulingBoundary
        Me.IsApprovedTimerException = isApprovedTimerException
        Me.ExceptionReason = If(exceptionReason, String.Empty).Trim()
    End Sub

    Friend ReadOnly Property OwnerId As String

    Friend ReadOnly Property DisplayName As String

    Friend ReadOnly Property UsesCentralTimeProvider As Boolean

    Friend ReadOnly Property UsesVisualClock As Boolean

    Friend ReadOnly Property UsesInteractionClock As Boolean

    Friend ReadOnly Property OwnsSchedulingBoundary As Boolean

    Friend ReadOnly Property IsApprovedTimerException As Boolean

    Friend ReadOnly Property ExceptionReason As String

    ''' <summary>
    ''' Example: a record with all five flags False is invalid. So is a record that sets the
    ''' exception flag with a reason of "  ", because trimming reduces that reason to empty.
    ''' </summary>
    Friend ReadOnly Property IsStructurallyValid As Boolean
        Get
            If String.IsNullOrWhiteSpace(Me.OwnerId) OrElse String.IsNullOrWhiteSpace(Me.DisplayName) Then
                Return False
            End If
            If Me.IsApprovedTimerException AndAlso String.IsNullOrWhiteSpace(Me.ExceptionReason) Then
                Return False
            End If
            If Not Me.UsesCentralTimeProvider AndAlso Not Me.UsesVisualClock AndAlso Not Me.UsesInteractionClock AndAlso Not Me.OwnsSchedulingBoundary AndAlso Not Me.IsApprovedTimerException Then
                Return False
            End If
            Return True
        End Get
    End Property
End Class
End Namespace
