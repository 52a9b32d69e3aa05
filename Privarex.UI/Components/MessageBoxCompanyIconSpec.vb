' Describes whether a message box shows a company image or fallback text. It answers two separate
' questions: whether anything can be drawn, and whether layout space should be set aside.
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class MessageBoxCompanyIconSpec
    Friend Property Mode As MessageBoxCompanyIconMode = MessageBoxCompanyIconMode.None
    Friend Property Image As SKImage = Nothing
    Friend Property FallbackText As String = String.Empty

    Friend Sub New()
    End Sub

    Friend Function HasVisual() As Boolean
        Select Case Mode
            Case MessageBoxCompanyIconMode.ShowImage
                Return Image IsNot Nothing
            Case MessageBoxCompanyIconMode.ShowFallback
                Return Not String.IsNullOrWhiteSpace(FallbackText)
        End Select

        Return False
    End Function

    ''' <summary>
    ''' True for any mode but None, even when HasVisual is false, for example ShowImage with no
    ''' Image set.
    ''' </summary>
    Friend Function RequiresLayoutReservation() As Boolean
        Return Mode <> MessageBoxCompanyIconMode.None
    End Function
End Class
End Namespace
