Imports System
Imports System.Collections.Generic
Imports Privarex.UI.Theming

Namespace Application
    ''' <summary>
    ''' Arguments for theme-change events re-surfaced by DRAVOLIO Application so theme-unaware
    ''' callers can observe changes without importing the theming namespace.
    ''' Instances are created by DRAVOLIO adapter code when the underlying theme manager changes
    ''' the active theme; they are snapshots rather than live manager objects.
    ''' </summary>
    Public NotInheritable Class PrivarexUIChangedEventArgs
        Inherits EventArgs

        Friend Sub New(oldTheme As Privarex.UI.Theming.IMASAppTheme,
                       newTheme As Privarex.UI.Theming.IMASAppTheme)
            _OldTheme = oldTheme
            _NewTheme = newTheme
        End Sub

        ''' <summary>Theme active before the change, or Nothing when there was no previous theme.</summary>
        Public ReadOnly Property OldTheme As Privarex.UI.Theming.IMASAppTheme

        ''' <summary>Theme active after the change.</summary>
        Public ReadOnly Property NewTheme As Privarex.UI.Theming.IMASAppTheme
    End Class

    ''' <summary>
    ''' Application-scoped public API for theme management. It intentionally talks to the
    ''' theming layer only through <see cref="Privarex.UI.Theming.IMASAppTheme" />, keeping
    ''' concrete <see cref="Privarex.UI.Theming.ThemeBase" /> implementations out of the
    ''' Application surface. Concrete Library themes can be registered without exposing
    ''' theming internals through DRAVOLIOApplication. Consumer-owned themes should be exposed
    ''' through a consumer-owned bootstrap.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationTheme
        ''' <summary>
        ''' One shared lock guards all three adapter maps. The maps are Shared, so subscriptions
        ''' made through any instance land in the same place.
        ''' </summary>
        Private Shared ReadOnly _syncRoot As New Object()
        ''' <summary>
        ''' Maps each caller's delegate to the wrapper actually registered with ThemeManager.
        ''' RemoveHandler needs this lookup, because ThemeManager only ever sees the wrapper.
        ''' Removing the caller's delegate directly would match nothing there and leave the wrapper
        ''' subscribed.
        ''' </summary>
        Private Shared ReadOnly _currentChangedAdapters As New Dictionary(Of Action(Of Privarex.UI.Theming.IMASAppTheme), Action(Of Privarex.UI.Theming.IMASAppTheme))()
        ''' <summary>
        ''' The wrapper stored here also converts ThemeManager's event arguments into
        ''' PrivarexUIChangedEventArgs, so callers never handle theming-layer argument types.
        ''' </summary>
        Private Shared ReadOnly _currentThemeChangedAdapters As New Dictionary(Of EventHandler(Of PrivarexUIChangedEventArgs), EventHandler(Of Privarex.UI.Theming.ThemeManager.CurrentThemeChangedEventArgs))()
        Private Shared ReadOnly _themeRegisteredAdapters As New Dictionary(Of Action(Of Privarex.UI.Theming.IMASAppTheme), Action(Of Privarex.UI.Theming.IMASAppTheme))()

        Friend Sub New()
        End Sub

        ''' <summary>Raised when the active theme changes.</summary>
        Public Custom Event CurrentChanged As Action(Of Privarex.UI.Theming.IMASAppTheme)
            AddHandler(value As Action(Of Privarex.UI.Theming.IMASAppTheme))
                If value Is Nothing Then
                    Return
                End If
                SyncLock _syncRoot
                    ' A duplicate subscription is ignored. Adding the same delegate twice gives a
                    ' single notification, and a single RemoveHandler then fully unsubscribes it.
                    ' Keys compare by delegate equality, so two separately created lambdas count
                    ' as different subscribers.
                    If _currentChangedAdapters.ContainsKey(value) Then
                        Return
                    End If
                    Dim adapter As New Action(Of Privarex.UI.Theming.IMASAppTheme)(
                        Sub(newTheme)
                            value.Invoke(newTheme)
                        End Sub)
                    ' The map entry and the ThemeManager registration are made under the same
                    ' lock. Add and remove therefore cannot interleave between the two steps.
                    _currentChangedAdapters(value) = adapter
                    Privarex.UI.Theming.ThemeManager.AddPublicCurrentChangedHandler(adapter)
                End SyncLock
            End AddHandler

            RemoveHandler(value As Action(Of Privarex.UI.Theming.IMASAppTheme))
                If value Is Nothing Then
                    Return
                End If
                SyncLock _syncRoot
                    Dim adapter As Action(Of Privarex.UI.Theming.IMASAppTheme) = Nothing
                    If Not _currentChangedAdapters.TryGetValue(value, adapter) Then
                        Return
                    End If
                    ' Unsubscribes the stored wrapper rather than value, since value was never
                    ' registered with ThemeManager. The map entry is then dropped so the same
                    ' delegate can subscribe again later.
                    Privarex.UI.Theming.ThemeManager.RemovePublicCurrentChangedHandler(adapter)
                    _currentChangedAdapters.Remove(value)
                End SyncLock
            End RemoveHandler

            RaiseEvent(newTheme As Privarex.UI.Theming.IMASAppTheme)
                ' Notification-only surface.
            End RaiseEvent
        End Event

        ''' <summary>Raised after a DRAVOLIO-visible theme change has been applied.</summary>
        Public Custom Event CurrentThemeChanged As EventHandler(Of PrivarexUIChangedEventArgs)
            AddHandler(value As EventHandler(Of PrivarexUIChangedEventArgs))
                If value Is Nothing Then
                    Return
                End If
                SyncLock _syncRoot
                    If _currentThemeChangedAdapters.ContainsKey(value) Then
                        Return
                    End If
                    Dim adapter As New EventHandler(Of Privarex.UI.Theming.ThemeManager.CurrentThemeChangedEventArgs)(
                        Sub(sender, e)
                            ' A Nothing argument object is tolerated. Both themes are then
                            ' reported as Nothing instead of throwing inside the theming layer's
                            ' raise.
                            Dim args As New PrivarexUIChangedEventArgs(
                                If(e Is Nothing, Nothing, e.OldTheme),
                                If(e Is Nothing, Nothing, e.NewTheme))
                            ' The original sender is forwarded unchanged and is not replaced by
                            ' this facade.
                            value.Invoke(sender, args)
                        End Sub)
                    _currentThemeChangedAdapters(value) = adapter
                    Privarex.UI.Theming.ThemeManager.AddPublicCurrentThemeChangedHandler(adapter)
                End SyncLock
            End AddHandler

            RemoveHandler(value As EventHandler(Of PrivarexUIChangedEventArgs))
                If value Is Nothing Then
                    Return
                End If
                SyncLock _syncRoot
                    Dim adapter As EventHandler(Of Privarex.UI.Theming.ThemeManager.CurrentThemeChangedEventArgs) = Nothing
                    If Not _currentThemeChangedAdapters.TryGetValue(value, adapter) Then
                        Return
                    End If
                    Privarex.UI.Theming.ThemeManager.RemovePublicCurrentThemeChangedHandler(adapter)
                    _currentThemeChangedAdapters.Remove(value)
                End SyncLock
            End RemoveHandler

            RaiseEvent(sender As Object, e As PrivarexUIChangedEventArgs)
                ' Notification-only surface.
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Friend, so only library code can subscribe. It uses the same one-wrapper-per-delegate
        ''' mapping and duplicate rule as the public events above.
        ''' </summary>
        Friend Custom Event ThemeRegistered As Action(Of Privarex.UI.Theming.IMASAppTheme)
            AddHandler(value As Action(Of Privarex.UI.Theming.IMASAppTheme))
                If value Is Nothing Then
                    Return
                End If
                SyncLock _syncRoot
                    If _themeRegisteredAdapters.ContainsKey(value) Then
                        Return
                    End If
                    Dim adapter As New Action(Of Privarex.UI.Theming.IMASAppTheme)(
                        Sub(theme)
                            value.Invoke(theme)
                        End Sub)
                    _themeRegisteredAdapters(value) = adapter
                    Privarex.UI.Theming.ThemeManager.AddPublicThemeRegisteredHandler(adapter)
                End SyncLock
            End AddHandler

            RemoveHandler(value As Action(Of Privarex.UI.Theming.IMASAppTheme))
                If value Is Nothing Then
                    Return
                End If
                SyncLock _syncRoot
                    Dim adapter As Action(Of Privarex.UI.Theming.IMASAppTheme) = Nothing
                    If Not _themeRegisteredAdapters.TryGetValue(value, adapter) Then
                        Return
                    End If
                    Privarex.UI.Theming.ThemeManager.RemovePublicThemeRegisteredHandler(adapter)
                    _themeRegisteredAdapters.Remove(value)
                End SyncLock
            End RemoveHandler

            RaiseEvent(theme As Privarex.UI.Theming.IMASAppTheme)
                ' Notification-only surface.
            End RaiseEvent
        End Event

        ''' <summary>
        ''' The Shared Core members let library code read theme state without an instance. The
        ''' public instance members below only forward to them, so every instance reflects the same
        ''' global theme state.
        ''' </summary>
        Friend Shared ReadOnly Property CurrentCore As Privarex.UI.Theming.IMASAppTheme
            Get
                Return Privarex.UI.Theming.ThemeManager.CurrentCore
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentIdCore As String
            Get
                Dim theme = CurrentCore
                ' When no theme is active this returns an empty string instead of Nothing.
                ' CurrentDisplayNameCore follows the same rule.
                Return If(theme Is Nothing, String.Empty, theme.Id)
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentDisplayNameCore As String
            Get
                Dim theme = CurrentCore
                Return If(theme Is Nothing, String.Empty, theme.DisplayName)
            End Get
        End Property

        Friend Shared Function GetAllCore() As IReadOnlyList(Of Privarex.UI.Theming.IMASAppTheme)
            Return Privarex.UI.Theming.ThemeManager.GetAllThemesCore()
        End Function

        Friend Shared Function GetByIdCore(id As String) As Privarex.UI.Theming.IMASAppTheme
            ' A blank id returns Nothing without querying ThemeManager, so lookups never pass
            ' empty ids to the theming layer.
            If String.IsNullOrWhiteSpace(id) Then
                Return Nothing
            End If
            Return Privarex.UI.Theming.ThemeManager.GetByIdCore(id)
        End Function

        Friend Shared Function TryUseCore(id As String) As Boolean
            ' AndAlso short-circuits, so a blank id returns False without calling ThemeManager.
            Return Not String.IsNullOrWhiteSpace(id) AndAlso
                   Privarex.UI.Theming.ThemeManager.TryApplyThemeCore(id)
        End Function

        Friend Shared Sub UseCore(id As String)
            ' A blank id raises ArgumentException before any lookup. This keeps a bad argument
            ' distinct from a well-formed id that ThemeManager does not apply, which raises
            ' InvalidOperationException instead.
            If String.IsNullOrWhiteSpace(id) Then
                Throw New ArgumentException("Theme id cannot be null, empty, or whitespace.", NameOf(id))
            End If
            If Not TryUseCore(id) Then
                Throw New InvalidOperationException($"Theme '{id}' is not registered.")
            End If
        End Sub

        Friend Shared Sub RegisterCore(theme As Privarex.UI.Theming.IMASAppTheme)
            ' Nothing is rejected here with ArgumentNullException, before it reaches ThemeManager.
            If theme Is Nothing Then
                Throw New ArgumentNullException(NameOf(theme))
            End If
            Privarex.UI.Theming.ThemeManager.RegisterCore(theme)
        End Sub

        ''' <summary>Gets the active theme when DRAVOLIO Application or the theming layer has initialized it.</summary>
        Public ReadOnly Property Current As Privarex.UI.Theming.IMASAppTheme
            Get
                Return CurrentCore
            End Get
        End Property

        ''' <summary>Gets the active theme id, or an empty string when no theme is active.</summary>
        Public ReadOnly Property CurrentId As String
            Get
                Return CurrentIdCore
            End Get
        End Property

        ''' <summary>Gets the active theme display name, or an empty string when no theme is active.</summary>
        Public ReadOnly Property CurrentDisplayName As String
            Get
                Return CurrentDisplayNameCore
            End Get
        End Property

        ''' <summary>Returns the currently registered themes.</summary>
        Public Function [GetAll]() As IReadOnlyList(Of Privarex.UI.Theming.IMASAppTheme)
            Return GetAllCore()
        End Function

        ''' <summary>Returns a registered theme by id, or Nothing when no theme matches.</summary>
        Public Function GetById(id As String) As Privarex.UI.Theming.IMASAppTheme
            Return GetByIdCore(id)
        End Function

        ''' <summary>Attempts to activate a registered theme by id.</summary>
        Public Function TryUse(id As String) As Boolean
            Return TryUseCore(id)
        End Function

        ''' <summary>Activates a registered theme by id or throws when it is unknown.</summary>
        Public Sub Use(id As String)
            UseCore(id)
        End Sub

        ''' <summary>
        ''' Registers an additional theme with the theming layer so it becomes available
        ''' for activation by id.
        ''' </summary>
        Friend Sub Register(theme As Privarex.UI.Theming.IMASAppTheme)
            ' Friend, so applications cannot register themes through this facade; only library
            ' code can add them.
            RegisterCore(theme)
        End Sub
    End Class
End Namespace
