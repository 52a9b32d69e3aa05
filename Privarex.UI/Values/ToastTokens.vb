Namespace Values

    ''' <summary>
    ''' Home of the Toast sizing tokens; kept internal so the sizes stay component-owned.
    ''' </summary>
    Friend NotInheritable Class ToastTokens

        Private Sub New()
        End Sub

    End Class

End Namespace
