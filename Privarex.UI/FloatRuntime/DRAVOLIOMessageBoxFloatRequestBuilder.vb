' Turns message box content into a float request for the float runtime. CreateRequest checks the
' host and owner key, wraps the message box in float content that can ask the host to redraw, and
' fills in the show policy, shield and callbacks. It also records the usable viewport and the
' initial bounds. When no usable bounds are supplied, the bounds are computed: a size comes from
' the content's size contract, then from a generic message-box size, then from fixed metrics. A
' themed measurement can replace it, and the result is clamped inside the viewport margins and
' centered. The kind-specific helpers only build the message box and pass onClosed, so they always
' use the default policy, no shield and computed bounds.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace FloatRuntime
''' <summary>
''' Builds float requests for message boxes. Every request uses the float key "DRAVOLIO.MessageBox",
''' whatever the box kind.
''' </summary>
Friend NotInheritable Class DRAVOLIOMessageBoxFloatRequestBuilder

    ''' <summary>
    ''' Private so the class cannot be instantiated; all members are shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The defaults queue the box behind the current float, apply no shield and compute centered
    ''' bounds. A Nothing messageBox becomes a default MessageBoxRequest instead of failing.
    ''' </summary>
    Friend Shared Function CreateRequest(rootHost As DRAVOLIOSkiaRootHost,
                                         ownerKey As String,
                                         messageBox As MessageBoxRequest,
                                         Optional initialBoundsPx As SKRect = Nothing,
                                         Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                         Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                         Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                         Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

        ' A blank or whitespace-only owner key is rejected here. A valid key is trimmed below, so
        ' " main " is stored as "main".
        If String.IsNullOrWhiteSpace(ownerKey) Then
            Throw New ArgumentException("MessageBox Float requires a non-empty ownerKey.", NameOf(ownerKey))
        End If

        Dim request = If(messageBox, New MessageBoxRequest())
        ' The content receives the host's invalidate method so it can request redraws. The same
        ' content object is later passed as the size contract when default bounds are computed.
        Dim content As New DRAVOLIOMessageBoxFloatContent(request, AddressOf rootHost.RequestInvalidate)

        Dim floatRequest As New DRAVOLIOFloatRequest() With {
            .FloatKey = "DRAVOLIO.MessageBox",
            .OwnerKey = ownerKey.Trim(),
            .Content = content,
            .ShowPolicy = showPolicy,
            .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
            .OnOpened = onOpened,
            .OnClosed = onClosed
        }

        ' AvailableBoundsPx is set only when the viewport is more than 1 pixel in each direction.
        ' Otherwise it keeps whatever default the request type has.
        Dim availablePx = rootHost.GetSurfaceViewportPx(0.0F)
        If IsUsableRect(availablePx) Then
            floatRequest.AvailableBoundsPx = availablePx
        End If

        ' Caller bounds are used only when they pass IsUsableRect; the parameter's default value
        ' does not. In the fallback, the computed bounds can be SKRect.Empty when the host has no
        ' usable viewport.
        If IsUsableRect(initialBoundsPx) Then
            floatRequest.InitialBoundsPx = initialBoundsPx
        Else
            floatRequest.InitialBoundsPx = CreateDefaultCenteredBoundsPx(rootHost, availablePx, request, content)
        End If

        Return floatRequest
    End Function

    ''' <summary>
    ''' Information, Success, Warning and Error take the message first with an optional title.
    ''' Question and Confirm take the title first.
    ''' </summary>
    Friend Shared Function Information(rootHost As DRAVOLIOSkiaRootHost,
                                        ownerKey As String,
                                        message As String,
                                        Optional title As String = "Information",
                                        Optional detail As String = "",
                                        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Return CreateRequest(rootHost, ownerKey, MessageBoxRequestFactory.Info(message, title, detail),
                             onClosed:=onClosed)
    End Function

    Friend Shared Function Success(rootHost As DRAVOLIOSkiaRootHost,
                                   ownerKey As String,
                                   message As String,
                                   Optional title As String = "Success",
                                   Optional detail As String = "",
                                   Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Return CreateRequest(rootHost, ownerKey, MessageBoxRequestFactory.Success(message, title, detail),
                             onClosed:=onClosed)
    End Function

    Friend Shared Function Warning(rootHost As DRAVOLIOSkiaRootHost,
                                   ownerKey As String,
                                   message As String,
                                   Optional title As String = "Warning",
                                   Optional detail As String = "",
                                   Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Return CreateRequest(rootHost, ownerKey, MessageBoxRequestFactory.Warning(message, title, detail),
                             onClosed:=onClosed)
    End Function

    Friend Shared Function [Error](rootHost As DRAVOLIOSkiaRootHost,
                                  ownerKey As String,
                                  message As String,
                                  Optional title As String = "Error",
                                  Optional detail As String = "",
                                  Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Return CreateRequest(rootHost, ownerKey, MessageBoxRequestFactory.[Error](message, title, detail),
                             onClosed:=onClosed)
    End Function

    Friend Shared Function Question(rootHost As DRAVOLIOSkiaRootHost,
                                    ownerKey As String,
                                    title As String,
                                    message As String,
                                    Optional detail As String = "",
                                    Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Return CreateRequest(rootHost, ownerKey, MessageBoxRequestFactory.Question(title, message, detail),
                             onClosed:=onClosed)
    End Function

    ''' <summary>
    ''' Unlike Question, which uses the factory, this builds the box directly with OK and Cancel
    ''' buttons and a close button.
    ''' </summary>
    Friend Shared Function Confirm(rootHost As DRAVOLIOSkiaRootHost,
                                   ownerKey As String,
                                   title As String,
                                   message As String,
                                   Optional detail As String = "",
                                   Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Dim request = MessageBoxRequestBuilder.Create(MessageBoxKind.Question).
            WithTitle(title).
            WithMessage(message).
            WithDetail(detail).
            WithButtonsOKCancel().
            WithCloseButton(True).
            Build()
        Return CreateRequest(rootHost, ownerKey, request, onClosed:=onClosed)
    End Function

    ''' <summary>
    ''' Returns SKRect.Empty when there is no host or no usable viewport, so callers must accept an
    ''' empty result. Every returned size is at least 1 pixel and no larger than the viewport minus
    ''' its margins.
    ''' </summary>
    Private Shared Function CreateDefaultCenteredBoundsPx(rootHost As DRAVOLIOSkiaRootHost,
                                                          availablePx As SKRect,
                                                          messageBox As MessageBoxRequest,
                                                          surface As IMASFloatSurfaceSizeContract) As SKRect
        If rootHost Is Nothing Then Return SKRect.Empty

        ' If the passed viewport is unusable, it is read once more from the host before giving up.
        If Not IsUsableRect(availablePx) Then
            availablePx = rootHost.GetSurfaceViewportPx(0.0F)
        End If

        If Not IsUsableRect(availablePx) Then Return SKRect.Empty

        ' The dpi is floored at 0.01 so a zero or negative value cannot collapse or flip the sizes
        ' below.
        Dim dpi = Math.Max(0.01F, rootHost.GetDpi())
        Dim metrics = If(messageBox IsNot Nothing AndAlso messageBox.MetricsOverride IsNot Nothing,
                         messageBox.MetricsOverride,
                         MessageBoxMetricsDefaults.Create())
        ' This is Nothing when no theme context is available or the lookup threw. In that case the
        ' size context is built without a theme and the measurement step is skipped.
        Dim themeContext = ResolveContext(rootHost)
        Dim sizeContext = CreateSizeContext(availablePx, dpi, themeContext)
        Dim size = DRAVOLIOFloatSurfaceSizeContractResolver.TryResolveCenteredBoundsPixel(
            surface,
            sizeContext,
            availablePx,
            dpi,
            DRAVOLIOSize.Default)
        ' Falls back to a generic message-box size when the content's own size contract yields
        ' nothing usable.
        If Not IsUsableRect(size) Then
            size = DRAVOLIOFloatSurfaceSizeResolver.ResolveCenteredBoundsPixel(
                DRAVOLIOFloatSurfaceKind.MessageBox,
                availablePx,
                dpi,
                DRAVOLIOSize.Default,
                DRAVOLIOControlDensity.Default)
        End If

        ' The fixed metrics are used only if neither resolver gave a usable size. For example,
        ' FixedPanelWidth 400 at dpi 1.5 gives 600 pixels.
        Dim width = If(IsUsableRect(size), size.Width, Math.Max(1.0F, metrics.FixedPanelWidth * dpi))
        Dim height = If(IsUsableRect(size), size.Height, Math.Max(1.0F, metrics.FixedPanelHeight * dpi))

        ' A measured width or height replaces the resolved one only if it exceeds 1 pixel, and
        ' each dimension is checked on its own.
        If themeContext IsNot Nothing Then
            Dim measure = MessageBoxMeasureEngine.Measure(dpi, messageBox, themeContext, metrics)
            If measure IsNot Nothing Then
                If measure.PanelWidth > 1.0F Then width = measure.PanelWidth
                If measure.PanelHeight > 1.0F Then height = measure.PanelHeight
            End If
        End If

        ' The margin is at least 12 scaled by dpi. At dpi 1.5 with ViewportEdgeMargin 8 it is
        ' max(18, 12) = 18 pixels, so a 1000-pixel-wide viewport allows at most 964 pixels. A
        ' viewport narrower than two margins still allows 1 pixel.
        Dim margin = Math.Max(12.0F * dpi, metrics.ViewportEdgeMargin * dpi)
        Dim maxWidth = Math.Max(1.0F, availablePx.Width - margin * 2.0F)
        Dim maxHeight = Math.Max(1.0F, availablePx.Height - margin * 2.0F)
        width = Math.Min(Math.Max(1.0F, width), maxWidth)
        height = Math.Min(Math.Max(1.0F, height), maxHeight)

        ' Centers within the viewport. For a viewport with left 0 and width 1000, a 600-pixel
        ' panel gets left 200 and right 800.
        Dim left = availablePx.Left + (availablePx.Width - width) * 0.5F
        Dim top = availablePx.Top + (availablePx.Height - height) * 0.5F
        Return New SKRect(left, top, left + width, top + height)
    End Function

    ''' <summary>
    ''' The viewport is converted from pixels to logical units at the given dpi, after each side is
    ''' floored at 1 pixel. Without a theme, the size profile and dpi go straight into the context.
    ''' With a theme, they go through the layout integration gateway instead.
    ''' </summary>
    Private Shared Function CreateSizeContext(availablePx As SKRect,
                                              dpi As Single,
                                              themeContext As DRAVOLIOThemeContext) As DRAVOLIOSizeContext
        dpi = Math.Max(0.01F, dpi)
        Dim availableDp = New SKSize(
            DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1.0F, availablePx.Width), dpi),
            DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1.0F, availablePx.Height), dpi))

        If themeContext Is Nothing Then
            Return New DRAVOLIOSizeContext(availableDp, DRAVOLIORuntimeSizeProfileService.Current, dpi, Nothing)
        End If

        Return New DRAVOLIOSizeContext(
            availableDp,
            DRAVOLIOSizeLayoutIntegrationGateway.Create(themeContext, DRAVOLIORuntimeSizeProfileService.Current, dpi, Nothing),
            CType(Nothing, DRAVOLIOSizeLayoutDiagnosticBag))
    End Function

    ''' <summary>
    ''' Exceptions from the theme host are logged through the silencer as diagnostic-only and turned
    ''' into Nothing, so sizing degrades instead of failing the request.
    ''' </summary>
    Private Shared Function ResolveContext(rootHost As DRAVOLIOSkiaRootHost) As DRAVOLIOThemeContext
        If rootHost Is Nothing Then Return Nothing

        Try
            Return rootHost.ThemeHostCore.TryGetContext()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "MessageBox.Float.ResolveContext",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "ResolveContext",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\FloatRuntime\Consumers\DRAVOLIOMessageBox\DRAVOLIOMessageBoxFloatRequestBuilder.vb",
                302)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Both sides must be strictly greater than 1 pixel, so a 1×500 rectangle is rejected like an
    ''' empty one.
    ''' </summary>
    Private Shared Function IsUsableRect(rect As SKRect) As Boolean
        Return Not rect.IsEmpty AndAlso rect.Width > 1.0F AndAlso rect.Height > 1.0F
    End Function

End Class
End Namespace
