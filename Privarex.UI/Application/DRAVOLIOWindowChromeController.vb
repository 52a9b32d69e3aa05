' Owns the shadow host and the borderless resize controller for one form and keeps them in step
' with a chrome options object. UseSoftShadow creates the shadow host once, copies the mode, delay
' and pulse setting into it, and attaches it. It then creates, updates or removes the resize
' controller according to the options and the form's border style. Clear disposes both objects and
' drops the references, so a later UseSoftShadow starts from fresh instances. Dispose runs Clear
' once, after which UseSoftShadow throws.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Application

    ''' <summary>
    ''' Łączy umiarkowany cień i wspólne bezramkowe żyłki resize dla okna aplikacyjnego lub dialogu.
    ''' Niższy poziom API pozostaje dostępny dla formów, które potrzebują jawnego hosta ownera; zwykły kod aplikacyjny
    ''' powinien używać <c>DRAVOLIOWindowChrome</c>.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowChromeController
        Implements IDisposable

        Private ReadOnly _owner As Form
        ''' <summary>
        ''' This name is reported by ObjectDisposedException, so a wrapping class can show its own
        ''' name. Blank input falls back to this class's name.
        ''' </summary>
        Private ReadOnly _disposedOwnerName As String
        Private _shadowHost As DRAVOLIODwmShadowHost
        Private _borderlessResize As DRAVOLIOBorderlessResizeController
        Private _disposed As Boolean

        Friend Sub New(ByVal owner As Form, ByVal disposedOwnerName As String)
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            Me._owner = owner
            Me._disposedOwnerName =
                If(String.IsNullOrWhiteSpace(disposedOwnerName), NameOf(DRAVOLIOWindowChromeController), disposedOwnerName)
        End Sub

        ''' <summary>
        ''' True po zutylizowaniu kontrolera.
        ''' </summary>
        Friend ReadOnly Property IsDisposed() As Boolean
            Get
                Return Me._disposed
            End Get
        End Property

        ''' <summary>
        ''' Zwraca informację, czy cień host jest aktywny.
        ''' </summary>
        Friend ReadOnly Property HasShadow() As Boolean
            Get
                Return Me._shadowHost IsNot Nothing AndAlso Me._shadowHost.IsAttached
            End Get
        End Property

        Friend Sub UseSoftShadow(ByVal options As DRAVOLIOWindowChromeOptions)
            Me.ThrowIfDisposed()

            ' A null options argument behaves like the SoftRounded preset.
            Dim shadowOptions = If(options, DRAVOLIOWindowChromeOptions.SoftRounded())

            Me.EnsureShadowHost()
            Me._shadowHost.Mode = ToInternalShadowMode(shadowOptions.ShadowMode)
            ' Negative delays are clamped to zero before they reach the host.
            Me._shadowHost.ApplyDelayMs = Math.Max(0, shadowOptions.ApplyDelayMs)
            Me._shadowHost.UsePulseFix = shadowOptions.UsePulseFix
            Me._shadowHost.Attach()

            Me.ConfigureBorderlessResize(shadowOptions)
        End Sub

        ''' <summary>
        ''' Wymusza ponowne zastosowanie cienia.
        ''' </summary>
        Friend Sub Apply()
            ' Does nothing, rather than throwing, before UseSoftShadow has created a host or after
            ' disposal.
            If Me._disposed OrElse Me._shadowHost Is Nothing Then
                Return
            End If

            Me._shadowHost.Apply()
        End Sub

        ''' <summary>
        ''' Odłącza chrome okna. Bezpieczne przy wielokrotnym użyciu.
        ''' </summary>
        Friend Sub Clear()
            If Me._shadowHost IsNot Nothing Then
                ' The reference is cleared in Finally, so a failing Dispose still leaves the
                ' controller without a host, and the resize controller is cleared in either case.
                Try
                    Me._shadowHost.Dispose()

                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(Clear))
                Finally
                    Me._shadowHost = Nothing
                End Try

            End If

            Me.ClearBorderlessResize()
        End Sub

        Private Sub ConfigureBorderlessResize(ByVal options As DRAVOLIOWindowChromeOptions)
            ' Resize bands are kept only when the options enable them and the form is borderless
            ' at the time of the call; otherwise any existing resize controller is disposed.
            If options Is Nothing OrElse Not options.EnableBorderlessResize Then
                Me.ClearBorderlessResize()
                Return
            End If

            If Me._owner.FormBorderStyle <> FormBorderStyle.None Then
                Me.ClearBorderlessResize()
                Return
            End If

            ' An existing controller is reused with only its grip updated; Attach does nothing if
            ' it is already attached.
            If Me._borderlessResize Is Nothing Then
                Me._borderlessResize = New DRAVOLIOBorderlessResizeController(Me._owner, options.BorderlessResizeGripPx)

            Else
                Me._borderlessResize.GripPx = options.BorderlessResizeGripPx

            End If

            Me._borderlessResize.Attach()
        End Sub

        Private Sub ClearBorderlessResize()
            If Me._borderlessResize IsNot Nothing Then
                Try
                    Me._borderlessResize.Dispose()

                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(ClearBorderlessResize))
                Finally
                    Me._borderlessResize = Nothing
                End Try

            End If
        End Sub

        Private Sub EnsureShadowHost()
            If Me._shadowHost Is Nothing Then
                Me._shadowHost = New DRAVOLIODwmShadowHost(Me._owner)
            End If
        End Sub

        Friend Shared Function ToInternalShadowMode(ByVal mode As DRAVOLIOWindowShadowMode) As DRAVOLIODwmShadow.ShadowMode
            Select Case mode
                Case DRAVOLIOWindowShadowMode.SystemDwm
                    Return DRAVOLIODwmShadow.ShadowMode.SystemDwm

                Case DRAVOLIOWindowShadowMode.Classic
                    Return DRAVOLIODwmShadow.ShadowMode.Classic

                ' PopupSafe and any unrecognized value both map to the popup-safe internal mode.
                Case Else
                    Return DRAVOLIODwmShadow.ShadowMode.PopupSafe
            End Select
        End Function

        Private Sub ThrowIfDisposed()
            If Me._disposed Then
                Throw New ObjectDisposedException(Me._disposedOwnerName)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Me._disposed Then
                Return
            End If

            ' Set before Clear. Apply and UseSoftShadow check this flag, so the controller stays
            ' inert from this point on.
            Me._disposed = True
            Me.Clear()
        End Sub

    End Class

End Namespace
