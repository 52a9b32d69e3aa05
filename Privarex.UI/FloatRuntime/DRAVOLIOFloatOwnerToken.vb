' Wraps an owner key that has been trimmed of surrounding whitespace. Tokens compare by ordinal,
' case-sensitive key equality. Null and blank keys all map to the shared Empty token, and Same
' treats Nothing like Empty, so callers can compare owners without null checks.
Namespace FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatOwnerToken
    Implements IEquatable(Of DRAVOLIOFloatOwnerToken)

    Private ReadOnly _key As String

    Friend Shared ReadOnly Empty As New DRAVOLIOFloatOwnerToken(String.Empty)

    ''' <summary>
    ''' Private, so tokens come only from FromKey and Empty. Either way the key is normalized.
    ''' </summary>
    Private Sub New(key As String)
        _key = NormalizeKey(key)
    End Sub

    Friend ReadOnly Property Key As String
        Get
            Return _key
        End Get
    End Property

    Friend ReadOnly Property IsEmpty As Boolean
        Get
            Return String.IsNullOrEmpty(_key)
        End Get
    End Property

    ''' <summary>
    ''' For example, Nothing, "" or "   " all return the same Empty instance. " Main " yields a
    ''' token whose key is "Main".
    ''' </summary>
    Friend Shared Function FromKey(ownerKey As String) As DRAVOLIOFloatOwnerToken
        Dim normalized = NormalizeKey(ownerKey)
        If normalized.Length = 0 Then Return Empty
        Return New DRAVOLIOFloatOwnerToken(normalized)
    End Function

    Friend Shared Function NormalizeKey(ownerKey As String) As String
        If ownerKey Is Nothing Then Return String.Empty
        Return ownerKey.Trim()
    End Function

    ''' <summary>
    ''' Same(Nothing, FromKey("  ")) is True because both sides become Empty.
    ''' </summary>
    Friend Shared Function Same(left As DRAVOLIOFloatOwnerToken, right As DRAVOLIOFloatOwnerToken) As Boolean
        Dim leftToken = If(left, Empty)
        Dim rightToken = If(right, Empty)
        Return leftToken.Equals(rightToken)
    End Function

    Public Overloads Function Equals(other As DRAVOLIOFloatOwnerToken) As Boolean Implements IEquatable(Of DRAVOLIOFloatOwnerToken).Equals
        If other Is Nothing Then Return False
        ' The comparison is case-sensitive, so keys "Main" and "main" are different owners.
        Return String.Equals(_key, other._key, StringComparison.Ordinal)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, DRAVOLIOFloatOwnerToken))
    End Function

    ''' <summary>
    ''' Uses the same ordinal comparer as Equals, so equal tokens hash equally when used as
    ''' dictionary keys.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return StringComparer.Ordinal.GetHashCode(_key)
    End Function

    Public Overrides Function ToString() As String
        Return _key
    End Function

End Class
End Namespace
