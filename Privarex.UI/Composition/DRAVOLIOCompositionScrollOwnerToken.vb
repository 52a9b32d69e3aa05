' Identifies which scroll owner a piece of composition state belongs to, using a string key that
' is stored trimmed and never Nothing. A blank or missing key maps to the single shared
' GlobalOwner instance, which is the only token with an empty key. Equality and hashing are
' ordinal on the key, so tokens built from " a " and "a" are equal and can be used as dictionary
' keys.
Namespace Composition
    Friend NotInheritable Class DRAVOLIOCompositionScrollOwnerToken
        Implements IEquatable(Of DRAVOLIOCompositionScrollOwnerToken)

        Private ReadOnly _key As String

        ''' <summary>
        ''' FromOwnerKey returns this instance for blank keys, and Same substitutes it for Nothing.
        ''' </summary>
        Friend Shared ReadOnly GlobalOwner As New DRAVOLIOCompositionScrollOwnerToken(String.Empty)

        Private Sub New(key As String)
            ' Normalizing in the constructor keeps _key non-null and trimmed for every instance,
            ' so IsGlobal and Equals need no extra checks.
            _key = NormalizeKey(key)
        End Sub

        Friend ReadOnly Property Key As String
            Get
                Return _key
            End Get
        End Property

        Friend ReadOnly Property IsGlobal As Boolean
            Get
                Return String.IsNullOrEmpty(_key)
            End Get
        End Property

        Friend Shared Function FromOwnerKey(ownerKey As String) As DRAVOLIOCompositionScrollOwnerToken
            Dim normalizedKey = NormalizeKey(ownerKey)

            ' For example, "   " trims to "" and yields GlobalOwner rather than a new instance.
            If normalizedKey.Length = 0 Then
                Return GlobalOwner
            Else
                Return New DRAVOLIOCompositionScrollOwnerToken(normalizedKey)
            End If
        End Function

        Friend Shared Function Same(left As DRAVOLIOCompositionScrollOwnerToken,
                                    right As DRAVOLIOCompositionScrollOwnerToken) As Boolean
            ' A Nothing token counts as global, so Same(Nothing, Nothing) and Same(Nothing,
            ' GlobalOwner) are both True.
            Dim l = If(left, GlobalOwner)
            Dim r = If(right, GlobalOwner)

            Return l.Equals(r)
        End Function

        Friend Shared Function NormalizeKey(ownerKey As String) As String
            If ownerKey Is Nothing Then Return String.Empty

            Return ownerKey.Trim()
        End Function

        Public Overloads Function Equals(other As DRAVOLIOCompositionScrollOwnerToken) As Boolean Implements IEquatable(Of DRAVOLIOCompositionScrollOwnerToken).Equals
            If other Is Nothing Then Return False

            ' The comparison is case-sensitive, so "Main" and "main" are different owners.
            Return String.Equals(_key, other._key, StringComparison.Ordinal)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, DRAVOLIOCompositionScrollOwnerToken))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Ordinal hashing matches the ordinal Equals, so equal tokens always hash alike.
            Return StringComparer.Ordinal.GetHashCode(_key)
        End Function

        Public Overrides Function ToString() As String
            Return _key
        End Function
    End Class
End Namespace
