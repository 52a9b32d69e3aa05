Namespace Layout

    ''' <summary>
    ''' Application surface size tokens; internal and size/layout-owned (checked by the size/layout lockdown audit).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationSurfaceSizeTokens

        Private Sub New()
        End Sub

    End Class

End Namespace
