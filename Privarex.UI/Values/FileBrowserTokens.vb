Namespace Values

    ''' <summary>
    ''' File browser and file explorer sizing tokens; internal and component-owned (checked by the size/layout lockdown audit).
    ''' </summary>
    Friend NotInheritable Class FileBrowserTokens

        Private Sub New()
        End Sub

    End Class

End Namespace
