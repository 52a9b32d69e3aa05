Imports Privarex.UI.TextRendering

''' <summary>
''' Exposes DRAVOLIO text measurement helpers.
''' </summary>
Friend NotInheritable Class Text

    ''' <summary>
    ''' Only shared members, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the longest prefix that fits into the supplied width, appending an
    ''' ellipsis when truncation is required.
    ''' </summary>
    ''' <param name="value">The source text to fit.</param>
    ''' <param name="maxWidth">The maximum pixel width available for drawing.</param>
    ''' <param name="paint">The paint that describes the font used for measurement.</param>
    ''' <returns>The fitted text.</returns>
    Friend Shared Function FitEllipsis(value As String, maxWidth As Single, paint As SkiaSharp.SKPaint) As String
        ' Forwards unchanged; every fitting rule lives in DRAVOLIOTextCore.
        Return DRAVOLIOTextCore.FitEllipsis(value, maxWidth, paint)
    End Function

    ''' <summary>
    ''' Clears the text rendering helper caches.
    ''' </summary>
    Friend Shared Sub ClearCache()
        ' Forwards to DRAVOLIOTextCore.ClearCaches.
        DRAVOLIOTextCore.ClearCaches()
    End Sub
End Class
