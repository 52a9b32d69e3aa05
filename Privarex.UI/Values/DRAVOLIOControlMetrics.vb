Namespace Values

    ''' <summary>
    ''' Shared control metrics in dip.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOControlMetrics

        ''' <summary>
        ''' The inset a focus ring keeps from a control's content: the 1 dip ring plus 3 dip of
        ''' clearance.
        ''' </summary>
        Friend Const RingInnerDip As Single = 4.0F

        Private Sub New()
        End Sub

    End Class

End Namespace
