Namespace CommandActions

    ''' <summary>
    ''' Evidence that a command is reachable from a surface of some kind under a source name.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandBindingRecord

        Friend ReadOnly Property CommandId As String
        Friend ReadOnly Property SurfaceKind As DRAVOLIOCommandBindingSurfaceKind
        Friend ReadOnly Property SourceName As String

        Friend Sub New(commandId As String, surfaceKind As DRAVOLIOCommandBindingSurfaceKind, sourceName As String)
            Me.CommandId = If(commandId, String.Empty)
            Me.SurfaceKind = surfaceKind
            Me.SourceName = If(sourceName, String.Empty)
        End Sub

    End Class

End Namespace
