' DRAVOLIOApplicationWindowSizing.vb
' Canonical size-profile facade exposed as DRAVOLIOApplicationWindow.Sizing.
Option Explicit On
Option Strict On

Imports Privarex.UI.Host
Imports Privarex.UI.Layout

Namespace Application
    ''' <summary>
    ''' Theme facade for one root host. Each call first checks the host is not disposed, then
    ''' delegates to the shared DRAVOLIOApplicationTheme state, so every facade reads and changes
    ''' the same application-wide theme.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowTheme
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        ''' <summary>
        ''' Combines the disposal check with the access. Members that go through this property
        ''' cannot reach a disposed host.
        ''' </summary>
        Private ReadOnly Property RootHost() As DRAVOLIOSkiaRootHost
            Get
                _rootHost.ThrowIfDisposedCore()
                Return _rootHost
            End Get
        End Property

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Because the Obsolete error flag is True, any compiled reference to this property fails
        ''' to build, even inside this assembly.
        ''' </summary>
        <Obsolete("Advanced raw ThemeHost access. Prefer Current/CurrentId/GetAll/TryUse/Use/Refresh on DRAVOLIOApplicationWindow.Theme for normal SDK code.", True)>
        Friend ReadOnly Property AdvancedThemeHost As Theming.ThemeHost
            Get
                Return RootHost.ThemeHostCore
            End Get
        End Property

        Public ReadOnly Property Scope As DRAVOLIOApplicationThemeScope
            Get
                Return DRAVOLIOApplicationThemeScope.GlobalApplication
            End Get
        End Property

        Public ReadOnly Property IsGlobalApplicationTheme As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Current As Theming.IMASAppTheme
            Get
                _rootHost.ThrowIfDisposedCore()
                Return DRAVOLIOApplicationTheme.CurrentCore
            End Get
        End Property

        Public ReadOnly Property CurrentId As String
            Get
                _rootHost.ThrowIfDisposedCore()
                Return DRAVOLIOApplicationTheme.CurrentIdCore
            End Get
        End Property

        Public ReadOnly Property CurrentDisplayName As String
            Get
                _rootHost.ThrowIfDisposedCore()
                Return DRAVOLIOApplicationTheme.CurrentDisplayNameCore
            End Get
        End Property

        Public Function GetAll() As IReadOnlyList(Of Theming.IMASAppTheme)
            _rootHost.ThrowIfDisposedCore()
            Return DRAVOLIOApplicationTheme.GetAllCore()
        End Function

        Public Function GetById(id As String) As Theming.IMASAppTheme
            _rootHost.ThrowIfDisposedCore()
            Return DRAVOLIOApplicationTheme.GetByIdCore(id)
        End Function

        ''' <summary>
        ''' A window refresh is posted only when TryUseCore returns True. A False result queues no
        ''' UI work.
        ''' </summary>
        Public Function TryUse(id As String) As Boolean
            _rootHost.ThrowIfDisposedCore()

            Dim changed As Boolean = DRAVOLIOApplicationTheme.TryUseCore(id)
            If changed Then
                RefreshWindowTheme()
            End If

            Return changed
        End Function

        Public Sub Use(id As String)
            ' Blank ids are rejected up front with ArgumentException. A non-blank id that TryUse
            ' rejects raises InvalidOperationException instead.
            If String.IsNullOrWhiteSpace(id) Then
                Throw New ArgumentException("Theme id cannot be null, empty, or whitespace.", NameOf(id))
            End If

            If Not TryUse(id) Then
                Throw New InvalidOperationException("Theme '" & id & "' is not registered.")
            End If
        End Sub

        ''' <summary>
        ''' The Globally variants forward unchanged, because the theme is always global here.
        ''' </summary>
        Public Function TryUseGlobally(id As String) As Boolean
            Return TryUse(id)
        End Function

        Public Sub UseGlobally(id As String)
            Use(id)
        End Sub

        ''' <summary>
        ''' Registering adds the theme without posting a refresh. Selection and redraw happen only
        ''' through TryUse, Use or Refresh.
        ''' </summary>
        Friend Sub Register(theme As Theming.IMASAppTheme)
            _rootHost.ThrowIfDisposedCore()
            DRAVOLIOApplicationTheme.RegisterCore(theme)
        End Sub

        Public Sub Refresh()
            _rootHost.ThrowIfDisposedCore()
            RefreshWindowTheme()
        End Sub

        ''' <summary>
        ''' Invalidation is posted to the UI thread and runs later. The lambda re-checks IsDisposed
        ''' because the host can be disposed between posting and running. Failures go to the
        ''' exception silencer under the DiagnosticOnly category instead of escaping the posted
        ''' callback.
        ''' </summary>
        Private Sub RefreshWindowTheme()
            Dim uiHost = RootHost
            uiHost.PostToUiThreadCore(Sub()
                                          If uiHost.IsDisposed Then Return
                                          Try
                                              If uiHost.ThemeHostCore IsNot Nothing Then uiHost.ThemeHostCore.Invalidate()
                                          Catch ex As Exception
                                              Call Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOApplicationWindowTheme.Refresh", Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RefreshWindowTheme")
                                          End Try
                                      End Sub, "DRAVOLIOApplicationWindowTheme.Refresh")
        End Sub
    End Class

    ''' <summary>
    ''' Size-profile facade built on the same pattern as the theme facade: check the host is not
    ''' disposed, then delegate to the shared DRAVOLIORuntimeSizeProfileService.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowSizing
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Private ReadOnly Property RootHost() As DRAVOLIOSkiaRootHost
            Get
                _rootHost.ThrowIfDisposedCore()
                Return _rootHost
            End Get
        End Property

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Subscriptions are forwarded to the shared service, so handlers attach there rather than
        ''' to this object. Null handlers are ignored. Adding or removing a handler throws once the
        ''' host is disposed. This facade has no raise logic of its own.
        ''' </summary>
        Public Custom Event CurrentChanged As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs)
            AddHandler(value As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))
                If value IsNot Nothing Then
                    _rootHost.ThrowIfDisposedCore()
                    DRAVOLIORuntimeSizeProfileService.AddPublicCurrentChangedHandler(value)
                End If
            End AddHandler
            RemoveHandler(value As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))
                If value IsNot Nothing Then
                    _rootHost.ThrowIfDisposedCore()
                    DRAVOLIORuntimeSizeProfileService.RemovePublicCurrentChangedHandler(value)
                End If
            End RemoveHandler
            RaiseEvent(sender As Object, e As DRAVOLIOSizeProfileChangedEventArgs)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Always True, because the size profile state lives in the shared service rather than per
        ''' window.
        ''' </summary>
        Public ReadOnly Property IsGlobalApplicationSizeProfile As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Current As DRAVOLIOSizeProfile
            Get
                _rootHost.ThrowIfDisposedCore()
                Return DRAVOLIORuntimeSizeProfileService.Current
            End Get
        End Property

        Public ReadOnly Property CurrentKind As DRAVOLIOSizeProfileKind
            Get
                _rootHost.ThrowIfDisposedCore()
                Return DRAVOLIORuntimeSizeProfileService.CurrentKind
            End Get
        End Property

        Public Function GetAll() As IReadOnlyList(Of DRAVOLIOSizeProfile)
            _rootHost.ThrowIfDisposedCore()
            Return DRAVOLIORuntimeSizeProfileService.GetAllProfiles()
        End Function

        Public Function TryUse(kind As DRAVOLIOSizeProfileKind) As Boolean
            _rootHost.ThrowIfDisposedCore()
            Return DRAVOLIORuntimeSizeProfileService.TryUse(kind)
        End Function

        Public Function TryUse(profile As DRAVOLIOSizeProfile) As Boolean
            _rootHost.ThrowIfDisposedCore()
            Return DRAVOLIORuntimeSizeProfileService.TryUse(profile)
        End Function

        ''' <summary>
        ''' Use discards TryUse's result, so, unlike Theme.Use, it raises nothing when the profile
        ''' is not applied.
        ''' </summary>
        Public Sub Use(kind As DRAVOLIOSizeProfileKind)
            TryUse(kind)
        End Sub

        Public Sub Use(profile As DRAVOLIOSizeProfile)
            TryUse(profile)
        End Sub

        ''' <summary>
        ''' Apply and save go through one service call, reported as one Boolean.
        ''' </summary>
        Public Function TryApplyAndSave(kind As DRAVOLIOSizeProfileKind) As Boolean
            _rootHost.ThrowIfDisposedCore()
            Return DRAVOLIORuntimeSizeProfileService.TryApplyAndSave(kind)
        End Function

        Public Function TryApplyAndSave(profile As DRAVOLIOSizeProfile) As Boolean
            _rootHost.ThrowIfDisposedCore()
            Return DRAVOLIORuntimeSizeProfileService.TryApplyAndSave(profile)
        End Function

        ''' <summary>
        ''' Like Use, this discards the Boolean result.
        ''' </summary>
        Public Sub ApplyAndSave(kind As DRAVOLIOSizeProfileKind)
            TryApplyAndSave(kind)
        End Sub

        Public Sub ApplyAndSave(profile As DRAVOLIOSizeProfile)
            TryApplyAndSave(profile)
        End Sub

        ''' <summary>
        ''' Persists whatever profile is current without changing it.
        ''' </summary>
        Public Function SaveCurrent() As Boolean
            _rootHost.ThrowIfDisposedCore()
            Return DRAVOLIORuntimeSizeProfileService.SaveCurrent()
        End Function

        ''' <summary>
        ''' Goes through TryUse, so DRAVOLIOSizeProfile.Default is applied but not saved, and a
        ''' False result is ignored.
        ''' </summary>
        Public Sub Reset()
            TryUse(DRAVOLIOSizeProfile.Default)
        End Sub

        ''' <summary>
        ''' Posts the layout refresh to the UI thread and re-checks disposal when it runs. There is
        ''' no try/catch here, so exceptions from RefreshSizeLayoutForRuntimeProfile are not
        ''' silenced the way theme refresh failures are.
        ''' </summary>
        Public Sub Refresh()
            Dim uiHost = RootHost
            uiHost.PostToUiThreadCore(Sub()
                                          If uiHost.IsDisposed Then Return
                                          uiHost.RefreshSizeLayoutForRuntimeProfile()
                                      End Sub, "DRAVOLIOApplicationWindowSizing.Refresh")
        End Sub
    End Class
End Namespace
