Namespace Theming
    ''' <summary>
    ''' Top-level DRAVOLIO application theme contract.
    ''' </summary>
    Public Interface IMASAppTheme

        ''' <summary>
        ''' Same three members as the friend IMASThemeIdentity, but public.
        ''' </summary>
        ReadOnly Property Id As String
        ReadOnly Property DisplayName As String
        ReadOnly Property Version As Integer

    End Interface
End Namespace
