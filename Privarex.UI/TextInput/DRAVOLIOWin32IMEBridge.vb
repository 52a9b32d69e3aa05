Imports System.Runtime.InteropServices
Imports Privarex.UI.Diagnostics

Namespace TextInput
    ''' <summary>
    ''' Turns Win32 IME window messages into composition commands. The IME's own composition window
    ''' is placed at the caret and keeps drawing the uncommitted text; a committed result is
    ''' dispatched and the message handled, so no WM_CHAR repeats it. Where imm32 is missing (not
    ''' Windows) nothing is handled.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWin32IMEBridge

        ''' <summary>
        ''' Standard Win32 IMM values: the three WM_IME_* message ids, the GCS_* flags carried in
        ''' lParam of WM_IME_COMPOSITION, and the CFS_POINT style for placing the composition
        ''' window.
        ''' </summary>
        Private Const WM_IME_STARTCOMPOSITION As Integer = &H10D
        Private Const WM_IME_ENDCOMPOSITION As Integer = &H10E
        Private Const WM_IME_COMPOSITION As Integer = &H10F
        Private Const GCS_COMPSTR As Integer = &H8
        Private Const GCS_CURSORPOS As Integer = &H80
        Private Const GCS_RESULTSTR As Integer = &H800
        Private Const CFS_POINT As Integer = &H2

        ''' <summary>
        ''' Only shared members, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Mirrors the Win32 COMPOSITIONFORM layout (style, a POINT, then a RECT). Sequential
        ''' layout keeps the field order for marshalling. With CFS_POINT only X and Y are read.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Structure CompositionForm
            Public Style As Integer
            Public X As Integer
            Public Y As Integer
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        ''' <summary>
        ''' On a system without imm32 the first call to any of these imports throws
        ''' DllNotFoundException, which ProcessMessage catches.
        ''' </summary>
        <DllImport("imm32.dll")>
        Private Shared Function ImmGetContext(hWnd As IntPtr) As IntPtr
        End Function

        <DllImport("imm32.dll")>
        Private Shared Function ImmReleaseContext(hWnd As IntPtr, hIMC As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' With a zero buffer length this returns the size of the requested string in bytes. For
        ''' GCS_CURSORPOS it returns the cursor position itself.
        ''' </summary>
        <DllImport("imm32.dll", CharSet:=CharSet.Unicode)>
        Private Shared Function ImmGetCompositionStringW(hIMC As IntPtr, dwIndex As Integer, lpBuf As Byte(), dwBufLen As Integer) As Integer
        End Function

        <DllImport("imm32.dll")>
        Private Shared Function ImmSetCompositionWindow(hIMC As IntPtr, ByRef lpCompForm As CompositionForm) As Boolean
        End Function

        ''' <summary>
        ''' Returns True only when the message was fully handled (a committed result was
        ''' dispatched and accepted).
        ''' </summary>
        Friend Shared Function ProcessMessage(hwnd As IntPtr,
                                              message As Integer,
                                              wParam As IntPtr,
                                              lParam As IntPtr,
                                              dispatch As Func(Of DRAVOLIOTextCompositionCommand, Boolean),
                                              candidatePointProvider As Func(Of SkiaSharp.SKPoint)) As Boolean
            ' Without a dispatch target, every message is left to default processing.
            If dispatch Is Nothing Then Return False
            If message <> WM_IME_STARTCOMPOSITION AndAlso message <> WM_IME_COMPOSITION AndAlso message <> WM_IME_ENDCOMPOSITION Then Return False

            Try
                Select Case message
                    ' Places the window before Begin is dispatched. Returning False lets default
                    ' processing run, so the IME still opens its own window.
                    Case WM_IME_STARTCOMPOSITION
                        PlaceCompositionWindow(hwnd, candidatePointProvider)
                        dispatch(New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Begin))
                        Return False

                    Case WM_IME_COMPOSITION
                        ' lParam carries the GCS flags. Masking to the low 31 bits keeps CInt from
                        ' overflowing on a 64-bit value.
                        Dim flags As Integer = CInt(lParam.ToInt64() And &H7FFFFFFFL)
                        ' The result is checked first, so a message that carries both a result and
                        ' a composition only commits. When dispatch rejects the commit, False lets
                        ' default processing continue.
                        If (flags And GCS_RESULTSTR) <> 0 Then
                            Dim result As String = ReadCompositionString(hwnd, GCS_RESULTSTR)
                            Return dispatch(New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Commit, result))
                        End If
                        If (flags And GCS_COMPSTR) <> 0 Then
                            Dim composition As String = ReadCompositionString(hwnd, GCS_COMPSTR)
                            ' Without GCS_CURSORPOS the cursor sits at the end, so the composition
                            ' "abc" gives 3.
                            Dim cursor As Integer = If((flags And GCS_CURSORPOS) <> 0, ReadCursorPosition(hwnd), composition.Length)
                            dispatch(New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Update, composition, cursor, 0))
                            ' The window is placed again after the update has been dispatched, so
                            ' it follows a caret point that the update may have moved.
                            PlaceCompositionWindow(hwnd, candidatePointProvider)
                        End If
                        Return False

                    ' Given the filter above, only WM_IME_ENDCOMPOSITION arrives here. It
                    ' dispatches Cancel even when a commit preceded it.
                    Case Else
                        dispatch(New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Cancel))
                        Return False
                End Select
            Catch ex As DllNotFoundException
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, NameOf(ProcessMessage))
                Return False
            Catch ex As EntryPointNotFoundException
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, NameOf(ProcessMessage))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Two-call pattern: the first call sizes the UTF-16 string in bytes, and the second fills
        ''' the buffer. For example, three characters give 6 bytes and a buffer of indices 0 to 5.
        ''' The Finally releases the context on every path once it is acquired.
        ''' </summary>
        Private Shared Function ReadCompositionString(hwnd As IntPtr, index As Integer) As String
            Dim context As IntPtr = ImmGetContext(hwnd)
            ' A window without an input context yields an empty string, so a commit dispatches an
            ' empty result.
            If context = IntPtr.Zero Then Return String.Empty
            Try
                Dim byteCount As Integer = ImmGetCompositionStringW(context, index, Nothing, 0)
                ' Negative IMM error codes and zero are both treated as empty.
                If byteCount <= 0 Then Return String.Empty
                Dim buffer(byteCount - 1) As Byte
                ImmGetCompositionStringW(context, index, buffer, byteCount)
                ' Encoding.Unicode is UTF-16 little-endian, the encoding the W function writes.
                Return System.Text.Encoding.Unicode.GetString(buffer)
            Finally
                ImmReleaseContext(hwnd, context)
            End Try
        End Function

        Private Shared Function ReadCursorPosition(hwnd As IntPtr) As Integer
            Dim context As IntPtr = ImmGetContext(hwnd)
            If context = IntPtr.Zero Then Return 0
            Try
                ' Negative error codes clamp to 0, the start of the composition.
                Return Math.Max(0, ImmGetCompositionStringW(context, GCS_CURSORPOS, Nothing, 0))
            Finally
                ImmReleaseContext(hwnd, context)
            End Try
        End Function

        Private Shared Sub PlaceCompositionWindow(hwnd As IntPtr, candidatePointProvider As Func(Of SkiaSharp.SKPoint))
            ' Without a provider, the window is not moved and no context is taken.
            If candidatePointProvider Is Nothing Then Return
            Dim point As SkiaSharp.SKPoint = candidatePointProvider()
            Dim context As IntPtr = ImmGetContext(hwnd)
            If context = IntPtr.Zero Then Return
            Try
                ' Rounds the point to the nearest whole pixel. Win32 reads a CFS_POINT position in
                ' the window's client coordinates.
                Dim form As New CompositionForm() With {
                    .Style = CFS_POINT,
                    .X = CInt(Math.Round(point.X)),
                    .Y = CInt(Math.Round(point.Y))
                }
                ' The Boolean result is ignored; a failed placement changes nothing else.
                ImmSetCompositionWindow(context, form)
            Finally
                ImmReleaseContext(hwnd, context)
            End Try
        End Sub
    End Class
End Namespace
