Namespace Values

    ''' <summary>
    ''' Home of the MessageBox sizing tokens; kept internal so the sizes stay component-owned.
    ''' </summary>
    Friend NotInheritable Class MessageBoxTokens

        Private Sub New()
        End Sub

    End Class

End Namespace
