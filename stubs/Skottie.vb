' Stand-in for SkiaSharp.Skottie (Animation, AnimationRenderFlags) and SkiaSharp.SceneGraph
' (InvalidationController), not served here. Parse reads the Lottie JSON's frame rate, in and out
' points and size; Render is a plain stand-in for the Lottie renderer, which is not rebuilt.
Imports System.Web.Script.Serialization
Imports SkiaSharp

Namespace SkiaSharp.SceneGraph
    Public Class InvalidationController
    End Class
End Namespace

Namespace SkiaSharp.Skottie

    <Flags>
    Public Enum AnimationRenderFlags
        SkipTopLevelIsolation = 1
        DisableTopLevelClipping = 2
    End Enum

    Public NotInheritable Class Animation
        Implements IDisposable

        Private Sub New(fps As Double, inPoint As Double, outPoint As Double, width As Single, height As Single)
            Me.Fps = fps
            Me.InPoint = inPoint
            Me.OutPoint = outPoint
            Me.Size = New SKSize(width, height)
            Me.Duration = TimeSpan.FromSeconds(Math.Max(0.0, outPoint - inPoint) / fps)
        End Sub

        Public ReadOnly Property Fps As Double
        Public ReadOnly Property InPoint As Double
        Public ReadOnly Property OutPoint As Double
        Public ReadOnly Property Size As SKSize
        Public ReadOnly Property Duration As TimeSpan
        Public ReadOnly Property CurrentTime As TimeSpan

        ''' <summary>Nothing when the text is not a Lottie document.</summary>
        Public Shared Function Parse(json As String) As Animation
            If String.IsNullOrWhiteSpace(json) Then Return Nothing
            Dim root As Dictionary(Of String, Object)
            Try
                root = TryCast(New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}.DeserializeObject(json), Dictionary(Of String, Object))
            Catch ex As ArgumentException
                Return Nothing
            End Try
            If root Is Nothing Then Return Nothing
            Dim fps = ReadNumber(root, "fr")
            If fps <= 0 OrElse Not root.ContainsKey("op") Then Return Nothing
            Return New Animation(fps, ReadNumber(root, "ip"), ReadNumber(root, "op"),
                                 CSng(ReadNumber(root, "w")), CSng(ReadNumber(root, "h")))
        End Function

        Private Shared Function ReadNumber(root As Dictionary(Of String, Object), key As String) As Double
            Dim value As Object = Nothing
            If Not root.TryGetValue(key, value) OrElse value Is Nothing Then Return 0
            Return Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Sub SeekFrameTime(time As TimeSpan, controller As SceneGraph.InvalidationController)
            ' In this stub the controller is ignored and the time is only clamped to 0..Duration
            ' and stored; SkiaSharp's Animation seeks its native scene and hands the controller to
            ' it.
            _CurrentTime = If(time < TimeSpan.Zero, TimeSpan.Zero, If(time > Duration, Duration, time))
        End Sub

        ''' <summary>Plain stand-in for the renderer: it draws no frame.</summary>
        Public Sub Render(canvas As SKCanvas, dest As SKRect, flags As AnimationRenderFlags)
        End Sub

        ''' <summary>
        ''' Empty here, as the stub holds no native object; SkiaSharp's Animation frees its native
        ''' handle.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
