' Keeps one private clone of a text paint. The clone is replaced only when the signature built by
' DRAVOLIOTextInputLayoutSnapshotBuilder changes, so repeated draws with equivalent paints reuse
' one native object. The caller's paint is never stored; the cache owns its clone and disposes it
' on replacement or on Dispose.
Namespace TextInput

    Friend NotInheritable Class DRAVOLIOTextInputOwnedPaintCache
        Implements IDisposable

        Private _paint As SkiaSharp.SKPaint
        Private _signature As String = String.Empty
        Private _disposed As Boolean

        Friend Function AdoptOrReuse(candidate As SkiaSharp.SKPaint) As SkiaSharp.SKPaint
            ' A Nothing candidate returns Nothing before the disposed check, so it does not throw
            ' after Dispose.
            If candidate Is Nothing Then Return Nothing
            ThrowIfDisposed()

            Dim candidateSignature As String = DRAVOLIOTextInputLayoutSnapshotBuilder.CreatePaintSignature(candidate)
            ' Equal signatures return the existing clone even when the candidate is a different
            ' instance.
            If _paint Is Nothing OrElse Not String.Equals(_signature, candidateSignature, StringComparison.Ordinal) Then
                ReplaceOwnedPaint(candidate, candidateSignature)
            End If

            Return _paint
        End Function

        Friend ReadOnly Property ActivePaintCountForProof As Integer
            Get
                ' Reports 0 or 1, since at most one paint is held.
                Return If(_paint Is Nothing, 0, 1)
            End Get
        End Property

        Friend ReadOnly Property SignatureForProof As String
            Get
                Return _signature
            End Get
        End Property

        Private Sub ReplaceOwnedPaint(candidate As SkiaSharp.SKPaint, candidateSignature As String)
            DisposeOwnedPaint()
            _paint = candidate.Clone()
            _signature = If(candidateSignature, String.Empty)
        End Sub

        Private Sub DisposeOwnedPaint()
            ' The fields are cleared before disposal. A throwing Dispose is passed to the silencer
            ' without leaving a reference to a half-disposed paint.
            Dim active As SkiaSharp.SKPaint = _paint
            _paint = Nothing
            _signature = String.Empty
            If active IsNot Nothing Then
                Try : DirectCast(active, SkiaSharp.SKNativeObject).Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, NameOf(DisposeOwnedPaint)) : End Try
            End If
        End Sub

        Private Sub ThrowIfDisposed()
            ' Only AdoptOrReuse calls this, so a non-null candidate after Dispose throws
            ' ObjectDisposedException.
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOTextInputOwnedPaintCache))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated calls return at once.
            If _disposed Then Return
            _disposed = True
            DisposeOwnedPaint()
        End Sub
    End Class
End Namespace
