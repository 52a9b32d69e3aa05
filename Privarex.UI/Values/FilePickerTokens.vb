Namespace Values

    ''' <summary>
    ''' File picker surface sizing tokens; internal and component-owned (checked by the size/layout lockdown audit).
    ''' </summary>
    Friend NotInheritable Class FilePickerTokens

        Private Sub New()
        End Sub

    End Class

End Namespace
