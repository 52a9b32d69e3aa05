' Turns a right-button press and release over a registered region into a popup menu anchored at
' the point of the press. The constructor subscribes to the input coordinator's pointer and focus
' events. A right press that lands inside a scope arms a pending open and stores the press
' position. The matching right release then shows that scope's menu through the popup service,
' while a pointer leave or a loss of host focus disarms it. Hit-testing divides client pixels by
' the context DPI before asking the scope collection. Commands picked from the menu are trimmed
' and raised through CommandInvoked, and Dispose detaches the handlers, closes the menu and
' empties the scopes.
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.General
Imports Privarex.UI.Host
Imports Privarex.UI.Theming

Namespace Components.ContextMenu

    ''' <summary>
    ''' Premium host-level context menu coordinator.
    ''' Manages multiple region-scoped menu definitions with deterministic routing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOContextMenuCoordinator
        Implements IDisposable

        ''' <summary>
        ''' Fallback owner key, used when the caller passes null, an empty string or only
        ''' whitespace; the chosen key is also handed to the popup service.
        ''' </summary>
        Private Const DefaultContextMenuOwnerKey As String = "DRAVOLIO.ContextMenu.Coordinator"

        Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator
        Private ReadOnly _runtime As DRAVOLIOFloatRuntime
        Private ReadOnly _getContext As Func(Of DRAVOLIOThemeContext)
        Private ReadOnly _getViewportBoundsPx As Func(Of SKRect)
        Private ReadOnly _menuService As DropDownMenuPopupService
        Private ReadOnly _invalidate As Action
        Private ReadOnly _ownerKey As String
        Private ReadOnly _scopes As New DRAVOLIOContextMenuScopeCollection()

        ''' <summary>
        ''' Set only by a right press inside a scope and consumed by the next right release;
        ''' _pendingX and _pendingY keep the press position in client pixels, so the menu opens
        ''' where the button went down, not where it came up.
        ''' </summary>
        Private _pendingOpen As Boolean
        Private _pendingX As Single
        Private _pendingY As Single
        Private _disposed As Boolean

        Friend Event CommandInvoked As EventHandler(Of DRAVOLIOContextMenuCommandEventArgs)

        Friend Sub New(input As DRAVOLIOSkiaRootInputCoordinator,
                       runtime As DRAVOLIOFloatRuntime,
                       getContext As Func(Of DRAVOLIOThemeContext),
                       getViewportBoundsPx As Func(Of SKRect),
                       Optional invalidate As Action = Nothing,
                       Optional ownerKey As String = Nothing)

            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            If getContext Is Nothing Then Throw New ArgumentNullException(NameOf(getContext))
            If getViewportBoundsPx Is Nothing Then Throw New ArgumentNullException(NameOf(getViewportBoundsPx))

            _input = input
            _runtime = runtime
            _getContext = getContext
            _getViewportBoundsPx = getViewportBoundsPx
            ' A do-nothing delegate stands in for a missing callback, so RequestInvalidate can
            ' always invoke _invalidate without a null check.
            _invalidate = If(invalidate, Sub()
                                         End Sub)
            _ownerKey = NormalizeOwnerKey(ownerKey)
            ' The popup service gets the same runtime, context provider and viewport provider,
            ' plus the normalized owner key, so the menu is placed and themed from the same
            ' sources this class uses.
            _menuService = New DropDownMenuPopupService(runtime, getContext, getViewportBoundsPx, _ownerKey, "DRAVOLIO.ContextMenu")

            ' These four subscriptions are the only way input reaches this class; Dispose removes
            ' exactly these four.
            AddHandler _input.PointerDown, AddressOf OnPointerDown
            AddHandler _input.PointerUp, AddressOf OnPointerUp
            AddHandler _input.PointerLeft, AddressOf OnPointerLeft
            AddHandler _input.HostFocusLost, AddressOf OnHostFocusLost
        End Sub

        ''' <summary>
        ''' Returns the live collection itself, so scopes added through it do not pass the disposed
        ''' check that AddScope performs.
        ''' </summary>
        Friend ReadOnly Property Scopes As DRAVOLIOContextMenuScopeCollection
            Get
                Return _scopes
            End Get
        End Property

        ''' <summary>
        ''' Fluent registration; after disposal the call is ignored and still returns Me, and the
        ''' collection throws ArgumentNullException when buildMenu is Nothing; the region is in
        ''' logical units, i.e. client pixels divided by DPI.
        ''' </summary>
        Friend Function AddScope(key As String,
                                 regionLogical As SKRect,
                                 buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOContextMenuCoordinator
            If _disposed Then Return Me
            _scopes.Add(key, regionLogical, buildMenu)
            Return Me
        End Function

        ''' <summary>
        ''' Only the key, region and builder are copied into a new scope, so later WithRegion or
        ''' WithMenu calls on the passed object leave the registered entry unchanged; a Nothing
        ''' scope is ignored, but a scope with no builder still throws.
        ''' </summary>
        Friend Function AddScope(scope As DRAVOLIOContextMenuScope) As DRAVOLIOContextMenuCoordinator
            If _disposed Then Return Me
            If scope Is Nothing Then Return Me
            _scopes.Add(scope.Key, scope.RegionLogical, scope.BuildMenu)
            Return Me
        End Function

        Friend Function ClearScopes() As DRAVOLIOContextMenuCoordinator
            If _disposed Then Return Me
            _scopes.Clear()
            Return Me
        End Function

        Friend Function OnCommandInvoked(handler As EventHandler(Of DRAVOLIOContextMenuCommandEventArgs)) As DRAVOLIOContextMenuCoordinator
            If _disposed Then Return Me
            If handler IsNot Nothing Then
                AddHandler CommandInvoked, handler
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Wraps a two-argument callback in an event handler that passes this coordinator and the
        ''' already trimmed command id; event args that are Nothing are skipped.
        ''' </summary>
        Friend Function OnCommandInvoked(action As Action(Of DRAVOLIOContextMenuCoordinator, String)) As DRAVOLIOContextMenuCoordinator
            If _disposed Then Return Me
            If action Is Nothing Then Return Me
            AddHandler CommandInvoked, Sub(sender, e)
                                           If e Is Nothing Then Return
                                           action(Me, e.CommandId)
                                       End Sub
            Return Me
        End Function

        Friend Function CloseMenu() As DRAVOLIOContextMenuCoordinator
            Close()
            Return Me
        End Function

        ''' <summary>
        ''' A failure while closing is handed to the silencer instead of propagating, and a redraw
        ''' is still requested afterwards.
        ''' </summary>
        Friend Sub Close()
            If _disposed Then Return
            Try
                _menuService.Close()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(Close))
            End Try
            RequestInvalidate()
        End Sub

        Private Sub OnPointerDown(clientX As Single, clientY As Single, button As MouseButtons)
            If _disposed Then Return
            ' Any press clears the pending state first, so a left press between a right press and
            ' its release cancels the open.
            _pendingOpen = False
            If button <> MouseButtons.Right Then Return

            Dim scope As DRAVOLIOContextMenuScope = Nothing
            If TryResolveScope(clientX, clientY, scope) Then
                _pendingOpen = True
                _pendingX = clientX
                _pendingY = clientY
            End If
        End Sub

        Private Sub OnPointerUp(clientX As Single, clientY As Single, button As MouseButtons)
            If _disposed Then Return
            If button <> MouseButtons.Right OrElse Not _pendingOpen Then Return
            ' The flag is cleared before ShowAt, so a failing or re-entrant show cannot leave an
            ' open armed; the release coordinates are not used.
            _pendingOpen = False
            ShowAt(_pendingX, _pendingY)
        End Sub

        Private Sub OnPointerLeft()
            If _disposed Then Return
            _pendingOpen = False
        End Sub

        Private Sub OnHostFocusLost()
            If _disposed Then Return
            _pendingOpen = False
            ' Losing focus both cancels a pending open and closes a menu that is already showing.
            Close()
        End Sub

        Private Sub ShowAt(clientX As Single, clientY As Single)
            If _disposed Then Return

            Dim scope As DRAVOLIOContextMenuScope = Nothing
            ' The scope is resolved again at release time, so if scopes were cleared or changed
            ' since the press, nothing opens.
            If Not TryResolveScope(clientX, clientY, scope) Then Return
            If scope Is Nothing OrElse scope.BuildMenu Is Nothing Then Return

            Dim context As DRAVOLIOThemeContext = SafeGetContext()
            If context Is Nothing Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(context.Dpi)
            Dim anchorX As Single = clientX
            Dim anchorY As Single = clientY
            ' Example: a DPI value of 1.5 gives Max(2, 3) = 3, so the anchor is a 3-pixel square
            ' whose top-left corner is the press point; at 0.5 the 2-pixel floor applies.
            Dim anchorLength As Single = Math.Max(2.0F, 2.0F * dpi)
            Dim anchor As New SKRect(
                anchorX,
                anchorY,
                anchorX + anchorLength,
                anchorY + anchorLength
            )

            ' A menu that is already open is closed before the new one is shown.
            If _menuService.IsOpen Then _menuService.Close()
            ' The item a user picks comes back through ExecuteCommand.
            _menuService.Show(anchor, scope.BuildMenu, AddressOf ExecuteCommand, Nothing)
            RequestInvalidate()
        End Sub

        Private Function TryResolveScope(clientX As Single, clientY As Single, ByRef scope As DRAVOLIOContextMenuScope) As Boolean
            scope = Nothing
            If _disposed Then Return False
            ' With no scopes registered, the theme context is never requested.
            If _scopes.Count <= 0 Then Return False

            Dim context As DRAVOLIOThemeContext = SafeGetContext()
            ' Falls back to 1 when no context is available, so client pixels are used as logical
            ' units; example: client (300, 150) at DPI 1.5 resolves at logical (200, 100).
            Dim dpi As Single = 1.0F
            If context IsNot Nothing Then dpi = PixelSnap.SafeDpi(context.Dpi)

            Dim point As New SKPoint(clientX / dpi, clientY / dpi)
            Return _scopes.TryResolve(point, scope)
        End Function

        Private Sub ExecuteCommand(commandId As String)
            If _disposed Then Return
            ' Null or blank ids are dropped and the rest trimmed, so " copy " is raised as "copy";
            ' subscribers run before the redraw request.
            Dim normalized As String = (If(commandId, String.Empty)).Trim()
            If normalized.Length = 0 Then Return

            RaiseEvent CommandInvoked(Me, New DRAVOLIOContextMenuCommandEventArgs(normalized))
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' A throwing provider yields Nothing, which ShowAt treats as no menu and TryResolveScope
        ''' treats as DPI 1.
        ''' </summary>
        Private Function SafeGetContext() As DRAVOLIOThemeContext
            Try
                Return _getContext.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(SafeGetContext))
                Return Nothing
            End Try
        End Function

        Private Sub RequestInvalidate()
            Try
                _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(RequestInvalidate))
            End Try
        End Sub

        ''' <summary>
        ''' Example: "  main " becomes "main", while Nothing or "   " becomes
        ''' DefaultContextMenuOwnerKey.
        ''' </summary>
        Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
            Dim normalized As String = (If(ownerKey, String.Empty)).Trim()
            If normalized.Length = 0 Then
                Return DefaultContextMenuOwnerKey
            End If
            Return normalized
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before cleanup so that handlers firing during teardown return early;
            ' each step has its own Try so one failure does not skip the rest.
            _disposed = True

            Try
                RemoveHandler _input.PointerDown, AddressOf OnPointerDown
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _input.PointerUp, AddressOf OnPointerUp
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _input.PointerLeft, AddressOf OnPointerLeft
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _input.HostFocusLost, AddressOf OnHostFocusLost
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                _menuService.Close()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            _pendingOpen = False
            _scopes.Clear()
        End Sub

    End Class

End Namespace
