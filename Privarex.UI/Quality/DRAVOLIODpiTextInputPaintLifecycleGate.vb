' Checks two paint ownership rules in the typography and text input layers. The first confirms
' that GetPaint hands out a separate object whose changes and disposal leave the shared FieldText
' paint untouched. The second passes ten thousand freshly created paints through a text input
' paint cache. The cache must hold exactly one active paint, replace it when the color changes,
' and hold none after Dispose.
Imports Privarex.UI.TextInput
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Quality

    Friend NotInheritable Class DRAVOLIODpiTextInputPaintLifecycleGate

        Friend Const PublicPaintIsolationRecipeName As String = "DPI-02.PublicTypographyPaintCloneIsolation"
        Friend Const TextInputPaintLifecycleRecipeName As String = "DPI-01.TextInputOwnedPaintLifecycle"
        ''' <summary>
        ''' Number of create, adopt and dispose rounds in the lifecycle probe.
        ''' </summary>
        Friend Const RenderHitTestPaintLoopCount As Integer = 10000

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Return ProbePublicTypographyPaintIsolation() AndAlso
                   ProbeTextInputOwnedPaintLifecycle()
        End Function

        Private Shared Function ProbePublicTypographyPaintIsolation() As Boolean
            Using typography As New DRAVOLIOTypography(1.0F)
                Dim sharedPaint As SKPaint =
                    typography.GetSharedPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.FieldText, SKColors.Black)
                If sharedPaint Is Nothing Then Return False

                Dim expectedSize As Single = sharedPaint.TextSize
                Dim expectedColor As SKColor = sharedPaint.Color
                Dim publicPaint As SKPaint =
                    typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.FieldText, SKColors.Black)
                If publicPaint Is Nothing Then Return False
                ' A public paint must not be the shared instance; otherwise the mutation and
                ' Dispose below would alter the shared paint.
                If ReferenceEquals(publicPaint, sharedPaint) Then Return False

                publicPaint.TextSize = 777.0F
                publicPaint.Color = SKColors.Magenta
                publicPaint.Dispose()

                ' The shared lookup must return the same object with its original size, within
                ' 0.01, and its original color, compared as packed 32-bit values.
                Dim sharedAfterPublicDispose As SKPaint =
                    typography.GetSharedPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.FieldText, SKColors.Black)
                If Not ReferenceEquals(sharedPaint, sharedAfterPublicDispose) Then Return False
                If Math.Abs(sharedAfterPublicDispose.TextSize - expectedSize) > 0.01F Then Return False
                If CUInt(sharedAfterPublicDispose.Color) <> CUInt(expectedColor) Then Return False

                ' A new GetPaint after that disposal must again be a separate object that carries
                ' the original size and color.
                Using clone As SKPaint = typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.FieldText, SKColors.Black)
                    If clone Is Nothing Then Return False
                    If ReferenceEquals(clone, sharedAfterPublicDispose) Then Return False
                    If Math.Abs(clone.TextSize - expectedSize) > 0.01F Then Return False
                    If CUInt(clone.Color) <> CUInt(expectedColor) Then Return False
                End Using
            End Using

            Return True
        End Function

        Private Shared Function ProbeTextInputOwnedPaintLifecycle() As Boolean
            Using typography As New DRAVOLIOTypography(1.0F)
                Using ownedPaint As New DRAVOLIOTextInputOwnedPaintCache()
                    Dim adoptedPaint As SKPaint = Nothing
                    Dim adoptedSignature As String = String.Empty

                    For i As Integer = 0 To RenderHitTestPaintLoopCount - 1
                        ' Each candidate is disposed at the end of its round. From the second
                        ' round on, AdoptOrReuse must still return the paint cached in round 0,
                        ' with the same signature and one active paint.
                        Using candidate As SKPaint =
                            typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.FieldText, SKColors.Black)
                            If candidate Is Nothing Then Return False

                            Dim cached As SKPaint = ownedPaint.AdoptOrReuse(candidate)
                            If cached Is Nothing Then Return False
                            If ownedPaint.ActivePaintCountForProof <> 1 Then Return False

                            If i = 0 Then
                                adoptedPaint = cached
                                adoptedSignature = ownedPaint.SignatureForProof
                            Else
                                If Not ReferenceEquals(adoptedPaint, cached) Then Return False
                                If Not String.Equals(adoptedSignature, ownedPaint.SignatureForProof, StringComparison.Ordinal) Then Return False
                            End If
                        End Using
                    Next

                    ' The same style in blue must give a different cached paint while the active
                    ' count stays 1, so the old paint is replaced rather than kept beside the new
                    ' one.
                    Using changed As SKPaint =
                        typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.FieldText, SKColors.Blue)
                        Dim changedCached As SKPaint = ownedPaint.AdoptOrReuse(changed)
                        If changedCached Is Nothing Then Return False
                        If ReferenceEquals(adoptedPaint, changedCached) Then Return False
                        If ownedPaint.ActivePaintCountForProof <> 1 Then Return False
                    End Using

                    ' The explicit Dispose must drop the count to 0, and the enclosing Using then
                    ' disposes the cache a second time.
                    ownedPaint.Dispose()
                    If ownedPaint.ActivePaintCountForProof <> 0 Then Return False
                End Using
            End Using

            Return True
        End Function

    End Class

End Namespace
