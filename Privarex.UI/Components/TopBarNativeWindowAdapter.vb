Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' Adapts a host <see cref="Form"/> to the native window operations needed by the software top bar.
    ''' Encapsulates raw Win32 P/Invoke for window dragging; all platform-sensitive code lives here.
    ''' <para>
    ''' This class implements <see cref="ITopBarHostActions"/>, which is assigned to
    ''' <see cref="TopBarManager.HostActions"/> by the owning <c>BaseForm</c> in attached mode.
    ''' The manager drives the entire window-drag state machine through this interface.
    ''' </para>
    ''' </summary>
    Friend NotInheritable Class TopBarNativeWindowAdapter
        Implements System.IDisposable, ITopBarHostActions

        Private ReadOnly _form As Form
        Private _disposed As Boolean

        Friend Sub New(form As Form)
            If form Is Nothing Then Throw New ArgumentNullException(NameOf(form))
            _form = form
        End Sub

        Friend ReadOnly Property Form As Form
            Get
                Return _form
            End Get
        End Property

        Friend Shared Function ForForm(form As Form) As TopBarNativeWindowAdapter
            Return New TopBarNativeWindowAdapter(form)
        End Function

        ' Backwards compatibility for older call sites.
        Friend Shared Function Create(form As Form) As TopBarNativeWindowAdapter
            Return ForForm(form)
        End Function

        ''' <summary>
        ''' Releases any mouse capture and initiates a Windows-native window move using the
        ''' standard caption-drag approach (<c>WM_NCLBUTTONDOWN / HTCAPTION</c>).
        ''' This method handles the actual window movement internally; the manager's
        ''' <see cref="ITopBarHostActions.DragTo"/> call is intentionally a no-op.
        ''' </summary>
        Public Sub BeginDrag(screenPt As SKPoint) Implements ITopBarHostActions.BeginDrag
            If _disposed Then Return
            Try
                ' WinForms may still hold mouse capture from the press that started the drag.
                ' Clearing it first lets the system move loop receive the mouse.
                _form.Capture = False
                ' Once the drag has started, DragTo and EndDrag have nothing to do, because the
                ' system loop moves the window until the button is released.
                NativeDrag()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "BeginDrag")
            End Try
        End Sub

        ' DragTo is a no-op: native drag is handled inside BeginDrag via WM_NCLBUTTONDOWN.
        ' The form will receive further drag movement through the OS message pump.
        Public Sub DragTo(screenPt As SKPoint) Implements ITopBarHostActions.DragTo
            If _disposed Then Return
        End Sub

        ' EndDrag is a no-op: the native drag loop ends when the user releases the button.
        Public Sub EndDrag() Implements ITopBarHostActions.EndDrag
            If _disposed Then Return
        End Sub

        Friend Sub Minimize()
            If _disposed Then Return
            Try
                _form.WindowState = FormWindowState.Minimized
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Minimize")
            End Try
        End Sub

        Friend Sub ToggleMaximizeRestore()
            If _disposed Then Return
            Try
                ' Any state other than Maximized, including Minimized, toggles to Maximized. Only
                ' a maximized window goes back to Normal.
                _form.WindowState = If(_form.WindowState = FormWindowState.Maximized,
                    FormWindowState.Normal,
                    FormWindowState.Maximized)
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "ToggleMaximizeRestore")
            End Try
        End Sub

        Friend Sub CloseWindow()
            If _disposed Then Return
            Try
                _form.Close()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "CloseWindow")
            End Try
        End Sub

        Private Sub NativeDrag()
            ' The Win32 capture must also be released, or the window that holds it keeps the mouse
            ' messages and the caption drag never starts.
            NativeMethods.ReleaseCapture()
            ' Posing as a left press on the caption makes Windows run its own modal move loop.
            ' SendMessage is synchronous, so this call returns only after the drag ends.
            NativeMethods.SendMessage(_form.Handle, NativeMethods.WM_NCLBUTTONDOWN, NativeMethods.HTCAPTION, 0)
        End Sub

        Public Sub Dispose() Implements System.IDisposable.Dispose
            If _disposed Then Return
            ' Disposal only turns every later call into a no-op. The adapter never disposes or
            ' closes the form, which stays owned by the caller.
            _disposed = True
        End Sub

        Private NotInheritable Class NativeMethods
            Friend Const WM_NCLBUTTONDOWN As Integer = &HA1
            Friend Const HTCAPTION As Integer = 2

            <DllImport("user32.dll")>
            Friend Shared Function ReleaseCapture() As Boolean
            End Function

            <DllImport("user32.dll")>
            Friend Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As IntPtr
            End Function
        End Class
    End Class

End Namespace
