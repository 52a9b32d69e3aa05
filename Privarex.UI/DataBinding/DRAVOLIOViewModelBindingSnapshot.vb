Namespace DataBinding

    ''' <summary>
    ''' The state of a binder at one moment: how many bindings it holds and whether they are usable.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOViewModelBindingSnapshot

        Friend Sub New(sourceName As String, bindingCount As Integer, readyBindingCount As Integer, commandBindingCount As Integer)
            Me.SourceName = If(sourceName, String.Empty)
            Me.BindingCount = bindingCount
            Me.ReadyBindingCount = readyBindingCount
            Me.CommandBindingCount = commandBindingCount
        End Sub

        Friend ReadOnly Property SourceName As String
        ''' <summary>Value bindings (text, enabled, selection, list) and command bindings together.</summary>
        Friend ReadOnly Property BindingCount As Integer
        Friend ReadOnly Property ReadyBindingCount As Integer
        Friend ReadOnly Property CommandBindingCount As Integer

        Friend ReadOnly Property HasCommandBinding As Boolean
            Get
                Return CommandBindingCount > 0
            End Get
        End Property

        ''' <summary>At least one binding, and every binding ready.</summary>
        Friend ReadOnly Property ReadyForSimpleApplicationBinding As Boolean
            Get
                Return BindingCount > 0 AndAlso ReadyBindingCount = BindingCount
            End Get
        End Property

    End Class

End Namespace
