Namespace Architecture

    ''' <summary>
    ''' The interaction states a component declares, as one flags value.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInteractionStateSet

        Friend Sub New(states As DRAVOLIOInteractionState)
            Me.States = states
        End Sub

        Friend ReadOnly Property States As DRAVOLIOInteractionState

        ''' <summary>
        ''' True when every bit of state is declared. None is always declared.
        ''' </summary>
        Friend Function Has(state As DRAVOLIOInteractionState) As Boolean
            Return (States And state) = state
        End Function

        Public Overrides Function ToString() As String
            Return States.ToString()
        End Function

    End Class

End Namespace
