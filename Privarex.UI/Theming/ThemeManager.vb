' Keeps one shared registry of themes, looked up by a trimmed id that ignores case, and tracks
' which theme is current. Every entry point first calls EnsureInitializedCore, which loads the
' built-in themes once under _gate and makes the default theme current. _themes, _byId and
' _current are read and written only under _gate, while the public handler lists use their own
' _publicEventGate. Notifications go out after _gate is released, in a fixed order: Core events,
' then the public handler lists with each handler's exception caught, then the plain-named events.
Imports Privarex.UI.Diagnostics

Namespace Theming
Partial Friend NotInheritable Class ThemeManager
    ''' <summary>
    ''' Guards _themes, _byId, _current and _initialized; the event code runs only after this lock
    ''' is released.
    ''' </summary>
    Private Shared ReadOnly _gate As New Object()
    ''' <summary>
    ''' A separate lock for the three public handler lists, so adding or removing a handler never
    ''' waits on registry work under _gate.
    ''' </summary>
    Private Shared ReadOnly _publicEventGate As New Object()
    ''' <summary>
    ''' _themes keeps registration order for GetAllThemesCore, and _byId gives lookup by id; every
    ''' add puts the same theme into both.
    ''' </summary>
    Private Shared ReadOnly _themes As New List(Of IMASAppTheme)()
    ''' <summary>
    ''' With OrdinalIgnoreCase, ids such as "Dark" and "dark" count as the same key, so registering
    ''' the second one throws as a duplicate.
    ''' </summary>
    Private Shared ReadOnly _byId As New Dictionary(Of String, IMASAppTheme)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly _publicCurrentChangedHandlers As New List(Of Action(Of IMASAppTheme))()
    Private Shared ReadOnly _publicCurrentThemeChangedHandlers As New List(Of EventHandler(Of CurrentThemeChangedEventArgs))()
    Private Shared ReadOnly _publicThemeRegisteredHandlers As New List(Of Action(Of IMASAppTheme))()
    ''' <summary>
    ''' Must equal the trimmed Id of one of the built-in themes, in any letter case, or
    ''' initialization throws.
    ''' </summary>
    Private Const DefaultThemeId As String = "premium-office-dravolio-signature"
    Private Shared _current As IMASAppTheme = Nothing
    Private Shared _initialized As Boolean = False
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The unsuffixed members only forward to their Core counterparts, where all the logic lives.
    ''' </summary>
    Friend Shared Sub EnsureInitialized()
        EnsureInitializedCore()
    End Sub

    ''' <summary>
    ''' The lock is taken on every call. If InitializeCoreLocked throws, _initialized stays False
    ''' and the next call runs it again.
    ''' </summary>
    Friend Shared Sub EnsureInitializedCore()
        SyncLock _gate
            If _initialized Then Return
            InitializeCoreLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The caller must hold _gate.
    ''' </summary>
    Private Shared Sub InitializeCoreLocked()
        If _initialized Then Return
        Dim defaults As IMASAppTheme() = {
            New DRAVOLIOPremiumOfficeApp(),
            New DRAVOLIOGreenOceanApp(),
            New DRAVOLIODarkBlueNightSkyApp()
        }
        For Each item In defaults
            Dim themeId As String = GetValidatedThemeId(item)
            ' A built-in theme whose id repeats an earlier one is skipped silently, keeping the
            ' first. This also lets a retried initialization pass over themes it already added.
            If _byId.ContainsKey(themeId) Then Continue For
            _themes.Add(item)
            _byId.Add(themeId, item)
        Next
        Dim defaultTheme As IMASAppTheme = Nothing
        ' Without the default in the registry, initialization fails here with _current still
        ' unset.
        If Not _byId.TryGetValue(DefaultThemeId, defaultTheme) Then Throw New InvalidOperationException($"Default theme '{DefaultThemeId}' is not registered.")
        _current = defaultTheme
        ' Set last, so that any failure above leaves the manager uninitialized.
        _initialized = True
    End Sub

    Friend Shared ReadOnly Property Current As IMASAppTheme
        Get
            Return CurrentCore
        End Get
    End Property

    ''' <summary>
    ''' Throws instead of returning Nothing; callers that cannot handle an exception can check
    ''' HasCurrentCore first.
    ''' </summary>
    Friend Shared ReadOnly Property CurrentCore As IMASAppTheme
        Get
            EnsureInitializedCore()
            Dim item As IMASAppTheme
            SyncLock _gate
                If _current Is Nothing Then Throw New InvalidOperationException("No current theme is active.")
                item = _current
            End SyncLock
            Return item
        End Get
    End Property

    Friend Shared Function HasCurrent() As Boolean
        Return HasCurrentCore()
    End Function

    ''' <summary>
    ''' Initializes first, so an initialization failure propagates as an exception instead of
    ''' producing False.
    ''' </summary>
    Friend Shared Function HasCurrentCore() As Boolean
        EnsureInitializedCore()
        Dim currentExists As Boolean
        SyncLock _gate
            currentExists = (_current IsNot Nothing)
        End SyncLock
        Return currentExists
    End Function

    Friend Shared Function GetAllThemes() As IReadOnlyList(Of IMASAppTheme)
        Return GetAllThemesCore()
    End Function

    Friend Shared Function GetAllThemesCore() As IReadOnlyList(Of IMASAppTheme)
        EnsureInitializedCore()
        Dim result As IReadOnlyList(Of IMASAppTheme)
        SyncLock _gate
            ' Returns a copy in registration order, built-in themes first, that later
            ' registrations do not change.
            result = _themes.ToArray()
        End SyncLock
        Return result
    End Function

    Friend Shared Function GetById(ByVal id As String) As IMASAppTheme
        Return GetByIdCore(id)
    End Function

    ''' <summary>
    ''' The id is checked before initialization runs, so a blank id throws ArgumentException even on
    ''' first use. An unknown id returns Nothing; for example, " dark " is trimmed to "dark" and
    ''' then matched without regard to case.
    ''' </summary>
    Friend Shared Function GetByIdCore(ByVal id As String) As IMASAppTheme
        Dim themeId As String = NormalizeThemeIdOrThrow(id)
        EnsureInitializedCore()
        SyncLock _gate
            Dim theme As IMASAppTheme = Nothing
            If _byId.TryGetValue(themeId, theme) Then Return theme
        End SyncLock
        Return Nothing
    End Function

    Friend Shared Sub Register(ByVal theme As IMASAppTheme)
        RegisterCore(theme)
    End Sub

    ''' <summary>
    ''' Unlike initialization, a duplicate id throws InvalidOperationException here, and neither
    ''' collection is changed.
    ''' </summary>
    Friend Shared Sub RegisterCore(ByVal theme As IMASAppTheme)
        If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))
        EnsureInitializedCore()
        Dim registeredTheme As IMASAppTheme = Nothing
        Dim didRegister As Boolean = False
        SyncLock _gate
            Dim themeId As String = GetValidatedThemeId(theme)
            If _byId.ContainsKey(themeId) Then Throw New InvalidOperationException($"Theme '{themeId}' is already registered.")
            _themes.Add(theme)
            _byId.Add(themeId, theme)
            registeredTheme = theme
            didRegister = True
        End SyncLock
        If Not didRegister Then Return
        ' The events run outside _gate, so their handlers may call back into the manager.
        RaiseEvent ThemeRegisteredCore(registeredTheme)
        RaisePublicThemeRegistered(registeredTheme)
        RaiseEvent ThemeRegistered(registeredTheme)
    End Sub

    Private Shared Sub RegisterCoreLocked(ByVal theme As IMASAppTheme)
        If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))
        Dim themeId As String = GetValidatedThemeId(theme)
        If _byId.ContainsKey(themeId) Then Throw New InvalidOperationException($"Theme '{themeId}' is already registered.")
        _themes.Add(theme)
        _byId.Add(themeId, theme)
    End Sub

    Friend Shared Function TryApplyTheme(ByVal id As String) As Boolean
        Return TryApplyThemeCore(id)
    End Function

    ''' <summary>
    ''' Returns False instead of throwing for a blank or unknown id. It returns True, with no
    ''' events, when the id names the theme that is already current. For example, "DARK " after
    ''' trimming matches "dark", and the switch raises all six notifications.
    ''' </summary>
    Friend Shared Function TryApplyThemeCore(ByVal id As String) As Boolean
        If String.IsNullOrWhiteSpace(id) Then Return False
        EnsureInitializedCore()
        Dim normalizedId As String = id.Trim()
        Dim oldTheme As IMASAppTheme = Nothing
        Dim newThemeInstance As IMASAppTheme = Nothing
        Dim changed As Boolean = False
        SyncLock _gate
            If Not _byId.TryGetValue(normalizedId, newThemeInstance) Then Return False
            oldTheme = _current
            ' This compares instances, not ids, so the same theme selected again raises no events.
            If ReferenceEquals(oldTheme, newThemeInstance) Then Return True
            _current = newThemeInstance
            changed = True
        End SyncLock
        If changed Then
            Dim args As New CurrentThemeChangedEventArgs(oldTheme, newThemeInstance)
            RaiseEvent CurrentChangedCore(newThemeInstance)
            ' The sender is Nothing because the manager is shared and has no instance.
            RaiseEvent CurrentThemeChangedCore(Nothing, args)
            RaisePublicCurrentChanged(newThemeInstance)
            RaisePublicCurrentThemeChanged(Nothing, args)
            RaiseEvent CurrentChanged(newThemeInstance)
            RaiseEvent CurrentThemeChanged(Nothing, args)
        End If
        Return True
    End Function

    ''' <summary>
    ''' A null handler is ignored, and a handler equal to one already in the list, by delegate
    ''' equality, is not added twice.
    ''' </summary>
    Friend Shared Sub AddPublicCurrentChangedHandler(ByVal handler As Action(Of IMASAppTheme))
        If handler Is Nothing Then Return
        SyncLock _publicEventGate
            If _publicCurrentChangedHandlers.Contains(handler) Then Return
            _publicCurrentChangedHandlers.Add(handler)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removing a handler that is not in the list does nothing.
    ''' </summary>
    Friend Shared Sub RemovePublicCurrentChangedHandler(ByVal handler As Action(Of IMASAppTheme))
        If handler Is Nothing Then Return
        SyncLock _publicEventGate
            _publicCurrentChangedHandlers.Remove(handler)
        End SyncLock
    End Sub

    Friend Shared Sub AddPublicCurrentThemeChangedHandler(ByVal handler As EventHandler(Of CurrentThemeChangedEventArgs))
        If handler Is Nothing Then Return
        SyncLock _publicEventGate
            If _publicCurrentThemeChangedHandlers.Contains(handler) Then Return
            _publicCurrentThemeChangedHandlers.Add(handler)
        End SyncLock
    End Sub

    Friend Shared Sub RemovePublicCurrentThemeChangedHandler(ByVal handler As EventHandler(Of CurrentThemeChangedEventArgs))
        If handler Is Nothing Then Return
        SyncLock _publicEventGate
            _publicCurrentThemeChangedHandlers.Remove(handler)
        End SyncLock
    End Sub

    Friend Shared Sub AddPublicThemeRegisteredHandler(ByVal handler As Action(Of IMASAppTheme))
        If handler Is Nothing Then Return
        SyncLock _publicEventGate
            If _publicThemeRegisteredHandlers.Contains(handler) Then Return
            _publicThemeRegisteredHandlers.Add(handler)
        End SyncLock
    End Sub

    Friend Shared Sub RemovePublicThemeRegisteredHandler(ByVal handler As Action(Of IMASAppTheme))
        If handler Is Nothing Then Return
        SyncLock _publicEventGate
            _publicThemeRegisteredHandlers.Remove(handler)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies the list under the lock and invokes the copy outside it, so a handler may add or
    ''' remove handlers while the loop runs. Each exception goes to SwallowBoundary and is not
    ''' rethrown, so the remaining handlers still run.
    ''' </summary>
    Private Shared Sub RaisePublicCurrentChanged(ByVal newTheme As IMASAppTheme)
        Dim handlers As Action(Of IMASAppTheme)() = Nothing
        SyncLock _publicEventGate
            handlers = _publicCurrentChangedHandlers.ToArray()
        End SyncLock

        For Each handler In handlers
            Try
                handler(newTheme)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "ThemeManager.PublicCurrentChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaisePublicCurrentChanged))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Works the same way as RaisePublicCurrentChanged, passing the shared sender and arguments.
    ''' </summary>
    Private Shared Sub RaisePublicCurrentThemeChanged(ByVal sender As Object, ByVal e As CurrentThemeChangedEventArgs)
        Dim handlers As EventHandler(Of CurrentThemeChangedEventArgs)() = Nothing
        SyncLock _publicEventGate
            handlers = _publicCurrentThemeChangedHandlers.ToArray()
        End SyncLock

        For Each handler In handlers
            Try
                handler(sender, e)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "ThemeManager.PublicCurrentThemeChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaisePublicCurrentThemeChanged))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Works the same way as RaisePublicCurrentChanged, for newly registered themes.
    ''' </summary>
    Private Shared Sub RaisePublicThemeRegistered(ByVal theme As IMASAppTheme)
        Dim handlers As Action(Of IMASAppTheme)() = Nothing
        SyncLock _publicEventGate
            handlers = _publicThemeRegisteredHandlers.ToArray()
        End SyncLock

        For Each handler In handlers
            Try
                handler(theme)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "ThemeManager.PublicThemeRegistered", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaisePublicThemeRegistered))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Only trims; case is handled by the comparer of _byId.
    ''' </summary>
    Private Shared Function NormalizeThemeIdOrThrow(ByVal id As String) As String
        If String.IsNullOrWhiteSpace(id) Then Throw New ArgumentException("Theme id cannot be null, empty, or whitespace.", NameOf(id))
        Return id.Trim()
    End Function

    ''' <summary>
    ''' A theme whose Id is blank throws ArgumentException from NormalizeThemeIdOrThrow.
    ''' </summary>
    Private Shared Function GetValidatedThemeId(ByVal theme As IMASAppTheme) As String
        If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))
        Return NormalizeThemeIdOrThrow(theme.Id)
    End Function

End Class
End Namespace
