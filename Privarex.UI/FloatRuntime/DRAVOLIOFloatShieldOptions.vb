Namespace FloatRuntime

''' <summary>
''' Runtime form of a dialog shield: which ways of closing or covering a float stay allowed while
''' the shield is up.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatShieldOptions

    Friend Shared ReadOnly Property None As New DRAVOLIOFloatShieldOptions(DRAVOLIOFloatShieldMode.None)

    Friend Property Mode As DRAVOLIOFloatShieldMode
    Friend Property Reason As DRAVOLIOFloatShieldReason = DRAVOLIOFloatShieldReason.None
    Friend Property AllowCancel As Boolean = True
    Friend Property AllowEscape As Boolean
    Friend Property AllowOutsideDismiss As Boolean
    Friend Property AllowReplace As Boolean
    Friend Property AllowCloseAll As Boolean
    Friend Property BlockHigherLayer As Boolean

    Friend Sub New(mode As DRAVOLIOFloatShieldMode)
        Me.Mode = mode
    End Sub

    ''' <summary>
    ''' True when the shield restricts anything, that is when its mode is not None.
    ''' </summary>
    Friend ReadOnly Property IsActive As Boolean
        Get
            Return Mode <> DRAVOLIOFloatShieldMode.None
        End Get
    End Property

    Friend Function Clone() As DRAVOLIOFloatShieldOptions
        Return New DRAVOLIOFloatShieldOptions(Mode) With {
            .Reason = Reason,
            .AllowCancel = AllowCancel,
            .AllowEscape = AllowEscape,
            .AllowOutsideDismiss = AllowOutsideDismiss,
            .AllowReplace = AllowReplace,
            .AllowCloseAll = AllowCloseAll,
            .BlockHigherLayer = BlockHigherLayer
        }
    End Function

End Class

End Namespace
