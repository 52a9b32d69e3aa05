Namespace CommandActions

    ''' <summary>
    ''' The registry's commands in registration order and the surfaces bound to them, at one
    ''' moment.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandRegistrySnapshot

        Friend ReadOnly Property Commands As DRAVOLIOCommandCatalogEntry()
        Friend ReadOnly Property Bindings As DRAVOLIOCommandBindingRecord()

        Friend Sub New(commands As DRAVOLIOCommandCatalogEntry(), bindings As DRAVOLIOCommandBindingRecord(), systemName As String)
            Me.Commands = If(commands, New DRAVOLIOCommandCatalogEntry() {})
            Me.Bindings = If(bindings, New DRAVOLIOCommandBindingRecord() {})
        End Sub

        Friend ReadOnly Property BindingCount As Integer
            Get
                Return Bindings.Length
            End Get
        End Property

        Friend Function HasBinding(surfaceKind As DRAVOLIOCommandBindingSurfaceKind) As Boolean
            Return Bindings.Any(Function(binding) binding IsNot Nothing AndAlso binding.SurfaceKind = surfaceKind)
        End Function

        ''' <summary>
        ''' True when at least one command is ready to be bound and run.
        ''' </summary>
        Friend ReadOnly Property HasExecutableCommands As Boolean
            Get
                Return Commands.Any(Function(entry) entry IsNot Nothing AndAlso entry.ReadyForBinding)
            End Get
        End Property

    End Class

End Namespace
