Imports SkiaSharp

Namespace TextRendering

    ''' <summary>
    ''' Shared text fitting entry points over the measurement gateway and the shaped text caches.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCore

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The text when it fits; otherwise the longest prefix that fits with an ellipsis, with the
        ''' gateway's rules (a lone ellipsis when nothing else fits).
        ''' </summary>
        Friend Shared Function FitEllipsis(value As String, maxWidth As Single, paint As SKPaint) As String
            Return DRAVOLIOTextLayoutMeasurementGateway.FitEllipsisShaped(value, maxWidth, paint)
        End Function

        ''' <summary>
        ''' Empties the shaped text caches that fitting and drawing rely on.
        ''' </summary>
        Friend Shared Sub ClearCaches()
            DRAVOLIOShapedText.ClearCache()
        End Sub

    End Class

End Namespace
