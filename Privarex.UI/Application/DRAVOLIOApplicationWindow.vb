' Builds a Skia root host on an owner Form and wraps it in facade objects that application code
' reaches through properties. Most public members call ThrowIfDisposed first. Some Friend members
' skip that check, or return False instead, so internal code can still reach them after disposal.
' The window's lifetime follows the owner form: FormClosed or Disposed on the form triggers
' Dispose. Dispose unhooks those handlers, disposes the resource-owning facades and then the root
' host, and finally raises Disposed. If any construction step throws, the constructor removes the
' form handlers and disposes the root host before rethrowing.
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports System
Imports System.Windows.Forms

Namespace Application
''' <summary>
''' Top-level DRAVOLIO application instance.
''' Equivalent in role to a desktop application window entry.
''' 顶层 DRAVOLIO 应用实例。
''' 职责上对应桌面长期应用窗口入口。
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationWindow
    Implements IDisposable

    ''' <summary>
    ''' Shared by every facade that takes it. It is created first in the constructor and disposed
    ''' last in Dispose.
    ''' </summary>
    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    Private ReadOnly _services As DRAVOLIOApplicationWindowServices
    Private ReadOnly _shell As DRAVOLIOApplicationWindowShell
    Private ReadOnly _geometry As DRAVOLIOApplicationWindowGeometry
    Private ReadOnly _rendering As DRAVOLIOApplicationWindowRendering
    Private ReadOnly _controls As DRAVOLIOApplicationWindowControls
    Private ReadOnly _pages As DRAVOLIOApplicationPageHost
    Private ReadOnly _input As DRAVOLIOApplicationWindowInput
    Private ReadOnly _theme As DRAVOLIOApplicationWindowTheme
    Private ReadOnly _sizing As DRAVOLIOApplicationWindowSizing
    Private ReadOnly _settings As DRAVOLIOApplicationWindowSettings
    Private ReadOnly _presentation As DRAVOLIOApplicationWindowPresentation
    Private ReadOnly _chrome As DRAVOLIOApplicationWindowChrome
    ''' <summary>
    ''' Set at the start of Dispose and never cleared. It is also read inside UI-thread delegates to
    ''' drop work queued before disposal.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Raised once, at the end of Dispose, after the facades and the root host have been disposed.
    ''' </summary>
    Public Event Disposed As EventHandler

    ''' <summary>
    ''' The order matters. The root host comes first because most facades take it. The shell is
    ''' built before the controls, which receive it. Pages and settings receive this window itself.
    ''' Input receives ThrowIfDisposed as a callback. The form handlers are attached last, so a
    ''' failure earlier leaves nothing hooked.
    ''' </summary>
    Friend Sub New(owner As Form, dockStyle As DockStyle, autoHookPointerInput As Boolean, rebuildCallback As Action)
        If owner Is Nothing Then
            Throw New ArgumentNullException(NameOf(owner))
        End If

        Try
            _rootHost = New DRAVOLIOSkiaRootHost(owner, dockStyle, autoHookPointerInput, rebuildCallback)
            _services = New DRAVOLIOApplicationWindowServices(_rootHost)
            _shell = New DRAVOLIOApplicationWindowShell(_rootHost)
            _geometry = New DRAVOLIOApplicationWindowGeometry(_rootHost)
            _rendering = New DRAVOLIOApplicationWindowRendering(_rootHost)
            _controls = New DRAVOLIOApplicationWindowControls(_rootHost, _shell)
            _pages = New DRAVOLIOApplicationPageHost(Me)
            _input = New DRAVOLIOApplicationWindowInput(_rootHost, _rootHost.InputCore, AddressOf ThrowIfDisposed)
            _theme = New DRAVOLIOApplicationWindowTheme(_rootHost)
            _sizing = New DRAVOLIOApplicationWindowSizing(_rootHost)
            _settings = New DRAVOLIOApplicationWindowSettings(Me)
            _presentation = New DRAVOLIOApplicationWindowPresentation(owner, _rootHost)
            _chrome = New DRAVOLIOApplicationWindowChrome(owner)

            AddHandler owner.FormClosed, AddressOf OwnerForm_FormClosed
            AddHandler owner.Disposed, AddressOf OwnerForm_Disposed
        Catch ex As Exception
            Try
                RemoveHandler owner.FormClosed, AddressOf OwnerForm_FormClosed
            Catch rollbackEx As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(rollbackEx, "DRAVOLIOApplicationWindow.Ctor.Rollback.FormClosed")
            End Try
            Try
                RemoveHandler owner.Disposed, AddressOf OwnerForm_Disposed
            Catch rollbackEx As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(rollbackEx, "DRAVOLIOApplicationWindow.Ctor.Rollback.FormDisposed")
            End Try
            Try
                If _rootHost IsNot Nothing Then
                    _rootHost.Dispose()
                End If
            Catch rollbackEx As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(rollbackEx, "DRAVOLIOApplicationWindow.Ctor.Rollback.RootHost")
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Obsolete with error set to True, so any code that references this property fails to compile.
    ''' It returns the root host without a disposal check.
    ''' </summary>
    <Obsolete("AdvancedRootHost is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow typed facades (Services/Shell/Controls/Theme/Input/Geometry) for new SDK code.", True)>
    Friend ReadOnly Property AdvancedRootHost As DRAVOLIOSkiaRootHost
        Get
            Return _rootHost
        End Get
    End Property

    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return _disposed
        End Get
    End Property

    Friend ReadOnly Property OwnerForm As Form
        Get
            ThrowIfDisposed()
            Return _rootHost.OwnerForm
        End Get
    End Property

    Public ReadOnly Property Services As DRAVOLIOApplicationWindowServices
        Get
            ThrowIfDisposed()
            Return _services
        End Get
    End Property

    Public ReadOnly Property Shell As DRAVOLIOApplicationWindowShell
        Get
            ThrowIfDisposed()
            Return _shell
        End Get
    End Property

    Public ReadOnly Property Geometry As DRAVOLIOApplicationWindowGeometry
        Get
            ThrowIfDisposed()
            Return _geometry
        End Get
    End Property

    ''' <summary>
    ''' Has no disposal check, unlike the public facades, so it stays reachable during and after
    ''' teardown.
    ''' </summary>
    Friend ReadOnly Property Rendering As DRAVOLIOApplicationWindowRendering
        Get
            Return _rendering
        End Get
    End Property

    Public ReadOnly Property Controls As DRAVOLIOApplicationWindowControls
        Get
            ThrowIfDisposed()
            Return _controls
        End Get
    End Property

    ''' <summary>
    ''' Returns the same controls facade as Controls, but without throwing after disposal.
    ''' </summary>
    Friend ReadOnly Property ControlsCoreForDispose As DRAVOLIOApplicationWindowControls
        Get
            Return _controls
        End Get
    End Property

    Public ReadOnly Property Pages As DRAVOLIOApplicationPageHost
        Get
            ThrowIfDisposed()
            Return _pages
        End Get
    End Property

    Public ReadOnly Property Input As DRAVOLIOApplicationWindowInput
        Get
            ThrowIfDisposed()
            Return _input
        End Get
    End Property

    Public ReadOnly Property Theme As DRAVOLIOApplicationWindowTheme
        Get
            ThrowIfDisposed()
            Return _theme
        End Get
    End Property

    Public ReadOnly Property Sizing As DRAVOLIOApplicationWindowSizing
        Get
            ThrowIfDisposed()
            Return _sizing
        End Get
    End Property

    Friend ReadOnly Property Settings As DRAVOLIOApplicationWindowSettings
        Get
            ThrowIfDisposed()
            Return _settings
        End Get
    End Property

    Public ReadOnly Property Chrome As DRAVOLIOApplicationWindowChrome
        Get
            ThrowIfDisposed()
            Return _chrome
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the root host's surface material key directly; no validation is done here.
    ''' </summary>
    Public Property SurfaceMaterial As String
        Get
            ThrowIfDisposed()
            Return _rootHost.ApplicationSurfaceMaterialKeyCore
        End Get
        Set(value As String)
            ThrowIfDisposed()
            _rootHost.ApplicationSurfaceMaterialKeyCore = value
        End Set
    End Property

    ''' <summary>
    ''' Fluent form of the SurfaceMaterial setter; it returns this window for chaining.
    ''' </summary>
    Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationWindow
        SurfaceMaterial = materialKey
        Return Me
    End Function

    Public ReadOnly Property Presentation As DRAVOLIOApplicationWindowPresentation
        Get
            ThrowIfDisposed()
            Return _presentation
        End Get
    End Property

    Friend ReadOnly Property Layout As DRAVOLIOHostLayoutFacade
        Get
            ThrowIfDisposed()
            Return _rootHost.Layout
        End Get
    End Property

    Friend ReadOnly Property Page As DRAVOLIOHostPageFacade
        Get
            ThrowIfDisposed()
            Return _rootHost.Page
        End Get
    End Property

    Friend ReadOnly Property Screen As DRAVOLIOHostScreenFacade
        Get
            ThrowIfDisposed()
            Return _rootHost.Screen
        End Get
    End Property

    Public ReadOnly Property SurfaceSizePx As SkiaSharp.SKSizeI
        Get
            ThrowIfDisposed()
            Return _geometry.SurfaceSizePx
        End Get
    End Property

    Public ReadOnly Property Dpi As Single
        Get
            ThrowIfDisposed()
            Return _geometry.Dpi
        End Get
    End Property

    Public Sub Setup()
        ThrowIfDisposed()
        _rootHost.Setup()
    End Sub

    ''' <summary>
    ''' Hands the layout to the root host's composition and returns its result.
    ''' </summary>
    Friend Function SetContent(layout As IMASLayoutNode) As Boolean
        ThrowIfDisposed()
        Return _rootHost.Composition.SetLayout(layout)
    End Function

    ''' <summary>
    ''' The factory is passed on, with applyImmediately defaulting to True.
    ''' </summary>
    Friend Function SetContentFactory(factory As Func(Of IMASLayoutNode), Optional applyImmediately As Boolean = True) As Boolean
        ThrowIfDisposed()
        Return _rootHost.Composition.SetLayoutFactory(factory, applyImmediately)
    End Function

    ''' <summary>
    ''' Returns False after disposal instead of throwing; the same holds for ClearContent.
    ''' </summary>
    Friend Function RebuildContent() As Boolean
        If _disposed Then Return False
        Return _rootHost.Composition.RebuildCurrent()
    End Function

    Friend Function ClearContent() As Boolean
        If _disposed Then Return False
        Return _rootHost.Composition.Clear()
    End Function

    ''' <summary>
    ''' Throws on the calling thread if the window is already disposed. The queued delegate checks
    ''' again because disposal may happen before it runs. It requests an invalidate, whereas
    ''' RefreshNow invalidates immediately through a blocking invoke.
    ''' </summary>
    Public Sub Refresh()
        ThrowIfDisposed()
        _rootHost.PostToUiThreadCore(
            Sub()
                If _disposed Then Return
                _rootHost.RequestInvalidate()
            End Sub,
            "DRAVOLIOApplicationWindow.Refresh")
    End Sub

    ''' <summary>
    ''' Same disposal checks as Refresh, but dispatched with InvokeOnUiThreadCore and InvalidateNow.
    ''' The Boolean the invoke returns is ignored.
    ''' </summary>
    Public Sub RefreshNow()
        ThrowIfDisposed()
        _rootHost.InvokeOnUiThreadCore(
            Sub()
                If _disposed Then Return
                _rootHost.InvalidateNow()
            End Sub,
            "DRAVOLIOApplicationWindow.RefreshNow")
    End Sub

    ''' <summary>
    ''' A null action returns False before the disposal check, so it never throws. Otherwise the
    ''' invoke's result is returned, and the action is skipped if disposal happened before it ran on
    ''' the UI thread.
    ''' </summary>
    Friend Function InvokeOnUiThreadForInternalGateway(action As Action, diagnosticName As String) As Boolean
        If action Is Nothing Then
            Return False
        End If
        ThrowIfDisposed()
        Return _rootHost.InvokeOnUiThreadCore(
            Sub()
                If _disposed Then Return
                action()
            End Sub,
            diagnosticName)
    End Function

    ''' <summary>
    ''' Both form handlers call Dispose. Dispose's early return makes the second form event a no-op.
    ''' </summary>
    Private Sub OwnerForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        Dispose()
    End Sub

    Private Sub OwnerForm_Disposed(sender As Object, e As EventArgs)
        Dispose()
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindow))
        End If
    End Sub

    ''' <summary>
    ''' The flag is set before any teardown, so nested or repeated calls return at once and the
    ''' checked properties throw from this point on. The form events are unhooked first so they
    ''' cannot call back in. Then pages, presentation, chrome, rendering, services and settings are
    ''' disposed, and the root host last. Each step is isolated so one failing dispose does not skip
    ''' the later ones. Failures are swallowed as diagnostic-only with no boundary name.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try
            ' Handlers are removed through the root host's OwnerForm, the same form the
            ' constructor hooked.
            If _rootHost IsNot Nothing AndAlso _rootHost.OwnerForm IsNot Nothing Then
                RemoveHandler _rootHost.OwnerForm.FormClosed, AddressOf OwnerForm_FormClosed
                RemoveHandler _rootHost.OwnerForm.Disposed, AddressOf OwnerForm_Disposed
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        Try
            If _pages IsNot Nothing Then
                _pages.Dispose()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        Try
            If _presentation IsNot Nothing Then
                _presentation.Dispose()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        Try
            If _chrome IsNot Nothing Then
                _chrome.Dispose()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        Try
            If _rendering IsNot Nothing Then
                _rendering.Dispose()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        Try
            If _services IsNot Nothing Then
                _services.Dispose()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        Try
            If _settings IsNot Nothing Then
                _settings.Dispose()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        Try
            ' Disposed last because the facades above are built on it.
            If _rootHost IsNot Nothing Then
                _rootHost.Dispose()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        ' Raised outside any Try, so an exception from a handler reaches whoever called Dispose,
        ' including the form events.
        RaiseEvent Disposed(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
