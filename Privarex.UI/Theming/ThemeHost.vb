' Caches one theme context and typography pair (a snapshot) for a given DPI scale and theme. The
' snapshot is rebuilt only when the DPI changes beyond a small tolerance, the theme reference
' changes, or the host was invalidated. A ThemeManager change only invalidates the snapshot; the
' next Ensure call does the rebuild. Replaced snapshots are retired rather than dropped at once,
' and the oldest typographies are disposed once more than eight are retired. A failed rebuild
' restores the previous state and rethrows.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Values
Imports System

Namespace Theming

    Friend NotInheritable Class ThemeHost
        Implements IDisposable

        ''' <summary>
        ''' DPI_MIN is what Dpi reports before any snapshot exists. DPI_EPS is the tolerance for
        ''' treating two scales as equal: for example, 1.25 and 1.2504 differ by 0.0004, which is
        ''' under 0.001, so no rebuild happens.
        ''' </summary>
        Private Const DPI_MIN As Single = 1.0F
        Private Const DPI_EPS As Single = 0.001F
        Private Const RETIRED_SNAPSHOT_LIMIT As Integer = 8

        ''' <summary>
        ''' This makes the retired-snapshot limit visible to other code in the assembly without
        ''' exposing the private constant itself.
        ''' </summary>
        Friend Const RapidChurnRetiredSnapshotLimitForProof As Integer = RETIRED_SNAPSHOT_LIMIT

        Private _ctx As DRAVOLIOThemeContext
        Private _typography As DRAVOLIOTypography

        Private ReadOnly _retiredContexts As New List(Of DRAVOLIOThemeContext)()
        Private ReadOnly _retiredTypographies As New List(Of DRAVOLIOTypography)()

        ''' <summary>
        ''' The stamp grows by one only when the theme reference changes. A DPI-only rebuild keeps
        ''' the same stamp.
        ''' </summary>
        Private _themeStamp As Integer = 0

        ''' <summary>
        ''' A value of -1 never matches a normalized scale, so the first Ensure call always triggers
        ''' a rebuild.
        ''' </summary>
        Private _lastDpi As Single = -1.0F
        Private _lastTheme As IMASAppTheme = Nothing

        Private _invalidated As Boolean = True
        Private _disposed As Boolean = False
        Private _isRebuilding As Boolean = False

        Friend Event Invalidated As EventHandler
        Friend Event SnapshotChanged As EventHandler

        Friend Sub New()
            PrivarexUIRuntimeBootstrap.EnsureCoreInitialized()
            ' ThemeManager's shared event holds a delegate to this instance. The instance
            ' therefore stays reachable until Dispose removes the handler.
            AddHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged
        End Sub

        ''' <summary>
        ''' This returns the last built context even after Invalidate has been called. Use
        ''' TryGetContext to get Nothing in that state instead.
        ''' </summary>
        Friend ReadOnly Property Context As DRAVOLIOThemeContext
            Get
                ThrowIfDisposed()
                If _ctx Is Nothing Then Throw New InvalidOperationException("ThemeHost is not ready. Call Ensure first.")
                Return _ctx
            End Get
        End Property

        Friend ReadOnly Property Typography As DRAVOLIOTypography
            Get
                ThrowIfDisposed()
                If _typography Is Nothing Then Throw New InvalidOperationException("ThemeHost is not ready. Call Ensure first.")
                Return _typography
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Not _disposed AndAlso _ctx IsNot Nothing AndAlso _typography IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property Dpi As Single
            Get
                If _disposed OrElse _ctx Is Nothing Then Return DPI_MIN
                Return NormalizeDpi(_ctx.Dpi)
            End Get
        End Property

        Friend ReadOnly Property ThemeStamp As Integer
            Get
                Return _themeStamp
            End Get
        End Property

        Friend Function TryGetContext() As DRAVOLIOThemeContext
            If _disposed Then Return Nothing
            If _invalidated Then Return Nothing
            Return _ctx
        End Function

        ''' <summary>
        ''' Invalidate only marks the snapshot stale and notifies subscribers; the rebuild waits for
        ''' the next Ensure call. It raises the event again even if the snapshot is already invalid.
        ''' </summary>
        Friend Sub Invalidate()
            If _disposed Then Return
            _invalidated = True
            RaiseEvent Invalidated(Me, EventArgs.Empty)
        End Sub

        Friend Sub Ensure(dpiScale As Single)
            ThrowIfDisposed()
            EnsureCore(dpiScale, ThemeManager.CurrentCore)
        End Sub

        Friend Sub EnsureWithResolvedTheme(dpiScale As Single, resolvedTheme As IMASAppTheme)
            ThrowIfDisposed()
            If resolvedTheme Is Nothing Then
                Throw New ArgumentNullException(NameOf(resolvedTheme))
            End If

            EnsureCore(dpiScale, resolvedTheme)
        End Sub

        ''' <summary>
        ''' The scale is the surface size divided by the control size, using width first and then
        ''' height. For example, a control 200 wide on a 300-wide surface gives 1.5. If both
        ''' dimensions are zero or negative, the scale stays at 1.0.
        ''' </summary>
        Friend Sub EnsureFromSurface(controlW As Integer, controlH As Integer, surfaceW As Integer, surfaceH As Integer)
            ThrowIfDisposed()
            Dim dpiScale As Single = 1.0F

            If controlW > 0 AndAlso surfaceW > 0 Then
                dpiScale = CSng(surfaceW) / CSng(controlW)
            ElseIf controlH > 0 AndAlso surfaceH > 0 Then
                dpiScale = CSng(surfaceH) / CSng(controlH)
            End If

            Ensure(dpiScale)
        End Sub

        Private Sub EnsureCore(dpiScale As Single, theme As IMASAppTheme)
            ' This guard returns without doing anything when Ensure is called from inside a
            ' rebuild, for example by a SnapshotChanged handler. The handler keeps seeing the
            ' snapshot that was just built.
            If _isRebuilding Then Return

            If theme Is Nothing Then
                Throw New InvalidOperationException("No current theme is active.")
            End If

            Dim dpi = NormalizeDpi(dpiScale)

            ' The theme check is by reference, so an equal but distinct theme object still forces
            ' a rebuild and a new stamp.
            If _ctx Is Nothing OrElse _typography Is Nothing OrElse _invalidated OrElse
               Not (Math.Abs(_lastDpi - dpi) < DPI_EPS) OrElse
               Not Object.ReferenceEquals(_lastTheme, theme) Then

                Rebuild(dpi, theme)
            End If
        End Sub

        Private Sub Rebuild(dpi As Single, theme As IMASAppTheme)
            If _isRebuilding Then Return
            _isRebuilding = True

            Dim oldCtx = _ctx
            Dim oldTypo = _typography
            Dim oldTheme = _lastTheme
            Dim oldDpi = _lastDpi
            Dim oldStamp = _themeStamp

            Try
                If Not Object.ReferenceEquals(_lastTheme, theme) Then
                    _themeStamp += 1
                End If

                ' The typography is created first because the context takes it, together with the
                ' stamp that was just updated.
                Dim newTypo As New DRAVOLIOTypography(dpi)
                Dim newCtx As New DRAVOLIOThemeContext(dpi, newTypo, theme, _themeStamp)

                _typography = newTypo
                _ctx = newCtx

                _lastDpi = dpi
                _lastTheme = theme
                _invalidated = False

                ' Retiring and notifying happen only after every field points at the new snapshot,
                ' so handlers read consistent state.
                RetireSnapshot(oldCtx, oldTypo)
                RaiseSnapshotChanged()
            Catch ex As Exception
                ' On failure, every field is restored to its prior value, but the host is marked
                ' invalid so the next Ensure retries the rebuild. The exception is then rethrown
                ' to the caller.
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                _ctx = oldCtx
                _typography = oldTypo
                _lastTheme = oldTheme
                _lastDpi = oldDpi
                _themeStamp = oldStamp
                _invalidated = True
                Throw
            Finally
                _isRebuilding = False
            End Try
        End Sub


        Private Sub RetireSnapshot(oldCtx As DRAVOLIOThemeContext, oldTypo As DRAVOLIOTypography)
            If oldCtx IsNot Nothing Then
                _retiredContexts.Add(oldCtx)
            End If

            If oldTypo IsNot Nothing Then
                _retiredTypographies.Add(oldTypo)
            End If

            TrimRetiredSnapshots()
        End Sub

        Private Sub TrimRetiredSnapshots()
            ' Both lists drop their oldest entries first. Retired contexts are only released,
            ' while retired typographies are also disposed.
            While _retiredContexts.Count > RETIRED_SNAPSHOT_LIMIT
                _retiredContexts.RemoveAt(0)
            End While

            While _retiredTypographies.Count > RETIRED_SNAPSHOT_LIMIT
                Dim typo = _retiredTypographies(0)
                _retiredTypographies.RemoveAt(0)
                SafeDisposeObject(typo)
            End While
        End Sub

        Private Sub RaiseSnapshotChanged()
            If _disposed Then Return

            ' Handler exceptions are swallowed here, so a failing subscriber cannot reach
            ' Rebuild's catch block and roll back a snapshot that was built successfully.
            Try
                RaiseEvent SnapshotChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "ThemeHost.SnapshotChanged",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' The new theme is ignored here. The next Ensure call reads ThemeManager.CurrentCore
        ''' itself.
        ''' </summary>
        Private Sub OnThemeManagerCurrentChanged(newTheme As IMASAppTheme)
            If _disposed Then Return
            Invalidate()
        End Sub

        Private Shared Function NormalizeDpi(dpiScale As Single) As Single
            Return PixelSnap.NormalizeDpiScale(dpiScale)
        End Function

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(ThemeHost))
        End Sub

        Private Shared Sub SafeDisposeObject(obj As Object)
            Dim d = TryCast(obj, IDisposable)
            If d Is Nothing Then Return

            Try
                d.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Setting _disposed first makes repeated calls and late ThemeManager callbacks return
        ''' early. The current and retired typographies are disposed, while the contexts are only
        ''' released.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                RemoveHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            _isRebuilding = False
            _invalidated = False
            _lastDpi = -1.0F
            _lastTheme = Nothing

            _ctx = Nothing

            SafeDisposeObject(_typography)
            _typography = Nothing

            _retiredContexts.Clear()

            For Each typo In _retiredTypographies
                SafeDisposeObject(typo)
            Next
            _retiredTypographies.Clear()

        End Sub

    End Class

End Namespace
