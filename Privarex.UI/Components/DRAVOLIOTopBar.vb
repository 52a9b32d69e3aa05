Namespace Components
    ''' <summary>
    ''' Shared names of the top bar. WindowCommandIds are the menu command ids that
    ''' DRAVOLIOTopBarComponent runs as window commands when standard commands are enabled.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTopBar
        Private Sub New()
        End Sub

        Friend NotInheritable Class WindowCommandIds
            Private Sub New()
            End Sub

            Friend Const Minimize As String = "window.minimize"
            Friend Const ToggleMaximizeRestore As String = "window.maximize-restore"
            Friend Const CloseWindow As String = "window.close"
        End Class
    End Class
End Namespace
