Namespace FloatRuntime

''' <summary>
''' The float descriptors a runtime knows, by key (ordinal, trimmed). Find hands out copies, so a
''' caller cannot change a registered descriptor.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatRegistry

    Private ReadOnly _gate As New Object()
    Private ReadOnly _descriptors As New Dictionary(Of String, DRAVOLIOFloatDescriptor)(StringComparer.Ordinal)

    ''' <summary>
    ''' Registering a key again replaces the earlier descriptor.
    ''' </summary>
    Friend Sub Register(descriptor As DRAVOLIOFloatDescriptor)
        If descriptor Is Nothing Then Throw New ArgumentNullException(NameOf(descriptor))
        If String.IsNullOrWhiteSpace(descriptor.Key) Then Throw New ArgumentException("Float descriptor key is required.", NameOf(descriptor))
        Dim copy = descriptor.Clone()
        copy.Key = copy.Key.Trim()
        SyncLock _gate
            _descriptors(copy.Key) = copy
        End SyncLock
    End Sub

    Friend Function Find(floatKey As String) As DRAVOLIOFloatDescriptor
        If String.IsNullOrWhiteSpace(floatKey) Then Return Nothing
        Dim descriptor As DRAVOLIOFloatDescriptor = Nothing
        SyncLock _gate
            If Not _descriptors.TryGetValue(floatKey.Trim(), descriptor) Then Return Nothing
        End SyncLock
        Return descriptor.Clone()
    End Function

    Friend Function Contains(floatKey As String) As Boolean
        Return Find(floatKey) IsNot Nothing
    End Function

    Friend Function GetRegisteredKeys() As List(Of String)
        SyncLock _gate
            Dim keys As New List(Of String)(_descriptors.Keys)
            keys.Sort(StringComparer.Ordinal)
            Return keys
        End SyncLock
    End Function

End Class

End Namespace
