Imports Privarex.UI.Components

Namespace Application

    ''' <summary>
    ''' Ustalony, wysokopoziomowy facade opakowujący standardowe zachowania okna aplikacyjnego: cień Skia/DWM
    ''' i lekkie, wspólne żyłki resize dla bezramkowych okien. Pozwala formom uruchamiać chrome jedną metodą,
    ''' np. <c>DRAVOLIOWindowChrome.Attach(Me)</c>, bez ręcznego podawania <see cref="IMASDwmShadowHost"/> we wszystkich formach.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowChrome
        Implements IDisposable

        Private ReadOnly _controller As DRAVOLIOWindowChromeController

        Private Sub New(ByVal owner As Form)
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            Me._controller = New DRAVOLIOWindowChromeController(owner, NameOf(DRAVOLIOWindowChrome))
        End Sub

        ''' <summary>
        ''' Podłącza i natychmiast zwraca sterowany handle chrome'u okna. Po prostu wywołaj jeśli chcesz zastosować custon chromy do obecnego formularza i nie zatrzymywać instancji do zarządzania chrome.
        ''' </summary>
        ''' <example>.UseSoftShadow(DRAVOLIOWindowChromeOptions.SoftRounded())</example>
        Friend Shared Function Attach(ByVal owner As Form, Optional ByVal options As DRAVOLIOWindowChromeOptions = Nothing) As DRAVOLIOWindowChrome
            ' The constructor is private, so Attach is the only way to get an instance. A null
            ' options value falls back to SoftRounded, which also turns on borderless resize.
            Dim chrome As New DRAVOLIOWindowChrome(owner)
            chrome.UseSoftShadow(If(options, DRAVOLIOWindowChromeOptions.SoftRounded()))
            Return chrome
        End Function

        ''' <summary>
        ''' Wrapper jednorazowy dla snippetów .Designer.
        ''' </summary>
        Friend Shared Sub Apply(ByVal owner As Form, Optional ByVal options As DRAVOLIOWindowChromeOptions = Nothing)
            ' The instance is not handed back, so the caller can never Clear or Dispose it.
            ' KeepAlive only keeps it reachable until this call returns. After that, the resize
            ' controller stays referenced through the form's event subscriptions.
            GC.KeepAlive(Attach(owner, options))
        End Sub

        ''' <summary>
        ''' True after the chrome instance has been disposed.
        ''' </summary>
        Friend ReadOnly Property IsDisposed() As Boolean
            Get
                Return Me._controller.IsDisposed
            End Get
        End Property

        ''' <summary>
        ''' Gets whether a shadow host is currently attached.
        ''' </summary>
        Friend ReadOnly Property HasShadow() As Boolean
            Get
                Return Me._controller.HasShadow
            End Get
        End Property

        ''' <summary>
        ''' Enables a popup-safe, Designer-friendly Skia shadow and common borderless resize chrome.
        ''' </summary>
        Friend Function UseSoftShadow(Optional ByVal mode As DRAVOLIOWindowShadowMode = DRAVOLIOWindowShadowMode.PopupSafe, Optional ByVal applyDelayMs As Integer = 0, Optional ByVal usePulseFix As Boolean = False) As DRAVOLIOWindowChrome
            ' The constructor defaults still apply here: EnableBorderlessResize is True and the
            ' grip is 8 px. Calling this overload therefore also attaches edge resizing on a form
            ' whose border style is None.
            Dim options = New DRAVOLIOWindowChromeOptions() With {
                .ShadowMode = mode,
                .ApplyDelayMs = applyDelayMs,
                .UsePulseFix = usePulseFix
            }

            Return Me.UseSoftShadow(options)
        End Function

        ''' <summary>
        ''' Returns Me so that calls can be chained after Attach.
        ''' </summary>
        Friend Function UseSoftShadow(ByVal options As DRAVOLIOWindowChromeOptions) As DRAVOLIOWindowChrome
            Me._controller.UseSoftShadow(options)
            Return Me
        End Function

        ''' <summary>
        ''' Requests shadow re-evaluation.
        ''' </summary>
        Friend Sub Apply()
            Me._controller.Apply()
        End Sub

        ''' <summary>
        ''' Disables the active window chrome. Safe to call multiple times.
        ''' </summary>
        Friend Sub Clear()
            Me._controller.Clear()
        End Sub

        ''' <summary>
        ''' Any value that is not SystemDwm or Classic maps to PopupSafe.
        ''' </summary>
        Friend Shared Function ToInternalShadowMode(ByVal mode As DRAVOLIOWindowShadowMode) As DRAVOLIODwmShadow.ShadowMode
            Return DRAVOLIOWindowChromeController.ToInternalShadowMode(mode)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Me._controller.Dispose()
        End Sub

    End Class

End Namespace
