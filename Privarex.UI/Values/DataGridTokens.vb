Namespace Values

    ''' <summary>
    ''' Unit conversion shared by the data grid layout, renderer and column policies.
    ''' </summary>
    Friend NotInheritable Class DataGridTokens

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Converts dip to px. A NaN, infinite or non-positive dpi counts as 1; a non-finite value
        ''' gives 0.
        ''' </summary>
        Friend Shared Function ToPx(valueDip As Single, dpi As Single) As Single
            If Single.IsNaN(valueDip) OrElse Single.IsInfinity(valueDip) Then Return 0.0F
            If Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) OrElse dpi <= 0.0F Then dpi = 1.0F
            Return valueDip * dpi
        End Function

    End Class

End Namespace
