Namespace Motion

''' <summary>
''' A named cubic Bezier easing curve from (0,0) to (1,1) with control points (X1,Y1) and (X2,Y2).
''' </summary>
Friend NotInheritable Class DRAVOLIOEasingDefinition

    Friend Sub New(name As String, x1 As Single, y1 As Single, x2 As Single, y2 As Single)
        Me.Name = If(name, String.Empty)
        Me.X1 = x1
        Me.Y1 = y1
        Me.X2 = x2
        Me.Y2 = y2
    End Sub

    Friend ReadOnly Property Name As String
    Friend ReadOnly Property X1 As Single
    Friend ReadOnly Property Y1 As Single
    Friend ReadOnly Property X2 As Single
    Friend ReadOnly Property Y2 As Single

    ''' <summary>
    ''' A curve is valid when every control value is finite and both X values lie in 0..1, so the
    ''' curve stays a function of time.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean
        Get
            For Each value As Single In {X1, Y1, X2, Y2}
                If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return False
            Next
            Return X1 >= 0.0F AndAlso X1 <= 1.0F AndAlso X2 >= 0.0F AndAlso X2 <= 1.0F
        End Get
    End Property

End Class

End Namespace
