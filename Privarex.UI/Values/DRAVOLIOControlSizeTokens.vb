Namespace Values

    ''' <summary>
    ''' Minimum sizes (dip) of composite controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOControlSizeTokens

        Friend Const DataFormMinWidthDip As Single = 360.0F
        Friend Const DataFormMinHeightDip As Single = 160.0F

        Private Sub New()
        End Sub

    End Class

End Namespace
