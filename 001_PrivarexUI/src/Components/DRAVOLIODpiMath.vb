Option Strict On
Option Explicit On

Namespace Components
    ''' <summary>
    ''' Guards for DPI scale factors.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODpiMath

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The ratio itself when it is a positive finite number, otherwise fallback.
        ''' </summary>
        Friend Shared Function CleanRatio(ratio As Single, fallback As Single) As Single
            If Single.IsNaN(ratio) OrElse Single.IsInfinity(ratio) OrElse ratio <= 0F Then Return fallback
            Return ratio
        End Function

    End Class
End Namespace
