' Manages which bitmap the viewer shows and who disposes it. SetImage and ClearImage replace or
' drop the bitmap through DisposeCurrentBitmap, which frees it only when the viewer was given
' ownership. They then optionally reset the view, raise ImageChanged and request a repaint.
' Dispose runs the same release once.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports System.Drawing
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOImageViewer

        ''' <summary>
        ''' Setting a different bitmap releases the previous one first. When takeOwnership is False,
        ''' the caller stays responsible for disposing the new bitmap.
        ''' </summary>
        Public Sub SetImage(bitmap As SKBitmap,
                            Optional title As String = Nothing,
                            Optional subtitle As String = Nothing,
                            Optional resetView As Boolean = True,
                            Optional takeOwnership As Boolean = False)

            ' Setting the same instance again must bypass DisposeCurrentBitmap, which would
            ' dispose the bitmap being kept. Only ownership, texts and view are updated.
            If ReferenceEquals(_bitmap, bitmap) Then
                _ownsBitmap = takeOwnership
                ' A Nothing title or subtitle keeps the current text. Any other value is
                ' normalized, with "Image viewer" as the title fallback.
                If title IsNot Nothing Then _title = DRAVOLIOImageViewerVisualPolicy.NormalizeText(title, "Image viewer")
                If subtitle IsNot Nothing Then _subtitle = DRAVOLIOImageViewerVisualPolicy.NormalizeText(subtitle, String.Empty)
                If resetView Then ResetViewCore(False)
                RaiseImageChangedSafe()
                InvalidateVisual()
                Return
            End If

            DisposeCurrentBitmap()
            _bitmap = bitmap
            _ownsBitmap = takeOwnership
            If title IsNot Nothing Then _title = DRAVOLIOImageViewerVisualPolicy.NormalizeText(title, "Image viewer")
            If subtitle IsNot Nothing Then _subtitle = DRAVOLIOImageViewerVisualPolicy.NormalizeText(subtitle, String.Empty)
            If resetView Then ResetViewCore(False)
            RaiseImageChangedSafe()
            InvalidateVisual()
        End Sub

        Public Function WithImage(bitmap As SKBitmap,
                                  Optional title As String = Nothing,
                                  Optional subtitle As String = Nothing,
                                  Optional takeOwnership As Boolean = False) As DRAVOLIOImageViewer
            SetImage(bitmap, title, subtitle, True, takeOwnership)
            Return Me
        End Function

        Public Function ClearImage() As DRAVOLIOImageViewer
            ' When the viewer is already empty and has the default texts, this returns without
            ' raising ImageChanged or repainting.
            If Not HasImage AndAlso _title = "Image viewer" AndAlso _subtitle.Length = 0 Then Return Me
            DisposeCurrentBitmap()
            _title = "Image viewer"
            _subtitle = String.Empty
            ResetViewCore(False)
            RaiseImageChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Clears the field and the ownership flag even when the bitmap is not disposed, so a later
        ''' call cannot free it a second time.
        ''' </summary>
        Private Sub DisposeCurrentBitmap()
            If _bitmap IsNot Nothing AndAlso _ownsBitmap Then _bitmap.Dispose()
            _bitmap = Nothing
            _ownsBitmap = False
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Stops a second Dispose from releasing the bitmap or the painter again.
            If _disposedLocal Then Return

            _disposedLocal = True
            If disposing Then
                DisposeCurrentBitmap()
                ' A failure while disposing the painter is swallowed, so MyBase.Dispose still
                ' runs.
                Try : _primitives.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
