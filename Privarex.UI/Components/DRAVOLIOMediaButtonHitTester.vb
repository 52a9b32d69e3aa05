' Returns the action id of the first button whose rectangle contains the point, scanning in array
' order. On a miss or a Nothing array it returns False and leaves actionId at 0.
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOMediaButtonHitTester
    Private Sub New()
    End Sub

    Friend Shared Function TryHitTest(buttons As DRAVOLIOMediaButtonModel(), pointPx As SKPoint, ByRef actionId As Integer) As Boolean
        actionId = 0
        If buttons Is Nothing Then
            Return False
        End If

        For index As Integer = 0 To buttons.Length - 1
            Dim candidate As DRAVOLIOMediaButtonModel = buttons(index)
            If candidate.Rect.Contains(pointPx.X, pointPx.Y) Then
                actionId = candidate.ActionId
                Return True
            End If
        Next

        Return False
    End Function
End Class
End Namespace
