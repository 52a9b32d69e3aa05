' Subclasses a borderless form's window and turns hit tests near the client edges into resize
' codes, so Windows can resize the form. Attach hooks handle creation, destruction and closing,
' which lets the subclass follow the form across handle re-creation. Detach releases the handle
' and unhooks those events, and closing the form disposes the controller. Inside WndProc the
' default hit test runs first. Its result is replaced only when it reported the client area and
' the form is in a state that allows resizing.
Imports Privarex.UI.Diagnostics

Namespace Application

    ''' <summary>
    ''' Udostępnia wspólne żyłki resize dla bezramkowych okien poprzez <c>WM_NCHITTEST</c>.
    ''' Jest to mała infrastruktura okna wspólna dla wszystkich formularzy bez standardowej ramy Windows.
    ''' Formularz nadal zachowuje swój obszar klienta; kontroler jedynie zgłasza krawędzie
    ''' bezramkowego okna, aby system mógł wykonać resize.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBorderlessResizeController
        Inherits NativeWindow
        Implements IDisposable

        ''' <summary>
        ''' These hit-test codes are compared with, and returned in, the result of WM_NCHITTEST;
        ''' HTCLIENT marks the ordinary client area.
        ''' </summary>
        Private Const WM_NCHITTEST As Integer = &H84
        Private Const HTCLIENT As Integer = 1
        Private Const HTLEFT As Integer = 10
        Private Const HTRIGHT As Integer = 11
        Private Const HTTOP As Integer = 12
        Private Const HTTOPLEFT As Integer = 13
        Private Const HTTOPRIGHT As Integer = 14
        Private Const HTBOTTOM As Integer = 15
        Private Const HTBOTTOMLEFT As Integer = 16
        Private Const HTBOTTOMRIGHT As Integer = 17

        Private ReadOnly _form As Form
        Private _gripPx As Integer
        ''' <summary>
        ''' _attached records the intent to subclass and survives handle re-creation. _disposed
        ''' makes Attach and WndProc inert permanently.
        ''' </summary>
        Private _attached As Boolean
        Private _disposed As Boolean

        Friend Sub New(ByVal form As Form, ByVal gripPx As Integer)
            If form Is Nothing Then
                Throw New ArgumentNullException(NameOf(form))
            End If

            Me._form = form
            Me._gripPx = NormalizeGrip(gripPx)
        End Sub

        ''' <summary>
        ''' Zwraca informacje, czy kontroler aktywny.
        ''' </summary>
        Friend ReadOnly Property IsAttached() As Boolean
            Get
                Return Me._attached AndAlso Not Me._disposed
            End Get
        End Property

        ''' <summary>
        ''' Zwraca lub ustawia szerokość aktywnych krawędzi resize.
        ''' </summary>
        Friend Property GripPx() As Integer
            Get
                Return Me._gripPx
            End Get
            Set(ByVal value As Integer)
                Me._gripPx = NormalizeGrip(value)
            End Set
        End Property

        ''' <summary>
        ''' Podłącza kontroler aktywny.
        ''' </summary>
        Friend Sub Attach()
            If Me._disposed OrElse Me._attached Then
                Return
            End If

            Me._attached = True
            AddHandler Me._form.HandleCreated, AddressOf Me.OnHandleCreated
            AddHandler Me._form.HandleDestroyed, AddressOf Me.OnHandleDestroyed
            AddHandler Me._form.FormClosed, AddressOf Me.OnFormClosed

            ' HandleCreated will not fire for a handle that already exists, so the subclass is
            ' assigned now; otherwise OnHandleCreated assigns it later.
            If Me._form.IsHandleCreated AndAlso Not Me._form.IsDisposed Then
                Me.AssignHandle(Me._form.Handle)
            End If
        End Sub

        ''' <summary>
        ''' Rozłącza kontroler aktywny.
        ''' </summary>
        Friend Sub Detach()
            If Not Me._attached Then
                Return
            End If

            ' Cleared first so that OnHandleCreated no longer re-subclasses the form after this
            ' point.
            Me._attached = False

            ' Each step is wrapped separately, so a failure in one still lets the remaining
            ' handlers be removed.
            Try
                Me.ReleaseHandle()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Detach")
            End Try

            Try
                RemoveHandler Me._form.HandleCreated, AddressOf Me.OnHandleCreated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Detach")
            End Try

            Try
                RemoveHandler Me._form.HandleDestroyed, AddressOf Me.OnHandleDestroyed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Detach")
            End Try

            Try
                RemoveHandler Me._form.FormClosed, AddressOf Me.OnFormClosed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Detach")
            End Try
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If Me._disposed OrElse m.Msg <> WM_NCHITTEST Then
                MyBase.WndProc(m)
                Return
            End If

            ' Default processing runs first and only its HTCLIENT answer is replaced, so any other
            ' code the form returns stays intact.
            MyBase.WndProc(m)
            If m.Result.ToInt64() <> HTCLIENT OrElse Not Me.ShouldProvideResizeHitTest() Then
                Return
            End If

            ' lParam carries screen coordinates, which must be mapped into the client area before
            ' they are compared with the grip bands.
            Dim screenPoint = DecodeScreenPoint(m.LParam)
            Dim clientPoint = Me._form.PointToClient(screenPoint)
            Dim hitTest = Me.ResolveHitTest(clientPoint)

            If hitTest <> HTCLIENT Then
                m.Result = New IntPtr(hitTest)
            End If
        End Sub

        Private Function ShouldProvideResizeHitTest() As Boolean
            If Me._form Is Nothing OrElse Me._form.IsDisposed Then
                Return False
            End If

            ' Resize codes are offered only to forms that are borderless, not maximized, enabled
            ' and have a non-empty client area.
            If Me._form.FormBorderStyle <> FormBorderStyle.None Then
                Return False
            End If

            If Me._form.WindowState = FormWindowState.Maximized Then
                Return False
            End If

            If Not Me._form.Enabled Then
                Return False
            End If

            If Me._form.ClientSize.Width <= 0 OrElse Me._form.ClientSize.Height <= 0 Then
                Return False
            End If

            Return True
        End Function

        Private Function ResolveHitTest(ByVal clientPoint As Point) As Integer
            Dim width = Me._form.ClientSize.Width
            Dim height = Me._form.ClientSize.Height
            ' The grip is limited to half the smaller client dimension, with a minimum of 1, so
            ' opposite bands never overlap. With a grip of 8 and a 10 x 300 client, the band is 5
            ' pixels wide, so x = 4 falls in left and x = 5 falls in right.
            Dim grip = Math.Min(Me._gripPx, Math.Max(1, Math.Min(width, height) \ 2))

            Dim left = clientPoint.X >= 0 AndAlso
                       clientPoint.X < grip
            ' The right and bottom bands include the coordinate equal to width or height, one
            ' pixel past the last client pixel.
            Dim right = clientPoint.X <= width AndAlso
                       Not (clientPoint.X < width - grip)
            Dim top = clientPoint.Y >= 0 AndAlso
                       clientPoint.Y < grip
            Dim bottom = clientPoint.Y <= height AndAlso
                       Not (clientPoint.Y < height - grip)

            ' Corners are checked before single edges, so a point inside two bands gets the
            ' diagonal resize code.
            If top AndAlso left Then
                Return HTTOPLEFT

            ElseIf top AndAlso right Then
                Return HTTOPRIGHT

            ElseIf bottom AndAlso left Then
                Return HTBOTTOMLEFT

            ElseIf bottom AndAlso right Then
                Return HTBOTTOMRIGHT

            ElseIf left Then
                Return HTLEFT

            ElseIf right Then
                Return HTRIGHT

            ElseIf top Then
                Return HTTOP

            ElseIf bottom Then
                Return HTBOTTOM

            End If

            Return HTCLIENT
        End Function

        Private Sub OnHandleCreated(ByVal sender As Object, ByVal e As EventArgs)
            If Me._disposed OrElse Not Me._attached OrElse Me._form Is Nothing OrElse Me._form.IsDisposed Then
                Return
            End If

            Me.AssignHandle(Me._form.Handle)
        End Sub

        Private Sub OnHandleDestroyed(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Me.ReleaseHandle()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, NameOf(OnHandleDestroyed))
            End Try
        End Sub

        Private Sub OnFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
            Me.Dispose()
        End Sub

        Private Shared Function NormalizeGrip(ByVal value As Integer) As Integer
            If value <= 0 Then
                ' Zero or negative falls back to 8. Other values are clamped to 4..24, so 2
                ' becomes 4 and 30 becomes 24.
                Return 8
            End If

            Return Math.Max(4, Math.Min(24, value))
        End Function

        Private Shared Function DecodeScreenPoint(ByVal lParam As IntPtr) As Point
            Dim value = lParam.ToInt64()
            ' x is the low word and y the high word. Each is read as a signed 16-bit value, so
            ' 0xFFFF0010 gives x = 16 and y = -1.
            Dim x = ToSignedWord(value And &HFFFFL)
            Dim y = ToSignedWord((value >> 16) And &HFFFFL)

            Return New Point(x, y)
        End Function

        Private Shared Function ToSignedWord(ByVal value As Long) As Integer
            Dim result = CInt(value And &HFFFFL)

            ' Values from 0x8000 upward are negative in two's complement, so 0xFFFF becomes 65535
            ' - 65536 = -1.
            If result >= &H8000 Then
                result -= &H10000
            End If

            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Me._disposed Then
                Return
            End If

            ' Set before Detach, so WndProc and OnHandleCreated stop acting while the handlers are
            ' being removed.
            Me._disposed = True
            Me.Detach()
        End Sub

    End Class

End Namespace
