' Assembles a scroll adapter from a theme context. It rejects a null context and falls back to a
' dpi of 1 when the context's dpi is unusable. It then builds one metrics instance and hands it to
' both the layout and the painter so their sizes agree, and wraps all three with the optional
' invalidate and UI-thread callbacks.
Imports System
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Architecture

Namespace Scroll
''' <summary>
''' Builds ready‑to‑use Skia scroll components. Composes the metrics, layout
''' and painter from the current dpi and theme context and wires them into a
''' SkiaScrollAdapter.
''' </summary>
Friend NotInheritable Class ScrollFactory
    Private Sub New()
    End Sub

    Friend Shared Function Create(ByVal ctx As DRAVOLIOThemeContext,
                                  Optional ByVal invalidate As Action = Nothing,
                                  Optional ByVal trackThicknessDip As Single = 10.0F,
                                  Optional ByVal thumbMinSizeDip As Single = 36.0F,
                                  Optional ByVal postToUiThread As Func(Of Action, Boolean) = Nothing) As SkiaScrollAdapter
        If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))

        Dim dpi = ctx.Dpi
        ' For example, a dpi of 0, -2, NaN or infinity becomes 1.0, so metrics scale one to one.
        If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

        Dim metrics = New ScrollMetrics(dpi, trackThicknessDip, thumbMinSizeDip)
        Dim layout = New ScrollbarLayout(metrics)
        Dim painter = New ScrollbarPainter(metrics, ctx, DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOScrollBarContract)))
        Return New SkiaScrollAdapter(metrics, layout, painter, invalidate, postToUiThread)
    End Function
End Class
End Namespace
