' Event data that carries a top-bar command identifier, with Nothing turned into an empty string.
Namespace Components
    Public NotInheritable Class DRAVOLIOTopBarCommandEventArgs
        Inherits EventArgs

        Friend Sub New(commandId As String)
            _CommandId = If(commandId, String.Empty)
        End Sub

        Public ReadOnly Property CommandId As String
    End Class
End Namespace
