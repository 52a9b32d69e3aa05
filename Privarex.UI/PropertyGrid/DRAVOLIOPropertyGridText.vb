Option Strict On
Option Explicit On

Namespace PropertyGrid

    ''' <summary>
    ''' Text rule shared by the property grid's title, filter, categories and property names.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPropertyGridText

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Nothing or whitespace-only text gives the fallback. Otherwise control characters are
        ''' removed and the rest is kept as typed (a filter may end in a space).
        ''' </summary>
        Friend Shared Function Normalize(value As String, fallback As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return If(fallback, String.Empty)

            Dim sb As New System.Text.StringBuilder(value.Length)
            For Each ch As Char In value
                If Not Char.IsControl(ch) Then sb.Append(ch)
            Next

            Dim cleaned As String = sb.ToString()
            Return If(String.IsNullOrWhiteSpace(cleaned), If(fallback, String.Empty), cleaned)
        End Function

    End Class

End Namespace
