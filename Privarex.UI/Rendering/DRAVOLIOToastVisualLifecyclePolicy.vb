Imports Privarex.UI.TextRendering

Namespace Rendering

    ''' <summary>
    ''' Text rules the toast renderer applies before wrapping and drawing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastVisualLifecyclePolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Line breaks become "\n" and outer whitespace is trimmed; blank text gives the fallback.
        ''' </summary>
        Friend Shared Function NormalizeText(text As String, fallback As String) As String
            If String.IsNullOrWhiteSpace(text) Then Return If(fallback, String.Empty)
            Return text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim()
        End Function

        ''' <summary>
        ''' The direction of the first strong character of the normalized text.
        ''' </summary>
        Friend Shared Function ResolveTextIsRtl(text As String, fallback As String) As Boolean
            Return DRAVOLIOShapedText.IsRtl(NormalizeText(text, fallback))
        End Function

    End Class

End Namespace
