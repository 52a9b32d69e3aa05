Namespace Values

    ''' <summary>
    ''' Toolbar sizing tokens; internal and component-owned (checked by the size/layout lockdown audit).
    ''' </summary>
    Friend NotInheritable Class ToolbarTokens

        Private Sub New()
        End Sub

    End Class

End Namespace
