' Bubbles key, text and IME input from a starting control up its parent chain, stopping at the
' first control that reports the input handled and returning whether any did. Key-down adds one
' exception: when the starting control is an IMASTextInputControl and leaves a printable key
' pressed without Ctrl or Alt unhandled, the walk ends with False and ancestors never see the key.
' Key-up and text input have no such exception. IME messages are offered only to controls that
' implement IMASTextInputControl, and the walk passes over the rest.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports Privarex.UI.Theming

Namespace Controls

    Friend NotInheritable Class DRAVOLIOControlsKeyboardRoutingService

        Private Sub New()
        End Sub

        Friend Shared Function RouteKeyDownChain(ctx As DRAVOLIOThemeContext,
                                                 startControl As DRAVOLIOControlBase,
                                                 keyCode As Keys) As Boolean
            Dim cursor = startControl
            ' The reservation applies only to the starting control, so a text input further up the
            ' chain does not stop bubbling.
            Dim firstControl As Boolean = True
            While cursor IsNot Nothing
                If cursor.KeyDownInternal(ctx, keyCode) Then Return True
                If firstControl AndAlso
                   TypeOf cursor Is IMASTextInputControl AndAlso
                   ShouldReserveUnhandledKeyDownForFocusedTextInput(keyCode) Then
                    Return False
                End If
                firstControl = False
                cursor = cursor.ParentControlInternal
            End While
            Return False
        End Function

        Friend Shared Function RouteKeyUpChain(ctx As DRAVOLIOThemeContext,
                                               startControl As DRAVOLIOControlBase,
                                               keyCode As Keys) As Boolean
            Dim cursor = startControl
            While cursor IsNot Nothing
                If cursor.KeyUpInternal(ctx, keyCode) Then Return True
                cursor = cursor.ParentControlInternal
            End While
            Return False
        End Function

        Friend Shared Function RouteTextInputChain(ctx As DRAVOLIOThemeContext,
                                                   startControl As DRAVOLIOControlBase,
                                                   text As String) As Boolean
            Dim cursor = startControl
            While cursor IsNot Nothing
                If cursor.TextInputInternal(ctx, text) Then Return True
                cursor = cursor.ParentControlInternal
            End While
            Return False
        End Function

        Friend Shared Function RouteWin32ImeMessageChain(ctx As DRAVOLIOThemeContext,
                                                         startControl As DRAVOLIOControlBase,
                                                         hwnd As IntPtr,
                                                         message As Integer,
                                                         wParam As IntPtr,
                                                         lParam As IntPtr) As Boolean
            Dim cursor = startControl
            While cursor IsNot Nothing
                ' Controls that are not text inputs are passed over, but the walk continues to
                ' their parents.
                Dim inputControl = TryCast(cursor, IMASTextInputControl)
                If inputControl IsNot Nothing AndAlso
                   inputControl.ProcessWin32ImeMessage(hwnd, message, wParam, lParam) Then
                    Return True
                End If
                cursor = cursor.ParentControlInternal
            End While
            Return False
        End Function

        Private Shared Function ShouldReserveUnhandledKeyDownForFocusedTextInput(keyCode As Keys) As Boolean
            ' Modifier state is read from Control.ModifierKeys at call time, not from keyCode;
            ' Shift is not checked, so Shift+A is still reserved.
            Dim modifiers As Keys = Control.ModifierKeys
            If (modifiers And Keys.Control) = Keys.Control Then Return False
            If (modifiers And Keys.Alt) = Keys.Alt Then Return False

            Select Case keyCode
                ' Covers space, letters, digits, numpad digits and operators, and OEM punctuation;
                ' navigation, function, Enter, Tab and Escape keys fall through to False and
                ' bubble.
                Case Keys.Space, Keys.A To Keys.Z, Keys.D0 To Keys.D9, Keys.NumPad0 To Keys.NumPad9,
                     Keys.OemSemicolon, Keys.Oemplus, Keys.Oemcomma, Keys.OemMinus, Keys.OemPeriod,
                     Keys.OemQuestion, Keys.Oemtilde, Keys.OemOpenBrackets, Keys.OemPipe,
                     Keys.OemCloseBrackets, Keys.OemQuotes, Keys.Oem8, Keys.OemBackslash,
                     Keys.OemClear, Keys.Decimal, Keys.Add, Keys.Subtract, Keys.Multiply, Keys.Divide
                    Return True
            End Select
            Return False
        End Function

    End Class

End Namespace
