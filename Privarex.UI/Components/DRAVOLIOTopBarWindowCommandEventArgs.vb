Namespace Components
''' <summary>Carries the window command requested from the top bar.</summary>
Public NotInheritable Class DRAVOLIOTopBarWindowCommandEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Only this assembly can create these arguments.
    ''' </summary>
    Friend Sub New(command As DRAVOLIOTopBarWindowCommand)
        Me.Command = command
    End Sub

    Public ReadOnly Property Command As DRAVOLIOTopBarWindowCommand

End Class

End Namespace
