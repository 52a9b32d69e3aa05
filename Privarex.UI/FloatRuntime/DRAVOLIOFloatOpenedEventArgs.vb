' Carries a float handle to listeners of the opened event, copying its float key, owner key and
' owner token at construction. Those handle properties are read-only, so the copies always match
' the handle.
Namespace FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatOpenedEventArgs
    Inherits EventArgs

    Friend ReadOnly Property Handle As DRAVOLIOFloatHandle
    Friend ReadOnly Property FloatKey As String
    Friend ReadOnly Property OwnerKey As String
    Friend ReadOnly Property OwnerToken As DRAVOLIOFloatOwnerToken

    Friend Sub New(handle As DRAVOLIOFloatHandle)
        If handle Is Nothing Then
            Throw New ArgumentNullException(NameOf(handle))
        End If

        Me.Handle = handle
        FloatKey = handle.FloatKey
        OwnerKey = handle.OwnerKey
        OwnerToken = handle.OwnerToken
    End Sub

End Class
End Namespace
