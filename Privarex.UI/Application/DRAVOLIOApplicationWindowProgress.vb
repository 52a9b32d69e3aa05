' Shows a centered, non-interactive progress box as a float through the root host's float runtime
' and returns a handle for later updates and closing. ShowOperation builds the box and wraps it in
' float content that refuses pointer, keyboard and text input and ignores Escape and outside
' clicks. It sizes the content with ResolveProgressBoundsPx and submits a request whose show
' policy closes an earlier float with the same owner key. If the runtime rejects the request, the
' content is disposed and an exception is thrown. On success, ownership of the content passes to
' the returned handle.
Imports Privarex.UI.Controls
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host
Imports System
Imports SkiaSharp

Namespace Application
''' <summary>
''' Application-owned progress overlay service.
''' This is business naming for the owner progress float, not a new lane or layer system.
''' 应用自有 progress overlay 服务；它只是业务命名的 owner progress float，不是新 lane 或 layer 系统。
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationWindowProgress
    ''' <summary>
    ''' Default owner key for progress floats from this service. With CloseSameOwnerThenShow,
    ''' showing a new one closes any earlier one under the same key.
    ''' </summary>
    Private Const ProgressLaneOwnerKey As String = "DRAVOLIO.Application.Progress"

    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

    ''' <summary>
    ''' Throws through ThrowIfDisposedCore, so ShowOperation fails fast once the root host is
    ''' disposed.
    ''' </summary>
    Private ReadOnly Property RootHost As DRAVOLIOSkiaRootHost
        Get
            _rootHost.ThrowIfDisposedCore()
            Return _rootHost
        End Get
    End Property

    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        _rootHost = rootHost
    End Sub

    ''' <summary>
    ''' A null title or status becomes an empty string, and a null ownerKey falls back to the
    ''' default key. The percent goes to WithPercent unchanged.
    ''' </summary>
    Public Function ShowOperation(titleText As String,
                                  statusText As String,
                                  Optional percent As Double = 0.0,
                                  Optional ownerKey As String = ProgressLaneOwnerKey) As DRAVOLIOApplicationProgressHandle
        Dim host As DRAVOLIOSkiaRootHost = RootHost
        Dim progressBox As DRAVOLIOOperationProgressBox = DRAVOLIOOperationProgressBox.Create(If(titleText, String.Empty), If(statusText, String.Empty)).
            WithPercent(percent)
        Dim content As New DRAVOLIOFloatControlsContent(
            "DRAVOLIO.Application.Progress.FloatContent",
            host.ThemeHostCore,
            AddressOf host.RequestInvalidate)
        ' With every input and close flag off, the float is display-only and can be closed only
        ' through the handle or the runtime.
        content.AcceptsPointerInput = False
        content.AcceptsKeyboardInput = False
        content.AcceptsTextInput = False
        content.CloseOnEscape = False
        content.CloseOnOutsidePointer = False
        content.SwallowOutsidePointer = False
        content.Add(progressBox)

        ' The available viewport rectangle feeds both the initial bounds and the request's
        ' available bounds.
        Dim availablePx As SKRect = host.GetSurfaceViewportPx(0.0F)
        Dim initialBoundsPx As SKRect = ResolveProgressBoundsPx(availablePx, host.GetDpi())
        Dim request As New DRAVOLIOFloatRequest With {
            .FloatKey = "DRAVOLIO.Progress",
            .OwnerKey = If(ownerKey, ProgressLaneOwnerKey),
            .Content = content,
            .RequestedSlot = DRAVOLIOFloatSlot.System,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Passive,
            .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.Progress(),
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .InitialBoundsPx = initialBoundsPx,
            .AvailableBoundsPx = availablePx,
            .Shield = DRAVOLIOFloatShieldOptions.None
        }
        Dim result As DRAVOLIOFloatShowResult = host.FloatRuntimeCore.ShowEx(request)
        ' A null result, a Rejected status or a missing handle all count as failure. The content
        ' is disposed first because no handle will take ownership of it. The message uses
        ' result.Reason, or "No result" when there is no result.
        If result Is Nothing OrElse result.Status = DRAVOLIOFloatShowStatus.Rejected OrElse result.Handle Is Nothing Then
            content.Dispose()
            Throw New InvalidOperationException("DRAVOLIO operation progress float was rejected: " & If(result Is Nothing, "No result", result.Reason))
        End If

        ' Presents a frame before returning, so the float is drawn even if the caller blocks right
        ' away.
        host.PresentFrameNow()
        Return New DRAVOLIOApplicationProgressHandle(host, result.Handle, content, progressBox)
    End Function

    ''' <summary>
    ''' A dpi that is zero, negative, NaN or infinite is treated as 1. The base size of 520 by 132
    ''' is multiplied by dpi. If the area is usable, the size is capped at the area minus 32 times
    ''' dpi on each axis and then centered. For example, dpi 1.5 in the area (0,0,1000,700) gives
    ''' 780 by 198, both under their caps of 952 and 652, so the result is (110,251,890,449). An
    ''' empty or degenerate area gives the uncapped size at the origin.
    ''' </summary>
    Private Shared Function ResolveProgressBoundsPx(availablePx As SKRect, dpi As Single) As SKRect
        If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

        Dim preferredWidthPx As Single = 520.0F * dpi
        Dim preferredHeightPx As Single = 132.0F * dpi
        If Not availablePx.IsEmpty AndAlso availablePx.Width > 1.0F AndAlso availablePx.Height > 1.0F Then
            preferredWidthPx = Math.Min(preferredWidthPx, availablePx.Width - 32.0F * dpi)
            preferredHeightPx = Math.Min(preferredHeightPx, availablePx.Height - 32.0F * dpi)
            Dim boundsLeftPx As Single = availablePx.Left + (availablePx.Width - preferredWidthPx) / 2.0F
            Dim boundsTopPx As Single = availablePx.Top + (availablePx.Height - preferredHeightPx) / 2.0F
            Return New SKRect(boundsLeftPx, boundsTopPx, boundsLeftPx + preferredWidthPx, boundsTopPx + preferredHeightPx)
        End If

        Return New SKRect(0.0F, 0.0F, preferredWidthPx, preferredHeightPx)
    End Function
End Class
End Namespace
