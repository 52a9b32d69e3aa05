' Wraps a SkiaScrollHost for a control. It caches the host rectangle, content height and DPI given
' to Update, forwards painting, hit tests, offset changes and mouse input to the host, and turns
' each reported change into a call to the optional invalidate delegate. Auto-repeat runs through a
' DRAVOLIOScrollRepeatClock whose pulses land in OnPumpTick. OnPumpTick calls the host's Tick
' while the left button is held and the host still reports RequiresPump. _pumping and
' _leftButtonPressed are the adapter's own record of that interaction, and each input method keeps
' them in step with the host. The pump starts only when a UI post delegate was supplied; after
' Dispose, the update, input and drawing methods return early.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Performance
Imports Privarex.UI.Scroll
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace SkiaScroll

    ''' <summary>
    ''' Render/input/tick adapter over SkiaScrollHost.
    ''' Virtual scroll stays in SkiaScrollHost; the adapter drives the repeat pump and invalidation.
    ''' </summary>
    Friend NotInheritable Class SkiaScrollAdapter
        Implements IDisposable

        ''' <summary>
        ''' A null context is ignored.
        ''' </summary>
        Friend Sub UpdateThemeContext(ctx As DRAVOLIOThemeContext)
            If _disposed OrElse ctx Is Nothing Then Return
            _host.UpdateThemeContext(ctx)
        End Sub

        ''' <summary>
        ''' FirstIndex and LastIndex are inclusive, and an empty result is FirstIndex 0 with
        ''' LastIndex -1, so a loop from first to last draws nothing. ContentTop and ContentBottom
        ''' are scroll offsets in content pixels, while StartY and ViewportBottom are host
        ''' coordinates.
        ''' </summary>
        Friend NotInheritable Class VisibleRange
            Friend Property FirstIndex As Integer
            Friend Property LastIndex As Integer
            Friend Property RowsToDraw As Integer
            Friend Property StartY As Single
            Friend Property PixelOffset As Single
            Friend Property ContentTop As Single
            Friend Property ContentBottom As Single
            Friend Property ViewportBottom As Single
        End Class

#Region " Fields "

        Private ReadOnly _metrics As ScrollMetrics
        Private ReadOnly _host As SkiaScrollHost
        Private ReadOnly _invalidate As Action
        Private ReadOnly _repeatClock As DRAVOLIOScrollRepeatClock
        Private ReadOnly _hasOfficialDispatcher As Boolean

        ''' <summary>
        ''' These hold the last values accepted by Update; _viewportHeight is taken from the host
        ''' rectangle's height.
        ''' </summary>
        Private _hostRect As SKRect = SKRect.Empty
        Private _contentHeight As Single
        Private _viewportHeight As Single
        Private _dpi As Single = 1.0F

        ''' <summary>
        ''' Holds canScroll from the previous Update, used to detect the moment content stops
        ''' overflowing.
        ''' </summary>
        Private _lastCanScroll As Boolean
        ''' <summary>
        ''' Set only after the host handled a MouseDown, and cleared by MouseUp, CancelInteraction
        ''' and Dispose. StartPump refuses to run without it.
        ''' </summary>
        Private _leftButtonPressed As Boolean
        ''' <summary>
        ''' Records whether this adapter started the repeat clock. It can go stale when the clock
        ''' stops itself, and StartPump corrects that.
        ''' </summary>
        Private _pumping As Boolean
        Private _disposed As Boolean

#End Region

#Region " Constructor "

        Friend Sub New(metrics As ScrollMetrics, layout As ScrollbarLayout, painter As ScrollbarPainter,
                       Optional invalidate As Action = Nothing,
                       Optional postToUiThread As Func(Of Action, Boolean) = Nothing)
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
            If painter Is Nothing Then Throw New ArgumentNullException(NameOf(painter))

            _metrics = metrics
            _host = New SkiaScrollHost(metrics, layout, painter)
            _invalidate = invalidate

            ' Without a post delegate the clock would fall back to a captured context, but
            ' StartPump never starts it in that case.
            _hasOfficialDispatcher = (postToUiThread IsNot Nothing)
            _repeatClock = New DRAVOLIOScrollRepeatClock(AddressOf OnPumpTick,
                                                    15,
                                                    postToUiThread)
        End Sub

#End Region

#Region " Public API "

        Friend ReadOnly Property Offset As Single
            Get
                Return _host.Offset
            End Get
        End Property

        Friend ReadOnly Property IsPumping As Boolean
            Get
                Return _pumping
            End Get
        End Property

        Friend Sub Update(hostRect As SKRect, dpi As Single, contentHeight As Single)
            If _disposed Then Return

            Dim prevHost As SKRect = _hostRect
            Dim prevContentH As Single = _contentHeight
            Dim prevViewportH As Single = _viewportHeight
            Dim prevDpi As Single = _dpi

            ' A non-positive, NaN or infinite DPI is replaced with 1.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Dim newHostRect As SKRect = hostRect
            Dim newContentH As Single = Math.Max(0.0F, contentHeight)
            Dim newViewportH As Single = Math.Max(0.0F, hostRect.Height)

            ' The 0.5 px margin treats near-equal heights as not scrollable: content 400.4 in a
            ' 400 viewport gives False.
            Dim canScroll As Boolean = (newContentH > newViewportH + 0.5F)
            ' When content shrinks to fit while no button is held, any repeat is stopped and the
            ' host's press and hover state is reset so nothing lingers from the scrollable layout.
            If _lastCanScroll AndAlso Not canScroll AndAlso Not _leftButtonPressed Then
                _leftButtonPressed = False
                StopPump()
                _host.MouseUp()
                _host.MouseLeave()
            End If

            _hostRect = newHostRect
            _dpi = dpi
            _contentHeight = newContentH
            _viewportHeight = newViewportH
            ' This ScrollMetrics instance is the one the host and its controller were built with,
            ' so the new DPI is in place before the host recomputes.
            _metrics.UpdateDpi(_dpi)
            _host.Update(_hostRect, _contentHeight, _viewportHeight)

            _lastCanScroll = canScroll

            ' Invalidates only when an input actually changed. The floats are compared exactly, so
            ' any difference counts.
            If prevHost <> _hostRect OrElse
               prevContentH <> _contentHeight OrElse
               prevViewportH <> _viewportHeight OrElse
               prevDpi <> _dpi Then
                RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' The host computes the first row, row count and start Y; this method adds the clamped
        ''' last index and the content bounds. Example: rowH 20, Offset 130, viewport 100, 50 items,
        ''' host top 0 gives firstIndex 6, pixel offset 10, StartY -10, rowsToDraw 7, LastIndex 12,
        ''' ContentTop 130 and ContentBottom 230.
        ''' </summary>
        Friend Function GetVisibleRange(rowH As Single, totalItems As Integer) As VisibleRange
            Dim result As New VisibleRange

            Dim firstIndex As Integer = 0
            Dim rowsToDraw As Integer = 0
            Dim startY As Single = _hostRect.Top

            _host.GetVisibleRange(rowH, totalItems,
                                  firstIndex, rowsToDraw, startY,
                                  _hostRect.Top)

            ' These are the same guards the host uses, checked after the call so StartY still
            ' carries the host's default of the host top.
            If totalItems <= 0 OrElse rowH <= 0.0F OrElse _viewportHeight <= 0.0F Then
                result.FirstIndex = 0
                result.LastIndex = -1
                result.RowsToDraw = 0
                result.StartY = startY
                result.PixelOffset = 0.0F
                result.ContentTop = 0.0F
                result.ContentBottom = 0.0F
                result.ViewportBottom = _hostRect.Bottom
                Return result
            End If

            Dim offsetPx As Single = Offset
            Dim pixelOffset As Single = offsetPx - firstIndex * rowH

            ' Clamps so the two extra rows the host adds never run past the last item. A host
            ' result of zero rows gives LastIndex -1.
            Dim lastIndex As Integer = Math.Min(totalItems - 1, firstIndex + rowsToDraw - 1)

            result.FirstIndex = firstIndex
            result.LastIndex = lastIndex
            result.RowsToDraw = rowsToDraw
            result.StartY = startY
            result.PixelOffset = pixelOffset
            result.ContentTop = offsetPx
            result.ContentBottom = offsetPx + _viewportHeight
            result.ViewportBottom = _hostRect.Bottom
            Return result
        End Function

        Friend Function HitTestIndex(pt As SKPoint, rowH As Single, totalItems As Integer) As Integer
            If _disposed Then Return -1
            ' The host rectangle serves as the content rectangle, so points outside it give -1.
            Return _host.HitTestIndex(pt, _hostRect, rowH, totalItems)
        End Function

        Friend Sub EnsureVisible(top As Single, bottom As Single)
            If _disposed Then Return
            ' Repaints only when the host reports that the offset moved.
            If _host.EnsureVisible(top, bottom) Then RequestInvalidate()
        End Sub

        Friend Sub ScrollToOffset(offsetPx As Single)
            If _disposed Then Return
            If _host.ScrollToOffset(offsetPx) Then RequestInvalidate()
        End Sub

        Friend Sub Draw(canvas As SKCanvas, isHover As Boolean)
            If _disposed OrElse canvas Is Nothing Then Return
            _host.Paint(canvas, _dpi, isHover)
        End Sub

#End Region

#Region " Input "

        Friend Function MouseMove(pt As SKPoint) As Boolean
            If _disposed Then Return False

            Dim handled As Boolean = _host.MouseMove(pt)

            ' A running pump stops as soon as the host no longer needs it. StartPump does nothing
            ' unless the button is held, so hovering alone never starts it.
            If _host.RequiresPump Then
                StartPump()
            ElseIf _pumping Then
                StopPump()
            End If

            If handled Then RequestInvalidate()
            Return handled
        End Function

        Friend Function MouseDown(pt As SKPoint, rowStepPx As Single, pageFactor As Single) As Boolean
            If _disposed Then Return False

            Dim handled As Boolean = _host.MouseDown(pt, rowStepPx, pageFactor)
            ' _leftButtonPressed must be set before StartPump, which returns early without it. A
            ' press the host ignores leaves the adapter state untouched.
            If handled Then
                _leftButtonPressed = True

                If _host.RequiresPump Then
                    StartPump()
                Else
                    StopPump()
                End If

                RequestInvalidate()
            End If
            Return handled
        End Function

        Friend Function MouseUp() As Boolean
            If _disposed Then Return False

            ' The pressed flag is cleared and the pump stopped even when the host did not handle
            ' the release.
            Dim handled As Boolean = _host.MouseUp()
            _leftButtonPressed = False
            StopPump()

            If handled Then RequestInvalidate()
            Return handled
        End Function

        Friend Sub MouseLeave()
            If _disposed Then Return

            Dim handled As Boolean = _host.MouseLeave()
            Dim wasPumping As Boolean = _pumping
            ' If the host still needs pumping, the pump keeps running after the pointer leaves.
            ' wasPumping is captured first so that stopping the pump still triggers a repaint.
            If Not _host.RequiresPump Then StopPump()

            If handled OrElse wasPumping Then RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Only queries the host: no state changes and no repaint is requested.
        ''' </summary>
        Friend Function CanMouseWheel(delta As Integer, stepPx As Single) As Boolean
            If _disposed Then Return False
            Return _host.CanMouseWheel(delta, stepPx)
        End Function

        Friend Function MouseWheel(delta As Integer, stepPx As Single) As Boolean
            If _disposed Then Return False

            Dim handled As Boolean = _host.MouseWheel(delta, stepPx)
            If handled Then RequestInvalidate()
            Return handled
        End Function

        Friend Sub CancelInteraction()
            If _disposed Then Return

            Dim wasPumping As Boolean = _pumping
            _leftButtonPressed = False
            StopPump()

            Dim handled As Boolean = _host.MouseUp()
            ' MouseLeave sits on the left of OrElse, so it runs even when MouseUp already returned
            ' True.
            handled = _host.MouseLeave() OrElse handled
            If handled OrElse wasPumping Then RequestInvalidate()
        End Sub

#End Region

#Region " Pump "

        Private Sub StartPump()
            If Not _leftButtonPressed Then Return
            ' The diagnostic is reported on every blocked attempt, including each MouseMove while
            ' the button is held.
            If Not _hasOfficialDispatcher Then
                ' The host must supply a UI/control dispatcher.  If a caller
                ' creates SkiaScrollAdapter without this callback, keep the UI
                ' responsive and avoid falling back to SynchronizationContext.Current
                ' or raw Timer-thread callbacks here.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    New InvalidOperationException(
                        "Scroll repeat pump was not started because no official UI dispatcher was supplied."),
                    "SkiaScrollAdapter.ScrollRepeatDispatcherMissing")
                Return
            End If

            ' The clock stops itself after a failed handoff or a callback exception without
            ' telling the adapter. Resetting _pumping here lets the next press or move restart it.
            If _pumping AndAlso Not _repeatClock.IsRunning Then
                _pumping = False
            End If

            If Not _pumping Then
                _pumping = True
                DRAVOLIOPerformanceSystem.RecordConsumerPressure(DRAVOLIOPerformanceConsumerKind.ScrollAdapter, "SkiaScrollAdapter.StartPump")
                _repeatClock.Start()
            End If
        End Sub

        Private Sub StopPump()
            ' Nothing is sent to the clock unless this adapter recorded starting it.
            If _pumping Then
                _pumping = False
                _repeatClock.Stop()
            End If
        End Sub

        ''' <summary>
        ''' Runs on the UI thread through the repeat clock. A tick after the button was released
        ''' finishes the press on the host and stops the pump. A tick after the host stops asking
        ''' for a pump just stops it. Otherwise the host advances one step, and the control repaints
        ''' if Tick reports a change.
        ''' </summary>
        Private Sub OnPumpTick()
            If _disposed OrElse Not _pumping Then Return

            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.ScrollAdapter, "SkiaScrollAdapter.OnPumpTick")

            If Not _leftButtonPressed Then
                Dim stoppedChanged As Boolean = _host.MouseUp()
                StopPump()
                If stoppedChanged Then
                    RequestInvalidate()
                End If
                Return
            End If

            If Not _host.RequiresPump Then
                StopPump()
                Return
            End If

            Dim changed As Boolean = _host.Tick()
            If changed Then RequestInvalidate()
        End Sub

#End Region

#Region " Invalidation "

        Private Sub RequestInvalidate()
            If _disposed Then Return
            ' The performance record is made even when no invalidate delegate was given.
            DRAVOLIOPerformanceSystem.RecordConsumerInvalidation(DRAVOLIOPerformanceConsumerKind.ScrollAdapter, "SkiaScrollAdapter.RequestInvalidate")
            If _invalidate IsNot Nothing Then _invalidate()
        End Sub

#End Region

#Region " Dispose "

        ''' <summary>
        ''' The pump stops and the clock is disposed before the host. A pulse already posted
        ''' therefore finds either the disposed clock or _disposed here, and does nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            _leftButtonPressed = False
            StopPump()
            _repeatClock.Dispose()
            _host.Dispose()
        End Sub

#End Region

    End Class

End Namespace
