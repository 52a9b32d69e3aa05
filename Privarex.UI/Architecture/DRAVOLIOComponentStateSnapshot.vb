Namespace Architecture

    ''' <summary>
    ''' A component type with the interaction states resolved for it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentStateSnapshot

        Friend Sub New(componentType As Type, states As DRAVOLIOInteractionStateSet)
            Me.ComponentType = componentType
            Me.States = states
        End Sub

        Friend ReadOnly Property ComponentType As Type
        Friend ReadOnly Property States As DRAVOLIOInteractionStateSet

    End Class

End Namespace
