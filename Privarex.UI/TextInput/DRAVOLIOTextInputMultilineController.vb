' Holds the multiline and word-wrap flags and the vertical scroll offset for a text input. The
' offset is kept finite and non-negative; only the lower bound is enforced here. With word wrap
' on, the horizontal offset collapses to 0.
Namespace TextInput

    Friend NotInheritable Class DRAVOLIOTextInputMultilineController

        Friend Property Enabled As Boolean

        Friend Property WordWrap As Boolean = True

        Friend Property VerticalScrollOffsetPx As Single

        Friend Function SetEnabled(value As Boolean) As Boolean
            If Enabled = value Then Return False

            Enabled = value
            ' Turning multiline on or off puts the vertical view back at the top.
            VerticalScrollOffsetPx = 0.0F
            Return True
        End Function

        Friend Function SetWordWrap(value As Boolean) As Boolean
            If WordWrap = value Then Return False

            WordWrap = value
            Return True
        End Function

        Friend Sub ScrollVerticalBy(deltaPx As Single)
            ' Non-finite deltas are ignored. A sum below zero is clamped back to 0.
            If Single.IsNaN(deltaPx) OrElse Single.IsInfinity(deltaPx) Then Return
            VerticalScrollOffsetPx += deltaPx
            ClampVerticalToZero()
        End Sub

        Friend Function SetVerticalScrollOffset(value As Single) As Boolean
            ' NaN, infinities and negatives all become 0.
            Dim normalized As Single = If(Single.IsNaN(value) OrElse Single.IsInfinity(value), 0.0F, value)
            If normalized < 0.0F Then normalized = 0.0F
            ' Differences of 0.01 px or less count as no change, so moving from 5.0 to 5.005
            ' returns False.
            If Math.Abs(VerticalScrollOffsetPx - normalized) <= 0.01F Then Return False

            VerticalScrollOffsetPx = normalized
            Return True
        End Function

        Friend Sub ClampVerticalToZero()
            If VerticalScrollOffsetPx < 0.0F Then
                VerticalScrollOffsetPx = 0.0F
            End If
        End Sub

        Friend Function ResolveHorizontalScrollOffset(singleLineScrollOffsetPx As Single) As Single
            Return If(WordWrap, 0.0F, singleLineScrollOffsetPx)
        End Function
    End Class
End Namespace
