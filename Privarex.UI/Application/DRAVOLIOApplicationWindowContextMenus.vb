' Wraps one context-menu coordinator core, built from the root host with a fixed owner key and the
' host's RequestInvalidate as its callback, behind a small fluent API. Register and the command
' subscriptions return the same instance so calls can be chained. Clear and Close pass straight to
' the core. Every member except Dispose first checks the disposed flag. Dispose sets that flag
' once and then disposes the core.
Imports Privarex.UI.Components.ContextMenu
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Controls
Imports Privarex.UI.Host
Imports SkiaSharp

Namespace Application
	''' <summary>
	''' Root-owned ContextMenu fасаде. Наружу отдает только exclusive scope API и command event.
	''' Внутри маршрутизация делегируется общему coordinator/core.
	''' </summary>
	Public NotInheritable Class DRAVOLIOApplicationWindowContextMenus
		Implements IDisposable

		Private Const DefaultOwnerKey As String = "DRAVOLIO.Application.ContextMenus"

		Private ReadOnly _coordinator As DRAVOLIOContextMenuCoordinator
		Private _disposed As Boolean

		Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
			If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
			' The host's RequestInvalidate is handed to the core as a callback, so the core can
			' ask the root host to redraw.
			_coordinator = DRAVOLIOContextMenuService.CreateCore(rootHost, AddressOf rootHost.RequestInvalidate, DefaultOwnerKey)
		End Sub

		''' <summary>
		''' Регистрирует root-space exclusive context-menu scope.
		''' </summary>
		Public Function Register(key As String, regionLogical As SKRect, buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOApplicationWindowContextMenus
			ThrowIfDisposed()
			If buildMenu Is Nothing Then Throw New ArgumentNullException(NameOf(buildMenu))

			' Keys are normalized before they reach the core, so a Nothing, empty or whitespace
			' key never reaches AddScope as is.
			_coordinator.AddScope(NormalizeKey(key), regionLogical, buildMenu)
			Return Me
		End Function

		''' <summary>
		''' Подписывается на выбор команд из root-owned ContextMenu.
		''' </summary>
		Public Function OnCommand(handler As Action(Of String)) As DRAVOLIOApplicationWindowContextMenus
			ThrowIfDisposed()
			If handler Is Nothing Then Return Me

			' The lambda drops the sender and forwards only the command id. Each call adds another
			' subscription, and this class offers no way to remove one.
			_coordinator.OnCommandInvoked(Sub(sender As DRAVOLIOContextMenuCoordinator, commandId As String) handler(commandId))
			Return Me
		End Function

		Friend Function OnCommandInvoked(handler As EventHandler(Of DRAVOLIOContextMenuCommandEventArgs)) As DRAVOLIOApplicationWindowContextMenus
			ThrowIfDisposed()
			If handler Is Nothing Then Return Me

			_coordinator.OnCommandInvoked(handler)
			Return Me
		End Function

		''' <summary>
		''' Удаляет все exclusive scopes и закрывает активное меню.
		''' </summary>
		Public Sub Clear()
			ThrowIfDisposed()
			_coordinator.ClearScopes()
		End Sub

		''' <summary>
		''' Закрывает активное root-owned ContextMenu.
		''' </summary>
		Public Sub Close()
			ThrowIfDisposed()
			_coordinator.Close()
		End Sub

		Friend ReadOnly Property CoordinatorCore As DRAVOLIOContextMenuCoordinator
			Get
				ThrowIfDisposed()
				Return _coordinator
			End Get
		End Property

		''' <summary>
		''' For example, " Edit " becomes "Edit", and both Nothing and "   " become
		''' "ContextMenuScope", so all blank keys share that one key.
		''' </summary>
		Private Shared Function NormalizeKey(key As String) As String
			Dim value = If(key, String.Empty).Trim()
			If value.Length = 0 Then Return "ContextMenuScope"
			Return value
		End Function

		Private Sub ThrowIfDisposed()
			If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindowContextMenus))
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If _disposed Then Return
			' The flag is set before the core is disposed, so a second Dispose returns at once,
			' and later calls throw even if the core's Dispose fails.
			_disposed = True

			Try
				_coordinator.Dispose()
			Catch ex As Exception
				' A failure in the core's Dispose is swallowed as diagnostic-only, so Dispose
				' itself never throws.
				Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
			End Try
		End Sub

	End Class
End Namespace
