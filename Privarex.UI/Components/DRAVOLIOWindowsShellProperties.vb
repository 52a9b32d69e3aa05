' Opens the Windows shell Properties dialog for a file or folder by calling ShellExecuteEx with
' the properties verb. The path is trimmed and checked for existence first. Any exception is
' passed to the silencer, so callers only ever see a Boolean result.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports Privarex.UI.Diagnostics

Namespace Components
Friend NotInheritable Class DRAVOLIOWindowsShellProperties

    ''' <summary>
    ''' No instances are created; only the shared method is used.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function ShowProperties(path As String) As Boolean
        Dim safePath As String = If(path, String.Empty).Trim()
        ' Null, empty or whitespace-only paths return False before the file system is queried.
        If safePath.Length <= 0 Then
            Return False
        End If

        Try
            If Not File.Exists(safePath) AndAlso Not Directory.Exists(safePath) Then
                Return False
            End If

            Dim info As New SHELLEXECUTEINFO()
            ' The native call requires cbSize to equal the marshaled size of the structure.
            info.cbSize = Marshal.SizeOf(GetType(SHELLEXECUTEINFO))
            ' Carries out the verb through the item's shortcut menu handlers instead of launching
            ' a program, which the properties verb requires.
            info.fMask = SEE_MASK_INVOKEIDLIST
            info.hwnd = IntPtr.Zero
            info.lpVerb = "properties"
            info.lpFile = safePath
            info.lpParameters = Nothing
            info.lpDirectory = Nothing
            info.nShow = SW_SHOW
            info.hInstApp = IntPtr.Zero
            info.lpIDList = IntPtr.Zero
            info.lpClass = Nothing
            info.hkeyClass = IntPtr.Zero
            info.dwHotKey = 0
            info.hIconOrMonitor = IntPtr.Zero
            info.hProcess = IntPtr.Zero

            ' Returns the native call's own success flag; the dialog has no owner window because
            ' hwnd is zero.
            Return ShellExecuteEx(info)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sequential layout and the Auto character set match the native field order, and match the
    ''' character width of the entry point chosen with the same setting.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure SHELLEXECUTEINFO
        Friend cbSize As Integer
        Friend fMask As UInteger
        Friend hwnd As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)>
        Friend lpVerb As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Friend lpFile As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Friend lpParameters As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Friend lpDirectory As String
        Friend nShow As Integer
        Friend hInstApp As IntPtr
        Friend lpIDList As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)>
        Friend lpClass As String
        Friend hkeyClass As IntPtr
        Friend dwHotKey As UInteger
        ''' <summary>
        ''' This field holds either an icon handle or a monitor handle, depending on the mask.
        ''' </summary>
        Friend hIconOrMonitor As IntPtr
        Friend hProcess As IntPtr
    End Structure

    Private Const SEE_MASK_INVOKEIDLIST As UInteger = &HCUI
    Private Const SW_SHOW As Integer = 5

    <DllImport("shell32.dll",
               EntryPoint:="ShellExecuteEx",
               CharSet:=CharSet.Auto,
               SetLastError:=True)>
    Private Shared Function ShellExecuteEx(ByRef lpExecInfo As SHELLEXECUTEINFO) As Boolean
    End Function

End Class
End Namespace
