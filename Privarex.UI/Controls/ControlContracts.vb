' Declares the contracts a control can implement to receive runtime services, offer a default
' focus target, handle Win32 IME messages, or supply WinForms overlay controls.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Privarex.UI.Theming

Namespace Controls
    ''' <summary>
    ''' Implementers receive a DRAVOLIOControlRuntimeServices instance through one binding call.
    ''' </summary>
    Friend Interface IMASControlRuntimeServicesConsumer
        Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices)
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASDefaultFocusProvider
        ReadOnly Property PreferredFocusControl As DRAVOLIOControlBase
        Function FocusDefaultInput() As Boolean
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTextInputControl
        Function ProcessWin32ImeMessage(hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
    End Interface

    ''' <summary>
    ''' The False argument makes any use of this interface a compiler warning, not an error.
    ''' </summary>
    <Obsolete("Use Privarex.UI.Host.IMASWinFormsNativeControlHost for native child controls. Float surfaces are owned by DRAVOLIOFloatRuntime.", False)>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASWinFormsOverlayProvider
        ReadOnly Property OverlayControls As IEnumerable(Of Control)
        Sub UpdateOverlayLayout(ctx As DRAVOLIOThemeContext, sk As Control)
    End Interface
End Namespace
