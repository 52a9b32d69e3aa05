' Holds one surface treatment material choice as a required key and a display name, both trimmed,
' and ToString returns the display name.
Namespace Application
	''' <summary>
	''' One application-provided surface treatment material choice.
	''' </summary>
	Public NotInheritable Class DRAVOLIOApplicationSurfaceMaterialOption
		Private _Key As String
		Private _DisplayName As String

		Public Sub New(key As String, displayName As String)
			' A null key is treated as empty, so a null, empty or whitespace-only key throws.
			Dim safeKey As String = (If(key, String.Empty)).Trim()
			If safeKey.Length = 0 Then
				Throw New ArgumentException("A surface material key is required.", NameOf(key))
			End If

			_Key = safeKey
			' A null or blank display name falls back to the trimmed key.
			_DisplayName = If(String.IsNullOrWhiteSpace(displayName), safeKey, displayName.Trim())
		End Sub

		Public ReadOnly Property Key As String
			Get
				Return _Key
			End Get
		End Property

		Public ReadOnly Property DisplayName As String
			Get
				Return _DisplayName
			End Get
		End Property

		Public Overrides Function ToString() As String
			Return DisplayName
		End Function
	End Class
End Namespace
