Namespace CommandActions

    ''' <summary>
    ''' Outcome of one attempt to run a command from a surface.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandInvocationResult

        Friend ReadOnly Property Status As DRAVOLIOCommandInvocationStatus
        ''' <summary>
        ''' ErrorMessage is never null; it holds text only in results built by Failed.
        ''' </summary>
        Friend ReadOnly Property ErrorMessage As String

        Private Sub New(status As DRAVOLIOCommandInvocationStatus, commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind, errorMessage As String)
            Me.Status = status
            ' A null message becomes empty, so callers can show ErrorMessage without a null check.
            Me.ErrorMessage = If(errorMessage, String.Empty)
        End Sub

        Friend ReadOnly Property Executed As Boolean
            Get
                ' Only the Success factory yields Executed; Disabled, Missing, NoShortcutMatch and
                ' Failed all leave this False.
                Return Status = DRAVOLIOCommandInvocationStatus.Executed
            End Get
        End Property

        ''' <summary>
        ''' Each factory fixes one status, so a result's status always matches the factory that
        ''' built it.
        ''' </summary>
        Friend Shared Function Success(commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind) As DRAVOLIOCommandInvocationResult
            Return New DRAVOLIOCommandInvocationResult(DRAVOLIOCommandInvocationStatus.Executed, commandId, sourceKind, String.Empty)
        End Function

        Friend Shared Function Disabled(commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind) As DRAVOLIOCommandInvocationResult
            Return New DRAVOLIOCommandInvocationResult(DRAVOLIOCommandInvocationStatus.Disabled, commandId, sourceKind, String.Empty)
        End Function

        Friend Shared Function Missing(commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind) As DRAVOLIOCommandInvocationResult
            Return New DRAVOLIOCommandInvocationResult(DRAVOLIOCommandInvocationStatus.Missing, commandId, sourceKind, String.Empty)
        End Function

        Friend Shared Function NoShortcutMatch() As DRAVOLIOCommandInvocationResult
            ' A shortcut that matched no command has no command id, so this passes an empty id and
            ' the Shortcut surface kind.
            Return New DRAVOLIOCommandInvocationResult(DRAVOLIOCommandInvocationStatus.NoShortcutMatch, String.Empty, DRAVOLIOCommandBindingSurfaceKind.Shortcut, String.Empty)
        End Function

        Friend Shared Function Failed(commandId As String, sourceKind As DRAVOLIOCommandBindingSurfaceKind, errorMessage As String) As DRAVOLIOCommandInvocationResult
            ' Failed is the only factory that passes an error message through.
            Return New DRAVOLIOCommandInvocationResult(DRAVOLIOCommandInvocationStatus.Failed, commandId, sourceKind, errorMessage)
        End Function

    End Class

End Namespace
