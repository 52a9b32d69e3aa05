' Manages a group of hosted windows and the process-wide runtime policy they run under. Shared
' state guarded by _runtimeGate holds the current runtime options and a count of live windows
' across all instances, and ConfigureRuntime throws while that count is above zero. Each instance
' keeps its own windows in a list guarded by _gate and subscribes to every window's Disposed
' event, so a disposed window leaves the list and lowers the shared count. Options are pushed to
' the bootstrap, exception-silencer and architecture subsystems on Create and again on every
' CreateWindow. AttachWindow pairs one window with a private instance whose disposal follows the
' owner form or the window.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming
Imports Privarex.UI.Timing
Imports System.Windows.Forms
Imports System.Collections.Generic

Namespace Application

''' <summary>
''' Per-instance members lock _gate and touch only this instance's windows, while Shared members
''' lock _runtimeGate and affect every instance in the process.
''' </summary>
Public NotInheritable Class DRAVOLIOApplication
    Implements IDisposable

    Private ReadOnly _gate As Object = New Object()
    ''' <summary>
    ''' Holds windows that finished construction and the optional Setup; a window leaves it through
    ''' OnWindowDisposed or when Dispose clears it.
    ''' </summary>
    Private ReadOnly _windows As List(Of DRAVOLIOApplicationWindow) = New List(Of DRAVOLIOApplicationWindow)()
    Private ReadOnly _theme As DRAVOLIOApplicationTheme = New DRAVOLIOApplicationTheme()
    Private ReadOnly _sizing As DRAVOLIOApplicationSizing = New DRAVOLIOApplicationSizing()
    ''' <summary>
    ''' Created first so the constructor can hand this same gateway to _output; OutputGateway
    ''' exposes it to friend code without the disposed check that Output applies.
    ''' </summary>
    Private ReadOnly _outputGateway As DRAVOLIOApplicationOutputGateway = New DRAVOLIOApplicationOutputGateway()
    Private ReadOnly _output As DRAVOLIOApplicationOutput
    Private _disposed As Boolean


    ''' <summary>
    ''' Private, so Create is the only way to obtain an instance, and the runtime options are
    ''' applied before one exists.
    ''' </summary>
    Private Sub New()
        _output = New DRAVOLIOApplicationOutput(_outputGateway)
    End Sub

    Public Shared Function Create() As DRAVOLIOApplication
        ApplyRuntimeOptionsSnapshot()
        Return New DRAVOLIOApplication()
    End Function


    Private Shared ReadOnly _runtimeGate As Object = New Object()
    ''' <summary>
    ''' Recomputed from _runtimeLiveWindowCount after every change, so it is true exactly while that
    ''' count is above zero.
    ''' </summary>
    Private Shared _runtimeConfigurationFrozenByWindowCreation As Boolean
    ''' <summary>
    ''' Counts live windows across every DRAVOLIOApplication in the process, not per instance.
    ''' </summary>
    Private Shared _runtimeLiveWindowCount As Integer
    Private Shared ReadOnly _diagnostics As DRAVOLIOApplicationDiagnostics = New DRAVOLIOApplicationDiagnostics()
    ''' <summary>
    ''' Replaced with a new object under _runtimeGate rather than edited in place.
    ''' </summary>
    Private Shared _runtimeOptions As DRAVOLIOApplicationRuntimeOptions = New DRAVOLIOApplicationRuntimeOptions()

    Public Shared ReadOnly Property Diagnostics As DRAVOLIOApplicationDiagnostics
        Get
            Return _diagnostics
        End Get
    End Property

    ''' <summary>
    ''' Configures process-wide SDK runtime options. Call this during application bootstrap, before creating DRAVOLIO windows.
    ''' After the first DRAVOLIO window is created, runtime configuration is frozen until every live window has been disposed,
    ''' so one host cannot silently mutate another host's diagnostics/startup policy.
    ''' </summary>
    Public Shared Sub ConfigureRuntime(
            Optional writeArchitectureReportsOnStartup As Boolean = False,
            Optional writeDeepArchitectureReportsOnStartup As Boolean = False,
            Optional registerDefaultIconCatalogOnStartup As Boolean = True,
            Optional enableDiagnosticsDiskLogging As Boolean = False,
            Optional throwOnSwallowedException As Boolean = False,
            Optional throwOnLifecycleBreakingException As Boolean = False,
            Optional traceRepeatedBoundaryExceptions As Boolean = False,
            Optional failFastOnContractlessControlConstruction As Boolean = False)
        ' The frozen check and the replacement share one lock, so a window registered on another
        ' thread cannot slip in between them.
        SyncLock _runtimeGate
            ThrowIfRuntimeConfigurationFrozenLocked()
            _runtimeOptions = New DRAVOLIOApplicationRuntimeOptions() With {
                .WriteArchitectureReportsOnStartup = writeArchitectureReportsOnStartup,
                .WriteDeepArchitectureReportsOnStartup = writeDeepArchitectureReportsOnStartup,
                .RegisterDefaultIconCatalogOnStartup = registerDefaultIconCatalogOnStartup,
                .EnableDiagnosticsDiskLogging = enableDiagnosticsDiskLogging,
                .ThrowOnSwallowedException = throwOnSwallowedException,
                .ThrowOnLifecycleBreakingException = throwOnLifecycleBreakingException,
                .TraceRepeatedBoundaryExceptions = traceRepeatedBoundaryExceptions,
                .FailFastOnContractlessControlConstruction = failFastOnContractlessControlConstruction
            }
            ApplyRuntimeOptionsSnapshotLocked()
        End SyncLock
    End Sub

    Friend Shared Sub ConfigureRuntime(options As DRAVOLIOApplicationRuntimeOptions)
        SyncLock _runtimeGate
            ThrowIfRuntimeConfigurationFrozenLocked()
            ' A Nothing argument resets every option to its default instead of failing; otherwise
            ' the stored value is options.Clone() rather than the caller's instance.
            _runtimeOptions = If(options Is Nothing, New DRAVOLIOApplicationRuntimeOptions(), options.Clone())
            ApplyRuntimeOptionsSnapshotLocked()
        End SyncLock
    End Sub

    Friend Shared Function GetRuntimeOptionsSnapshot() As DRAVOLIOApplicationRuntimeOptions
        SyncLock _runtimeGate
            ' The Clone is taken under the lock, so callers never receive the stored instance
            ' itself.
            Return _runtimeOptions.Clone()
        End SyncLock
    End Function

    Private Shared Sub ApplyRuntimeOptionsSnapshot()
        SyncLock _runtimeGate
            ApplyRuntimeOptionsSnapshotLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called only after a window is fully registered. Example: two instances each creating one
    ''' window raise the count to 2; disposing one drops it to 1, so configuration stays frozen
    ''' until the other goes.
    ''' </summary>
    Private Shared Sub MarkRuntimeWindowCreated()
        SyncLock _runtimeGate
            _runtimeLiveWindowCount = _runtimeLiveWindowCount + 1
            _runtimeConfigurationFrozenByWindowCreation = _runtimeLiveWindowCount > 0
        End SyncLock
    End Sub

    Private Shared Sub MarkRuntimeWindowDisposed()
        SyncLock _runtimeGate
            ' The guard keeps the count from dropping below zero, and recomputing the flag means
            ' reaching zero unfreezes ConfigureRuntime.
            If _runtimeLiveWindowCount > 0 Then
                _runtimeLiveWindowCount = _runtimeLiveWindowCount - 1
            End If
            _runtimeConfigurationFrozenByWindowCreation = _runtimeLiveWindowCount > 0
        End SyncLock
    End Sub

    ''' <summary>
    ''' The Locked suffix means callers must already hold _runtimeGate; reading the flag outside it
    ''' could race with MarkRuntimeWindowCreated.
    ''' </summary>
    Private Shared Sub ThrowIfRuntimeConfigurationFrozenLocked()
        If _runtimeConfigurationFrozenByWindowCreation Then
            Throw New InvalidOperationException("DRAVOLIOApplication.ConfigureRuntime is process-wide and must be called before creating a DRAVOLIO window. Runtime diagnostics/startup policy is frozen while DRAVOLIO windows are alive to prevent one live host from silently changing another host's SDK behavior.")
        End If
    End Sub

    ''' <summary>
    ''' Expects _runtimeGate to be held, so all three subsystems receive values from the same
    ''' options object.
    ''' </summary>
    Private Shared Sub ApplyRuntimeOptionsSnapshotLocked()
        PrivarexUIRuntimeBootstrapOptions.Configure(
            _runtimeOptions.WriteArchitectureReportsOnStartup,
            _runtimeOptions.WriteDeepArchitectureReportsOnStartup,
            _runtimeOptions.RegisterDefaultIconCatalogOnStartup,
            _runtimeOptions.EnableDiagnosticsDiskLogging)
        DRAVOLIOExceptionSilencer.ConfigureStrictness(
            _runtimeOptions.ThrowOnSwallowedException,
            _runtimeOptions.ThrowOnLifecycleBreakingException,
            _runtimeOptions.TraceRepeatedBoundaryExceptions)
        DRAVOLIOArchitectureRuntime.ConfigureConstructionProbeStrictMode(
            _runtimeOptions.FailFastOnContractlessControlConstruction)
    End Sub

    ''' <summary>
    ''' Theme, Sizing and Output throw ObjectDisposedException after Dispose and otherwise return
    ''' the same instance every time.
    ''' </summary>
    Public ReadOnly Property Theme As DRAVOLIOApplicationTheme
        Get
            ThrowIfDisposed()
            Return _theme
        End Get
    End Property

    Public ReadOnly Property Sizing As DRAVOLIOApplicationSizing
        Get
            ThrowIfDisposed()
            Return _sizing
        End Get
    End Property

    Public ReadOnly Property Output As DRAVOLIOApplicationOutput
        Get
            ThrowIfDisposed()
            Return _output
        End Get
    End Property

    Friend ReadOnly Property OutputGateway As DRAVOLIOApplicationOutputGateway
        Get
            Return _outputGateway
        End Get
    End Property

    Public Function CreateWindow(
        owner As Form,
        Optional dockStyle As DockStyle = DockStyle.Fill,
        Optional autoHookPointerInput As Boolean = True,
        Optional setupImmediately As Boolean = True,
        Optional rebuildCallback As Action = Nothing) As DRAVOLIOApplicationWindow

        ThrowIfDisposed()

        If owner Is Nothing Then
            Throw New ArgumentNullException(NameOf(owner))
        End If

        ' Applied again because ConfigureRuntime may have changed the options since Create while
        ' no window was alive.
        ApplyRuntimeOptionsSnapshot()

        Dim window As DRAVOLIOApplicationWindow = Nothing

        Try
            window = New DRAVOLIOApplicationWindow(
                owner,
                dockStyle,
                autoHookPointerInput,
                rebuildCallback)

            If setupImmediately Then
                window.Setup()
            End If

            ' Subscribed before registration, so no window sits in _windows without the handler
            ' that later removes it.
            AddHandler window.Disposed, AddressOf OnWindowDisposed

            ' Dispose may have run on another thread since the ThrowIfDisposed check at the top;
            ' re-checking under _gate keeps a window out of a list that has already been cleared.
            SyncLock _gate
                If _disposed Then
                    Throw New ObjectDisposedException(NameOf(DRAVOLIOApplication))
                End If

                _windows.Add(window)
            End SyncLock

            ' Counted last, after every step that can throw, so the rollback below never has to
            ' undo the shared count.
            MarkRuntimeWindowCreated()

            Return window
        Catch
            If window IsNot Nothing Then
                Try
                    ' Unsubscribing before window.Dispose keeps OnWindowDisposed from decrementing
                    ' the shared count for a window that was never counted.
                    RemoveHandler window.Disposed, AddressOf OnWindowDisposed

                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex,
                        "DRAVOLIOApplication.CreateWindow.Rollback.RemoveDisposedHandler")
                End Try

                Try
                    window.Dispose()

                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex,
                        "DRAVOLIOApplication.CreateWindow.Rollback.DisposeWindow")
                End Try
            End If

            ' Rethrows the original exception; cleanup failures are swallowed and logged so they
            ' do not replace it.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Creates a private DRAVOLIOApplication for this one window. That instance is disposed when the
    ''' owner closes or is disposed, or when the window itself is disposed.
    ''' </summary>
    Public Shared Function AttachWindow(
        owner As Form,
        Optional dockStyle As DockStyle = DockStyle.Fill,
        Optional autoHookPointerInput As Boolean = True,
        Optional setupImmediately As Boolean = True,
        Optional rebuildCallback As Action = Nothing,
        Optional configure As Action(Of DRAVOLIOApplicationWindow) = Nothing) As DRAVOLIOApplicationWindow

        ' Checked before Create, so a null owner never builds an instance.
        If owner Is Nothing Then
            Throw New ArgumentNullException(NameOf(owner))
        End If

        Dim app As DRAVOLIOApplication = DRAVOLIOApplication.Create()
        Dim window As DRAVOLIOApplicationWindow

        Try
            window = app.CreateWindow(
                owner,
                dockStyle,
                autoHookPointerInput,
                setupImmediately,
                rebuildCallback)

            If configure IsNot Nothing Then
                ' The callback runs after the window is registered, so if it throws, app.Dispose
                ' in the Catch also disposes the window through the instance's list.
                configure(window)
            End If

            ' The handlers subscribed by Attach make this object reachable from the owner form and
            ' the window, and nothing else here holds a reference to it.
            Dim lifetime As New DRAVOLIOAttachWindowLifetime(owner, window, app)
            lifetime.Attach()
            Return window

        Catch ex As Exception
            ' If CreateWindow itself failed, its own rollback already disposed the window, and
            ' only the private instance is left to dispose.
            app.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Ties one private DRAVOLIOApplication to three events; whichever fires first disposes it, and
    ''' the later ones do nothing.
    ''' </summary>
    Private NotInheritable Class DRAVOLIOAttachWindowLifetime
        Private ReadOnly _gate As Object = New Object()
        Private ReadOnly _owner As Form
        Private ReadOnly _window As DRAVOLIOApplicationWindow
        Private _application As DRAVOLIOApplication
        ''' <summary>
        ''' _attached records whether the three handlers are subscribed; _disposed records that the
        ''' instance was handed off for disposal and blocks any later Attach.
        ''' </summary>
        Private _attached As Boolean
        Private _disposed As Boolean

        Public Sub New(owner As Form, window As DRAVOLIOApplicationWindow, application As DRAVOLIOApplication)
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If
            If application Is Nothing Then
                Throw New ArgumentNullException(NameOf(application))
            End If

            _owner = owner
            _window = window
            _application = application
        End Sub

        Public Sub Attach()
            SyncLock _gate
                If _disposed Then
                    Throw New ObjectDisposedException(NameOf(DRAVOLIOAttachWindowLifetime))
                End If
                ' A repeat call returns early, so handlers are never subscribed twice.
                If _attached Then Return

                AddHandler _owner.FormClosed, AddressOf OwnerFormClosed
                AddHandler _owner.Disposed, AddressOf OwnerDisposed
                AddHandler _window.Disposed, AddressOf WindowDisposed
                _attached = True
            End SyncLock
        End Sub

        Private Sub OwnerFormClosed(sender As Object, e As FormClosedEventArgs)
            DisposeApplicationOnce("DRAVOLIOApplication.AttachWindow.OwnerFormClosed")
        End Sub

        Private Sub OwnerDisposed(sender As Object, e As EventArgs)
            DisposeApplicationOnce("DRAVOLIOApplication.AttachWindow.OwnerDisposed")
        End Sub

        Private Sub WindowDisposed(sender As Object, e As EventArgs)
            DisposeApplicationOnce("DRAVOLIOApplication.AttachWindow.WindowDisposed")
        End Sub

        Private Sub DisposeApplicationOnce(diagnosticContext As String)
            Dim applicationToDispose As DRAVOLIOApplication = Nothing

            SyncLock _gate
                ' The flag makes the body run once however many events fire; for example,
                ' FormClosed followed by the owner's Disposed disposes the instance only on
                ' FormClosed.
                If _disposed Then Return
                _disposed = True
                applicationToDispose = _application
                _application = Nothing
                ' Handlers are removed before disposal, so the window's Disposed event, raised
                ' when the instance disposes it, no longer reaches WindowDisposed.
                DetachHandlersLocked()
            End SyncLock

            ' Disposal runs after the lock is released, so window and instance cleanup never
            ' executes while _gate is held.
            If applicationToDispose IsNot Nothing Then
                Try
                    applicationToDispose.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, diagnosticContext)
                End Try
            End If
        End Sub

        Private Sub DetachHandlersLocked()
            If Not _attached Then Return
            ' Cleared before the removals, so a second call does nothing even if one of the
            ' removals below fails.
            _attached = False

            ' Each removal has its own Try, so a failure on one event still lets the other two be
            ' unsubscribed.
            Try
                RemoveHandler _owner.FormClosed, AddressOf OwnerFormClosed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOApplication.AttachWindow.Detach.OwnerFormClosed")
            End Try

            Try
                RemoveHandler _owner.Disposed, AddressOf OwnerDisposed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOApplication.AttachWindow.Detach.OwnerDisposed")
            End Try

            Try
                RemoveHandler _window.Disposed, AddressOf WindowDisposed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOApplication.AttachWindow.Detach.WindowDisposed")
            End Try
        End Sub
    End Class

    Public ReadOnly Property IsDisposed As Boolean
        Get
            ' Reads the flag without _gate and without throwing, so it can still be polled after
            ' Dispose.
            Return _disposed
        End Get
    End Property

    Public ReadOnly Property WindowCount As Integer
        Get
            ' Throws after Dispose instead of reporting 0.
            ThrowIfDisposed()

            Dim count As Integer

            SyncLock _gate
                count = _windows.Count
            End SyncLock

            Return count
        End Get
    End Property

    Friend Function GetWindowsSnapshot() As DRAVOLIOApplicationWindow()
        ThrowIfDisposed()

        SyncLock _gate
            ' Returns a copy made under _gate, so callers can iterate it while windows are added
            ' or removed.
            Return _windows.ToArray()
        End SyncLock
    End Function

    Public Sub Refresh()
        ThrowIfDisposed()

        Dim windows As DRAVOLIOApplicationWindow()

        SyncLock _gate
            ' The copy is taken under the lock and iterated outside it, so a window disposed
            ' during its Refresh can leave _windows through OnWindowDisposed without changing the
            ' collection being enumerated.
            windows = _windows.ToArray()
        End SyncLock

        For Each appWindow In windows
            If appWindow IsNot Nothing Then
                appWindow.Refresh()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on a window's Disposed event, and the handler is removed first, so a repeated event for
    ''' the same window does not decrement the count twice.
    ''' </summary>
    Private Sub OnWindowDisposed(sender As Object, e As EventArgs)
        Dim appWindow As DRAVOLIOApplicationWindow = TryCast(sender, DRAVOLIOApplicationWindow)
        If appWindow IsNot Nothing Then
            RemoveHandler appWindow.Disposed, AddressOf OnWindowDisposed

            SyncLock _gate
                ' After Dispose has cleared _windows, this Remove finds nothing, but the count
                ' below is still lowered because the window was counted when it was created.
                _windows.Remove(appWindow)
            End SyncLock

            ' Example: an instance with two windows raises the shared count to 2; disposing the
            ' instance disposes both, each Disposed event lowers the count, and at 0
            ' ConfigureRuntime works again.
            MarkRuntimeWindowDisposed()
        End If
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(NameOf(DRAVOLIOApplication))
        End If
    End Sub

    ''' <summary>
    ''' The scene host is neither added to _windows nor counted, so it does not freeze runtime
    ''' configuration and Dispose does not dispose it; renderPadding and supersampleScale pass
    ''' through as given and both default to 2.
    ''' </summary>
    Friend Function CreateLayeredSceneHost(
            owner As Form,
            drawScene As DRAVOLIOApplicationLayeredSceneHost.DrawSceneCallback,
            Optional renderPadding As Integer = 2,
            Optional supersampleScale As Integer = 2) As DRAVOLIOApplicationLayeredSceneHost

        ThrowIfDisposed()

        If owner Is Nothing Then
            Throw New ArgumentNullException(NameOf(owner))
        End If

        If drawScene Is Nothing Then
            Throw New ArgumentNullException(NameOf(drawScene))
        End If

        Return New DRAVOLIOApplicationLayeredSceneHost(owner, drawScene, renderPadding, supersampleScale)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Exit Sub
        ' A CreateWindow whose re-check under _gate runs after this line sees the flag and rolls
        ' back its window.
        _disposed = True

        Dim windows As DRAVOLIOApplicationWindow()

        SyncLock _gate
            ' The snapshot and the clear happen together under _gate; the windows are then
            ' disposed outside the lock, where their Disposed events reach OnWindowDisposed and
            ' take _gate again.
            windows = _windows.ToArray()
            _windows.Clear()
        End SyncLock

        For Each appWindow In windows
            ' Each window is disposed in its own Try, so one failure is logged as DiagnosticOnly
            ' and the remaining windows are still disposed.
            Try
                If appWindow IsNot Nothing Then
                    appWindow.Dispose()
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "Dispose")
            End Try
        Next
    End Sub

End Class


End Namespace
