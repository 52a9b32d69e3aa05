Namespace Components

    ''' <summary>
    ''' Internal policy gate for DRAVOLIOTagInput interaction decisions.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTagInputPolicy
        Inherits Object

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Always True, so mouse focus ring suppression is unconditional for DRAVOLIOTagInput.
        ''' </summary>
        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class

End Namespace
