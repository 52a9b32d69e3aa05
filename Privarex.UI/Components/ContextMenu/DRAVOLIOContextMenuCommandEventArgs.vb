' Event data that carries a context menu command identifier; a null identifier passed to the
' constructor is stored as an empty string.
Namespace Components.ContextMenu
Friend NotInheritable Class DRAVOLIOContextMenuCommandEventArgs
    Inherits System.EventArgs
    
    Private _CommandId As String
    
    Friend Sub New(ByVal commandId As String)
        MyBase.New
        _CommandId = If(commandId, String.Empty)
    End Sub
    
    Friend ReadOnly Property CommandId() As String
        Get
            Return _CommandId
        End Get
    End Property
End Class
End Namespace
