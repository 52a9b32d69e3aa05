' Records DRAVOLIOTagInput readiness as a snapshot of one status value and eight capability flags,
' all set once through the private constructor. CreateCurrent is the only factory and supplies
' Ready with every flag True, so IsReady is True for the instance it returns. IsReady joins all
' nine values with AndAlso, so one False flag or any other status makes the whole snapshot not
' ready.
Namespace Components

    ''' <summary>
    ''' Readiness snapshot for DRAVOLIOTagInput. It counts as ready only when the status and every
    ''' capability flag agree.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTagInputReadinessManifest
        Inherits Object

        ''' <summary>
        ''' Status alone does not decide readiness; IsReady also needs each of the eight flags
        ''' below.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOTagInputReadinessStatus
        Friend ReadOnly Property ControlName As String
        Friend ReadOnly Property HasPremiumChrome As Boolean
        Friend ReadOnly Property HasKeyboardRoute As Boolean
        Friend ReadOnly Property HasInlineEntryPolicy As Boolean
        Friend ReadOnly Property HasCapacityPolicy As Boolean
        Friend ReadOnly Property HasRtlAwareLayout As Boolean
        Friend ReadOnly Property UsesApplicationWindowGateway As Boolean
        Friend ReadOnly Property HasNoParallelSuggestionPath As Boolean
        Friend ReadOnly Property HasNoParallelFilterPath As Boolean

        Private Sub New(ByVal status As DRAVOLIOTagInputReadinessStatus,
                        ByVal controlName As String,
                        ByVal hasPremiumChrome As Boolean,
                        ByVal hasKeyboardRoute As Boolean,
                        ByVal hasInlineEntryPolicy As Boolean,
                        ByVal hasCapacityPolicy As Boolean,
                        ByVal hasRtlAwareLayout As Boolean,
                        ByVal usesApplicationWindowGateway As Boolean,
                        ByVal hasNoParallelSuggestionPath As Boolean,
                        ByVal hasNoParallelFilterPath As Boolean)

            Me.Status = status
            ' A Nothing name is stored as an empty string, so ControlName never returns Nothing.
            Me.ControlName = If(controlName, String.Empty)
            Me.HasPremiumChrome = hasPremiumChrome
            Me.HasKeyboardRoute = hasKeyboardRoute
            Me.HasInlineEntryPolicy = hasInlineEntryPolicy
            Me.HasCapacityPolicy = hasCapacityPolicy
            Me.HasRtlAwareLayout = hasRtlAwareLayout
            Me.UsesApplicationWindowGateway = usesApplicationWindowGateway
            Me.HasNoParallelSuggestionPath = hasNoParallelSuggestionPath
            Me.HasNoParallelFilterPath = hasNoParallelFilterPath
        End Sub

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Checks the status first and stops at the first False value.
                Return Status = DRAVOLIOTagInputReadinessStatus.Ready AndAlso
                       HasPremiumChrome AndAlso
                       HasKeyboardRoute AndAlso
                       HasInlineEntryPolicy AndAlso
                       HasCapacityPolicy AndAlso
                       HasRtlAwareLayout AndAlso
                       UsesApplicationWindowGateway AndAlso
                       HasNoParallelSuggestionPath AndAlso
                       HasNoParallelFilterPath
            End Get
        End Property

        ''' <summary>
        ''' Changing any argument here to False, or the status to anything other than Ready, is
        ''' enough to make IsReady return False.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOTagInputReadinessManifest
            Return New DRAVOLIOTagInputReadinessManifest(
                DRAVOLIOTagInputReadinessStatus.Ready,
                "DRAVOLIOTagInput",
                True,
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
