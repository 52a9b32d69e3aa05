Namespace Values

    ''' <summary>
    ''' Title and header sizing tokens; internal and component-owned (checked by the size/layout lockdown audit).
    ''' </summary>
    Friend NotInheritable Class TitleTokens

        Private Sub New()
        End Sub

    End Class

End Namespace
