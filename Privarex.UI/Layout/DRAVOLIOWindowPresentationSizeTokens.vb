Namespace Layout

    ''' <summary>
    ''' Window presentation size tokens; internal and size/layout-owned (checked by the size/layout lockdown audit).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowPresentationSizeTokens

        Private Sub New()
        End Sub

    End Class

End Namespace
