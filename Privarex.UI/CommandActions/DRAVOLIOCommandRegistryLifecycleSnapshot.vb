Namespace CommandActions

    ''' <summary>
    ''' Lifecycle records of every binding and lease of a registry at one moment.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandRegistryLifecycleSnapshot

        Friend ReadOnly Property Records As DRAVOLIOCommandBindingLifecycleRecord()

        Friend Sub New(records As DRAVOLIOCommandBindingLifecycleRecord())
            Me.Records = If(records, New DRAVOLIOCommandBindingLifecycleRecord() {})
        End Sub

    End Class

End Namespace
