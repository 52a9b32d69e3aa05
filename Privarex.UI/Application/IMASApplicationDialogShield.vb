' Declares the operations of a dialog shield, each keyed by an owner control, and the options that
' configure a shield. The interface covers showing, hiding and updating a shield and moving it in
' z-order relative to other controls and to an IMASDialog. DRAVOLIOApplicationDialogShieldOptions
' holds a mode, a reason and several permission flags. ToFloatShieldOptions converts these options
' into the FloatRuntime options type, translating the two enums through private Select Case maps
' and copying the flags unchanged.
Imports Privarex.UI.FloatRuntime

Namespace Application

    Public Interface IMASApplicationDialogShield
        ''' <summary>
        ''' Every member takes the owner control as its first argument, so one implementation can
        ''' serve several owners.
        ''' </summary>
        Sub ShowShield(owner As Control, options As DRAVOLIOApplicationDialogShieldOptions)
        Sub HideShield(owner As Control)
        Sub UpdateOptions(owner As Control, options As DRAVOLIOApplicationDialogShieldOptions)
        Sub BringShieldToFront(owner As Control)
        Sub SendShieldToBack(owner As Control)
        Sub LowerShieldBelow(owner As Control, below As Control)
        Sub LowerDialogBelowShield(owner As Control, dialog As IMASDialog)
    End Interface

    Public NotInheritable Class DRAVOLIOApplicationDialogShieldOptions
        ''' <summary>
        ''' None is a single shared instance of a mutable class, so any change to its properties is
        ''' seen by every user of None; Clone gives an independent copy to modify.
        ''' </summary>
        Public Shared ReadOnly Property None As New DRAVOLIOApplicationDialogShieldOptions(DRAVOLIOApplicationDialogShieldMode.None)

        Public Property Mode As DRAVOLIOApplicationDialogShieldMode
        Public Property Reason As DRAVOLIOApplicationDialogShieldReason
        Public Property AllowCancel As Boolean
        Public Property AllowEscape As Boolean
        Public Property AllowOutsideDismiss As Boolean
        Public Property AllowReplace As Boolean
        Public Property AllowCloseAll As Boolean
        Public Property BlockHigherLayer As Boolean

        ''' <summary>
        ''' By default AllowCancel is True and every other flag is False with Reason None, so
        ''' New(Soft) permits cancel but not Escape, outside dismiss, replace or close-all.
        ''' </summary>
        Public Sub New(mode As DRAVOLIOApplicationDialogShieldMode)
            Me.Mode = mode
            Me.Reason = DRAVOLIOApplicationDialogShieldReason.None
            Me.AllowCancel = True
            Me.AllowEscape = False
            Me.AllowOutsideDismiss = False
            Me.AllowReplace = False
            Me.AllowCloseAll = False
            Me.BlockHigherLayer = False
        End Sub

        Public Function Clone() As DRAVOLIOApplicationDialogShieldOptions
            ' Mode goes through the constructor and the other properties then overwrite the
            ' constructor defaults, so the copy matches the source in every property.
            Return New DRAVOLIOApplicationDialogShieldOptions(Mode) With {
                .Reason = Reason,
                .AllowCancel = AllowCancel,
                .AllowEscape = AllowEscape,
                .AllowOutsideDismiss = AllowOutsideDismiss,
                .AllowReplace = AllowReplace,
                .AllowCloseAll = AllowCloseAll,
                .BlockHigherLayer = BlockHigherLayer
            }
        End Function

        Friend Function ToFloatShieldOptions() As Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldOptions
            ' The flags are copied one to one; only Mode and Reason need mapping because the
            ' FloatRuntime side uses its own enum types.
            Return New Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldOptions(ToFloatShieldMode(Mode)) With {
                .Reason = ToFloatShieldReason(Reason),
                .AllowCancel = AllowCancel,
                .AllowEscape = AllowEscape,
                .AllowOutsideDismiss = AllowOutsideDismiss,
                .AllowReplace = AllowReplace,
                .AllowCloseAll = AllowCloseAll,
                .BlockHigherLayer = BlockHigherLayer
            }
        End Function

        Private Shared Function ToFloatShieldMode(mode As DRAVOLIOApplicationDialogShieldMode) As Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldMode
            ' Values are matched by name, and any value not listed, including None or an undefined
            ' numeric value, falls through to the FloatRuntime None mode.
            Select Case mode
                Case DRAVOLIOApplicationDialogShieldMode.Soft
                    Return Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldMode.Soft
                Case DRAVOLIOApplicationDialogShieldMode.DecisionRequired
                    Return Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldMode.DecisionRequired
                Case DRAVOLIOApplicationDialogShieldMode.SystemLocked
                    Return Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldMode.SystemLocked
                Case Else
                    Return Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldMode.None
            End Select
        End Function

        Private Shared Function ToFloatShieldReason(reason As DRAVOLIOApplicationDialogShieldReason) As Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldReason
            ' Five reasons are mapped explicitly; any other value becomes the FloatRuntime None
            ' reason.
            Select Case reason
                Case DRAVOLIOApplicationDialogShieldReason.RequiresUserDecision
                    Return Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldReason.RequiresUserDecision
                Case DRAVOLIOApplicationDialogShieldReason.CriticalConfirmation
                    Return Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldReason.CriticalConfirmation
                Case DRAVOLIOApplicationDialogShieldReason.InProgressOperation
                    Return Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldReason.InProgressOperation
                Case DRAVOLIOApplicationDialogShieldReason.PreventDataLoss
                    Return Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldReason.PreventDataLoss
                Case DRAVOLIOApplicationDialogShieldReason.OwnedModalFlow
                    Return Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldReason.OwnedModalFlow
                Case Else
                    Return Privarex.UI.FloatRuntime.DRAVOLIOFloatShieldReason.None
            End Select
        End Function
    End Class
End Namespace
