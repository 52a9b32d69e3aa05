Namespace TextInput
    ''' <summary>
    ''' Validation shown on a text box: its state, message and whether the indicator is drawn.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputValidationVisualState
        Friend Property State As DRAVOLIOTextValidationState
        Friend Property Message As String = String.Empty
        Friend Property ShowIndicator As Boolean = True

        ''' <summary>
        ''' Back to no validation; True when state or message changed.
        ''' </summary>
        Friend Function Clear() As Boolean
            Return SetValidation(DRAVOLIOTextValidationState.None, String.Empty)
        End Function

        Friend Function SetValidation(state As DRAVOLIOTextValidationState, message As String) As Boolean
            Dim normalized As String = If(message, String.Empty)
            If Me.State = state AndAlso String.Equals(Me.Message, normalized, StringComparison.Ordinal) Then Return False
            Me.State = state
            Me.Message = normalized
            Return True
        End Function
    End Class
End Namespace
