' Creates a host surface control, docks it in an owner form and keeps its size and clear colour in
' step with that form. The constructor applies the theme colour, adds the control, sizes it at
' once, brings it to the front and then subscribes to three owner resize events. If any of these
' steps throws, Dispose rolls back what was done and the exception is rethrown. Each owner resize
' syncs the bounds and then primes a solid frame in the theme colour. Dispose runs only once: it
' unhooks the events, removes the control from the form and disposes the control, leaving the form
' itself alone.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Windows.Forms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports Privarex.UI.Diagnostics

Namespace Host

    Friend NotInheritable Class DRAVOLIOSkiaHostSurfaceCoordinator
        Implements IDisposable

        Private ReadOnly _owner As Form
        ''' <summary>
        ''' Typed as SKGLControl but assigned only in the constructor with a
        ''' DRAVOLIOSkiaHostSurfaceControl, so the TryCast calls below succeed while it exists.
        ''' </summary>
        Private ReadOnly _sk As SKGLControl
        ''' <summary>
        ''' Bounds are synced by hand only for DockStyle.Fill. Other dock styles are left to
        ''' WinForms layout.
        ''' </summary>
        Private ReadOnly _dockStyle As DockStyle

        ''' <summary>
        ''' Prevents subscribing twice and lets the detach step do nothing when the constructor
        ''' failed before subscribing.
        ''' </summary>
        Private _ownerEventsAttached As Boolean
        Private _disposed As Boolean

        Friend Sub New(owner As Form, dockStyle As DockStyle)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _owner = owner
            _dockStyle = dockStyle

            _sk = New DRAVOLIOSkiaHostSurfaceControl() With {
            .Dock = dockStyle,
            .Margin = Padding.Empty,
            .TabStop = True
        }

            Try
                ApplyOwnerPaintPolicy()
                _owner.Controls.Add(_sk)

                SyncSurfaceBoundsImmediate()
                _sk.BringToFront()

                AttachOwnerResizeEvents()
            Catch
                Try
                    Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostSurface.Ctor.Rollback")
                End Try
                Throw
            End Try
        End Sub

        Friend ReadOnly Property OwnerForm As Form
            Get
                Return _owner
            End Get
        End Property

        Friend ReadOnly Property SkControl As SKGLControl
            Get
                Return _sk
            End Get
        End Property

        ''' <summary>
        ''' Returns Point.Empty after the surface is disposed instead of throwing.
        ''' </summary>
        Friend Function ScreenToClientPx(screenPoint As Point) As Point
            If _sk Is Nothing OrElse _sk.IsDisposed Then Return Point.Empty
            Return _sk.PointToClient(screenPoint)
        End Function


        Private Sub ApplyOwnerPaintPolicy()
            SetHostClearColor(DRAVOLIOSkiaHostSurfaceClearPolicy.ResolveCurrentThemeOrFallback())
        End Sub

        Friend Sub SetHostClearColor(color As SKColor)
            ' After Dispose, colour changes are ignored.
            If _disposed Then Exit Sub

            ' The colour is normalised once and pushed to both the surface and the owner form, so
            ' any gap around the surface matches the GL clear.
            Dim clearColor = DRAVOLIOSkiaHostSurfaceClearPolicy.NormalizeOpaque(color)
            Dim hostSurface = TryCast(_sk, DRAVOLIOSkiaHostSurfaceControl)
            If hostSurface IsNot Nothing Then
                hostSurface.SetTransientClearColor(clearColor)
            End If

            If _owner IsNot Nothing AndAlso Not _owner.IsDisposed Then
                Try
                    _owner.BackColor = DRAVOLIOSkiaHostSurfaceClearPolicy.ToDrawingColor(clearColor)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "HostSurface.OwnerPaintPolicy",
                                                         DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                         "SetHostClearColor")
                End Try
            End If
        End Sub

        Private Sub AttachOwnerResizeEvents()
            If _ownerEventsAttached OrElse _owner Is Nothing Then Exit Sub
            If _owner.IsDisposed Then Exit Sub

            ' All three events share one handler, so a single resize can run it up to three times.
            ' The later runs cost little because SetBounds is skipped when the bounds already
            ' match.
            AddHandler _owner.SizeChanged, AddressOf Owner_SizeChanged
            AddHandler _owner.ClientSizeChanged, AddressOf Owner_SizeChanged
            AddHandler _owner.Resize, AddressOf Owner_SizeChanged
            _ownerEventsAttached = True
        End Sub

        ''' <summary>
        ''' Each removal has its own Try, so one failure does not leave the other handlers attached.
        ''' </summary>
        Private Sub DetachOwnerResizeEvents()
            If Not _ownerEventsAttached Then Exit Sub

            Try
                RemoveHandler _owner.SizeChanged, AddressOf Owner_SizeChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostSurface.DetachOwnerSizeChanged")
            End Try

            Try
                RemoveHandler _owner.ClientSizeChanged, AddressOf Owner_SizeChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostSurface.DetachOwnerClientSizeChanged")
            End Try

            Try
                RemoveHandler _owner.Resize, AddressOf Owner_SizeChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostSurface.DetachOwnerResize")
            End Try

            _ownerEventsAttached = False
        End Sub

        Private Sub Owner_SizeChanged(sender As Object, e As EventArgs)
            If _disposed Then Exit Sub
            SyncSurfaceBoundsImmediate()
            PrimeTransientResizeFrame()
        End Sub

        Private Sub SyncSurfaceBoundsImmediate()
            If _dockStyle <> DockStyle.Fill Then Exit Sub
            If _owner Is Nothing OrElse _owner.IsDisposed Then Exit Sub
            If _sk Is Nothing OrElse _sk.IsDisposed Then Exit Sub

            ' Example: an 800x600 client area gives bounds (0, 0, 800, 600). A zero width or
            ' height, as when the form is minimised, exits and the surface keeps its last size.
            Dim clientW = Math.Max(0, _owner.ClientSize.Width)
            Dim clientH = Math.Max(0, _owner.ClientSize.Height)

            If clientW <= 0 OrElse clientH <= 0 Then Exit Sub

            Dim rc = New Rectangle(0, 0, clientW, clientH)

            ' Skipping equal bounds avoids another layout pass and extra resize events on the
            ' surface.
            If _sk.Bounds <> rc Then
                _sk.SetBounds(rc.X, rc.Y, rc.Width, rc.Height, BoundsSpecified.All)
            End If
        End Sub

        Private Sub PrimeTransientResizeFrame()
            Dim hostSurface = TryCast(_sk, DRAVOLIOSkiaHostSurfaceControl)
            If hostSurface Is Nothing Then Exit Sub

            ' Reads the theme again on each resize, so the owner form and the primed frame pick up
            ' theme changes without a separate notification.
            SetHostClearColor(DRAVOLIOSkiaHostSurfaceClearPolicy.ResolveCurrentThemeOrFallback())
            hostSurface.PrimeTransientResizeFrame()
        End Sub


        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            ' Handlers are removed first, so no resize callback can reach a control that is being
            ' removed or disposed.
            DetachOwnerResizeEvents()

            Try
                If _owner IsNot Nothing AndAlso Not _owner.IsDisposed AndAlso
               _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then
                    If _owner.Controls.Contains(_sk) Then _owner.Controls.Remove(_sk)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostSurface.RemoveSkControl")
            End Try

            Try
                If _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then
                    _sk.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostSurface.DisposeSkControl")
            End Try
        End Sub


    End Class

End Namespace
