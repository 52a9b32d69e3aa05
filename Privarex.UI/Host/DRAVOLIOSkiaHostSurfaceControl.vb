' Hosts a Skia OpenGL control that can paint its client area in a solid colour with raw OpenGL. It
' does this when the handle is created and on every resize, so the window is never left blank or
' stale before Skia draws. OnPaint passes the work to the base control. When that fails with a
' NullReferenceException traced to SKGLControl.OnPaint, the control counts the failure, paints a
' solid frame and posts one deferred retry through BeginInvoke. While a retry is pending, paints
' are skipped. A successful paint resets the count, and the ninth failure in a row throws. GDI
' background erasing is suppressed so that only GL output reaches the screen.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Reflection
Imports SkiaSharp
Imports Privarex.UI.Diagnostics

Imports OpenTK.Graphics.OpenGL

Namespace Host

    Friend NotInheritable Class DRAVOLIOSkiaHostSurfaceControl
        Inherits SkiaSharp.Views.Desktop.SKGLControl

        ''' <summary>
        ''' Windows sends this message to erase the background. Returning a nonzero result tells
        ''' Windows the erase is done, so no GDI fill flickers under the GL frame.
        ''' </summary>
        Private Const WM_ERASEBKGND As Integer = 20
        ''' <summary>
        ''' Number of consecutive failed paints that are tolerated. The count only reaches 9, and so
        ''' throws, after eight retries have also failed.
        ''' </summary>
        Private Const MaxTransientSkiaSurfaceRecoveryAttempts As Integer = 8

        ''' <summary>
        ''' Starts from the current theme and is changed later only through SetTransientClearColor.
        ''' </summary>
        Private _transientClearColor As SKColor = DRAVOLIOSkiaHostSurfaceClearPolicy.ResolveCurrentThemeOrFallback()
        ''' <summary>
        ''' Set back to zero after a successful base paint and when the handle is destroyed.
        ''' </summary>
        Private _transientSkiaSurfaceRecoveryAttempts As Integer
        ''' <summary>
        ''' True from the moment the retry is posted until it runs. While true, OnPaint returns at
        ''' once and no second retry is queued.
        ''' </summary>
        Private _transientSkiaSurfaceRecoveryPending As Boolean

        Friend Sub New()
            ' Opaque together with AllPaintingInWmPaint stops WinForms from painting a background
            ' under the GL content. ResizeRedraw invalidates the control on every size change.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or
             ControlStyles.Opaque Or
             ControlStyles.ResizeRedraw, True)
            UpdateStyles()
            ' BackColor is kept equal to the GL clear colour, so any area WinForms fills itself
            ' matches the primed frame.
            BackColor = DRAVOLIOSkiaHostSurfaceClearPolicy.ToDrawingColor(_transientClearColor)
        End Sub

        Friend ReadOnly Property TransientClearColor As SKColor
            Get
                Return _transientClearColor
            End Get
        End Property

        Friend Sub SetTransientClearColor(color As SKColor)
            ' The field is stored before BackColor is touched. Even if setting BackColor throws,
            ' the next GL clear still uses the new colour.
            _transientClearColor = DRAVOLIOSkiaHostSurfaceClearPolicy.NormalizeOpaque(color)
            Try
                BackColor = DRAVOLIOSkiaHostSurfaceClearPolicy.ToDrawingColor(_transientClearColor)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "HostSurface.SetTransientClearColor")
            End Try
        End Sub

        ''' <summary>
        ''' Reads the theme again on every call, and PrimeTransientResizeFrame calls it on each
        ''' resize, so a theme change shows up at the next resize.
        ''' </summary>
        Friend Sub RefreshTransientClearColorFromCurrentTheme()
            SetTransientClearColor(DRAVOLIOSkiaHostSurfaceClearPolicy.ResolveCurrentThemeOrFallback())
        End Sub


        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            PrimeTransientResizeFrame()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            PrimeTransientResizeFrame()
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            PrimeTransientResizeFrame()
        End Sub

        ''' <summary>
        ''' Makes this control's GL context current, clears the colour, depth and stencil buffers to
        ''' the clear colour, and swaps buffers so a solid frame is shown at once. Called on handle
        ''' creation, on both resize events, by the paint recovery path and by the coordinator.
        ''' </summary>
        Friend Sub PrimeTransientResizeFrame()
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            ' A zero-sized client area, for example a minimised window, has nothing to clear.
            If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Exit Sub

            Try
                RefreshTransientClearColorFromCurrentTheme()
                ' GL calls act on whichever context is current. Without this line the clear could
                ' land in another control's context.
                MakeCurrent()
                GL.Viewport(0, 0, Math.Max(1, ClientSize.Width), Math.Max(1, ClientSize.Height))
                GL.ClearColor(DRAVOLIOSkiaHostSurfaceClearPolicy.ToFloatChannel(_transientClearColor.Red),
                              DRAVOLIOSkiaHostSurfaceClearPolicy.ToFloatChannel(_transientClearColor.Green),
                              DRAVOLIOSkiaHostSurfaceClearPolicy.ToFloatChannel(_transientClearColor.Blue),
                              DRAVOLIOSkiaHostSurfaceClearPolicy.ToFloatChannel(_transientClearColor.Alpha))
                GL.Clear(ClearBufferMask.ColorBufferBit Or ClearBufferMask.DepthBufferBit Or ClearBufferMask.StencilBufferBit)
                SwapBuffers()
            Catch ex As Exception
                ' Any failure is handed to the silencer and the method returns normally, so resize
                ' handlers and recovery never throw from here.
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "HostSurface.PrimeTransientResizeFrame")
            End Try
        End Sub


        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If IsDisposed OrElse Disposing OrElse Not IsHandleCreated Then Exit Sub
            If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Exit Sub
            If _transientSkiaSurfaceRecoveryPending Then Exit Sub

            Try
                MyBase.OnPaint(e)
                _transientSkiaSurfaceRecoveryAttempts = 0

            Catch ex As NullReferenceException When IsDependencySurfaceCreationNullFailure(ex)
                _transientSkiaSurfaceRecoveryAttempts += 1
                ' Each of failures 1 to 8 primes a frame and schedules a retry. Failure 9 exceeds
                ' the limit and throws with the original exception attached.
                If _transientSkiaSurfaceRecoveryAttempts > MaxTransientSkiaSurfaceRecoveryAttempts Then
                    Throw New InvalidOperationException("SkiaSharp SKGLControl could not create a usable GPU surface after " &
                                                        MaxTransientSkiaSurfaceRecoveryAttempts.ToString(Globalization.CultureInfo.InvariantCulture) &
                                                        " deferred paint attempts.", ex)
                End If

                ' Shows the solid colour in place of the missed frame, then queues the retry.
                PrimeTransientResizeFrame()
                ScheduleTransientSkiaSurfaceRecovery()
            End Try
        End Sub

        Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
            ' Clears the recovery state so a re-created handle starts with a full retry budget and
            ' is not blocked by a retry posted to the old handle.
            _transientSkiaSurfaceRecoveryPending = False
            _transientSkiaSurfaceRecoveryAttempts = 0
            MyBase.OnHandleDestroyed(e)
        End Sub

        Private Shared Function IsDependencySurfaceCreationNullFailure(ex As NullReferenceException) As Boolean
            If ex Is Nothing Then Return False

            Dim targetSite = ex.TargetSite
            ' First check: the method that threw is SKGLControl's own OnPaint.
            If targetSite IsNot Nothing AndAlso targetSite.DeclaringType IsNot Nothing AndAlso
               String.Equals(targetSite.DeclaringType.FullName,
                             GetType(SkiaSharp.Views.Desktop.SKGLControl).FullName,
                             StringComparison.Ordinal) AndAlso
               String.Equals(targetSite.Name, "OnPaint", StringComparison.Ordinal) Then
                Return True
            End If

            ' Fallback when TargetSite is missing or does not match. Only the first line of the
            ' trace is tested, which is the frame where the exception was thrown.
            Dim trace = ex.StackTrace
            If String.IsNullOrWhiteSpace(trace) Then Return False
            ' Splits at the first CR or LF, so traces with either line ending work.
            Dim firstLineEnd = trace.IndexOfAny(New Char() {ChrW(13), ChrW(10)})
            Dim firstLine = If(firstLineEnd >= 0, trace.Substring(0, firstLineEnd), trace)
            Return firstLine.IndexOf("SkiaSharp.Views.Desktop.SKGLControl.OnPaint", StringComparison.Ordinal) >= 0
        End Function

        Private Sub ScheduleTransientSkiaSurfaceRecovery()
            If _transientSkiaSurfaceRecoveryPending OrElse IsDisposed OrElse Disposing OrElse Not IsHandleCreated Then
                Exit Sub
            End If

            ' The flag is set before posting, so a paint that arrives before the retry runs is
            ' skipped.
            _transientSkiaSurfaceRecoveryPending = True
            Try
                BeginInvoke(New MethodInvoker(AddressOf RetryTransientSkiaSurfacePaint))
            Catch ex As ObjectDisposedException
                ' Without a handle the retry cannot be posted. Clearing the flag lets a later
                ' paint try again.
                _transientSkiaSurfaceRecoveryPending = False
            Catch ex As InvalidOperationException
                _transientSkiaSurfaceRecoveryPending = False
                If Not IsDisposed AndAlso Not Disposing Then
                    DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "HostSurface.ScheduleTransientSkiaSurfaceRecovery")
                End If
            End Try
        End Sub

        Private Sub RetryTransientSkiaSurfacePaint()
            ' The flag is cleared first so that the paint caused by Invalidate below is not
            ' skipped.
            _transientSkiaSurfaceRecoveryPending = False
            If IsDisposed OrElse Disposing OrElse Not IsHandleCreated Then Exit Sub
            If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Exit Sub
            PrimeTransientResizeFrame()
            ' Queues a normal WM_PAINT, which runs OnPaint again and either succeeds or goes
            ' through the failure path once more.
            Invalidate()
        End Sub

        ''' <summary>
        ''' Left empty so WinForms never fills the background over the GL output.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = WM_ERASEBKGND Then
                m.Result = New IntPtr(1)
                Exit Sub
            End If
            MyBase.WndProc(m)
        End Sub

    End Class

End Namespace
