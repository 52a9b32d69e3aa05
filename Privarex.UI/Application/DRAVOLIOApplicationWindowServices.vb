' Groups the UI services for one window around a single root host, builds them all once in the
' constructor and hands them out through read-only accessors. Every accessor first calls
' ThrowIfDisposed, which fails when either this object or the root host has been disposed. The
' file explorer, file picker and tooltip facades receive that same check as a delegate. Dispose
' releases only the objects registered as owned, in reverse order of registration, and leaves the
' root host itself alone.
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Rendering

Namespace Application

	Public NotInheritable Class DRAVOLIOApplicationWindowServices
		Implements IDisposable

		Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

		Private ReadOnly _dialogs As DRAVOLIOApplicationWindowDialogs

		Private ReadOnly _contextMenus As DRAVOLIOApplicationWindowContextMenus

		Private ReadOnly _fileExplorerService As DRAVOLIOFileExplorerService

		Private ReadOnly _filePickerService As DRAVOLIOFilePickerService

		Private ReadOnly _fileExplorer As DRAVOLIOApplicationWindowFileExplorer

		Private ReadOnly _filePicker As DRAVOLIOApplicationWindowFilePicker

		Private ReadOnly _toasts As DRAVOLIOApplicationWindowToasts

		Private ReadOnly _tooltips As DRAVOLIOApplicationWindowTooltips

		Private ReadOnly _progress As DRAVOLIOApplicationWindowProgress

		''' <summary>
		''' Objects this class disposes; the constructor registers only the context menus and toasts
		''' facades.
		''' </summary>
		Private ReadOnly _ownedDisposables As New List(Of IDisposable)

		Private _disposed As Boolean

		''' <summary>
		''' The root host must not be null; every service below is built on it.
		''' </summary>
		Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
			If rootHost Is Nothing Then
				Throw New ArgumentNullException(NameOf(rootHost))
			End If

			_rootHost = rootHost
			_dialogs = New DRAVOLIOApplicationWindowDialogs(_rootHost)
			_contextMenus = New DRAVOLIOApplicationWindowContextMenus(_rootHost)
			_fileExplorerService = New DRAVOLIOFileExplorerService(_rootHost)
			_filePickerService = New DRAVOLIOFilePickerService(_rootHost)
			' The facades get ThrowIfDisposed as a delegate, so they can apply the same disposed
			' check as the accessors here.
			_fileExplorer = New DRAVOLIOApplicationWindowFileExplorer(_fileExplorerService, AddressOf ThrowIfDisposed)
			_filePicker = New DRAVOLIOApplicationWindowFilePicker(_filePickerService, AddressOf ThrowIfDisposed)
			_toasts = New DRAVOLIOApplicationWindowToasts(New DRAVOLIOToastFloatService(_rootHost))
			_tooltips = New DRAVOLIOApplicationWindowTooltips(_rootHost.TooltipsCore, AddressOf ThrowIfDisposed)
			_progress = New DRAVOLIOApplicationWindowProgress(_rootHost)
			' Registration order matters, because Dispose walks the list backwards and so disposes
			' toasts before context menus.
			RegisterOwnedDisposable(_contextMenus)
			RegisterOwnedDisposable(_toasts)
		End Sub

		Public ReadOnly Property IsDisposed As Boolean
			Get
				Return _disposed
			End Get
		End Property

		''' <summary>
		''' Checks this object first and then the root host, so accessors fail once the host is
		''' disposed even if this object's Dispose never ran.
		''' </summary>
		Private Sub ThrowIfDisposed()
			If _disposed Then
				Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindowServices))
			End If

			_rootHost.ThrowIfDisposedCore()
		End Sub

		Public ReadOnly Property Dialogs As DRAVOLIOApplicationWindowDialogs
			Get
				ThrowIfDisposed()
				Return _dialogs
			End Get
		End Property

		Public ReadOnly Property ContextMenus As DRAVOLIOApplicationWindowContextMenus
			Get
				ThrowIfDisposed()
				Return _contextMenus
			End Get
		End Property

		Public ReadOnly Property FileExplorer As DRAVOLIOApplicationWindowFileExplorer
			Get
				ThrowIfDisposed()
				Return _fileExplorer
			End Get
		End Property

		Public ReadOnly Property FilePicker As DRAVOLIOApplicationWindowFilePicker
			Get
				ThrowIfDisposed()
				Return _filePicker
			End Get
		End Property

		Public ReadOnly Property Toasts As DRAVOLIOApplicationWindowToasts
			Get
				ThrowIfDisposed()
				Return _toasts
			End Get
		End Property

		Public ReadOnly Property Tooltips As DRAVOLIOApplicationWindowTooltips
			Get
				ThrowIfDisposed()
				Return _tooltips
			End Get
		End Property

		Public ReadOnly Property Progress As DRAVOLIOApplicationWindowProgress
			Get
				ThrowIfDisposed()
				Return _progress
			End Get
		End Property

		''' <summary>
		''' Obsolete with the error flag set, so code that reads this property fails to compile; it
		''' returns the service that the FileExplorer facade wraps.
		''' </summary>
		<Obsolete("AdvancedFileExplorer is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FileExplorer for new SDK code.", True)>
		Friend ReadOnly Property AdvancedFileExplorer As DRAVOLIOFileExplorerService
			Get
				ThrowIfDisposed()
				Return _fileExplorerService
			End Get
		End Property

		<Obsolete("AdvancedFilePicker is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FilePicker for new SDK code.", True)>
		Friend ReadOnly Property AdvancedFilePicker As DRAVOLIOFilePickerService
			Get
				ThrowIfDisposed()
				Return _filePickerService
			End Get
		End Property

		<Obsolete("AdvancedFloatRuntime is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services/Shell typed facades for new SDK code.", True)>
		Friend ReadOnly Property AdvancedFloatRuntime As FloatRuntime.DRAVOLIOFloatRuntime
			Get
				ThrowIfDisposed()
				' Read from the root host on each call rather than from a stored field.
				Return _rootHost.FloatRuntimeCore
			End Get
		End Property

		Private Sub RegisterOwnedDisposable(value As IDisposable)
			If value IsNot Nothing Then
				_ownedDisposables.Add(value)
			End If
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If _disposed Then
				Return
			End If

			' Set before anything is disposed, so the accessors throw from here on and a second
			' Dispose call returns at once.
			_disposed = True
			' Each disposal has its own Try, so a failing object is reported as diagnostic-only
			' and the remaining ones are still disposed.
			For disposableIndex As Integer = _ownedDisposables.Count - 1 To 0 Step -1
				Try
					_ownedDisposables(disposableIndex).Dispose()
				Catch ex As Exception
					DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(Dispose))
				End Try
			Next

			_ownedDisposables.Clear()
		End Sub
	End Class
End Namespace
