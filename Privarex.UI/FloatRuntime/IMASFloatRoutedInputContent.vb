' Contract for float content that receives routed pointer, wheel, key, text and Win32 IME input,
' with pixel points and a theme context. PointerMoveFloat is the only Sub. Every other member
' returns a Boolean, and HitTestFloat also receives the float bounds.
Imports System.Windows.Forms
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace FloatRuntime

    Friend Interface IMASFloatRoutedInputContent

        Function HitTestFloat(ctx As DRAVOLIOThemeContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean
        Sub PointerMoveFloat(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        Function PointerDownFloat(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As MouseButtons) As Boolean
        Function PointerUpFloat(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As MouseButtons) As Boolean
        Function PointerWheelFloat(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, delta As Integer) As Boolean
        Function KeyDownFloat(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        Function KeyUpFloat(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        Function TextInputFloat(ctx As DRAVOLIOThemeContext, text As String) As Boolean
        ''' <summary>
        ''' Receives the window handle, the message number and both message parameters as raw
        ''' integer and IntPtr values.
        ''' </summary>
        Function Win32ImeMessageFloat(ctx As DRAVOLIOThemeContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean

    End Interface

End Namespace
