Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports SkiaSharp

Namespace Platform

    ''' <summary>
    ''' Windows shell-backed image loader that returns SkiaSharp images directly.
    ''' </summary>
    ''' <remarks>
    ''' Notes:
    ''' - Arbitrary file icons are requested by extension through SHGFI_USEFILEATTRIBUTES.
    '''   Real files remain pure shell targets even if they also have an extension.
    ''' - Drives, folders, file-type sources, and control-panel applets are requested as path names.
    ''' - The shell icon API does not support generic non-filesystem control-panel applets such as Network,
    '''   so those are requested through shell-name display parsing to recover their real icon PIDL.
    ''' - Thumbnail extraction remains path-based because IShellItemImageFactory expects a
    '''   real shell or filesystem parsing name.
    ''' </remarks>
    Partial Friend NotInheritable Class WindowsShellImageLoader

        ''' <summary>
        ''' SIIGBF flags for IShellItemImageFactory.GetImage. ICONONLY is used for icons and
        ''' THUMBNAILONLY for thumbnails, so neither path returns the other kind of image.
        ''' BIGGERSIZEOK lets the shell return a larger image than requested.
        ''' </summary>
        Private Const SIIGBF_RESIZETOFIT As UInteger = &H0UI
        Private Const SIIGBF_BIGGERSIZEOK As UInteger = &H1UI
        Private Const SIIGBF_ICONONLY As UInteger = &H4UI
        Private Const SIIGBF_THUMBNAILONLY As UInteger = &H8UI

        ''' <summary>
        ''' SHGetFileInfo flags. SMALLICON and LARGEICON choose between only two system icon sizes.
        ''' With PIDL, pszPath carries an item ID list pointer instead of a string.
        ''' </summary>
        Private Const SHGFI_ICON As UInteger = &H100UI
        Private Const SHGFI_SMALLICON As UInteger = &H1UI
        Private Const SHGFI_LARGEICON As UInteger = &H0UI
        Private Const SHGFI_PIDL As UInteger = &H8UI
        Private Const SHGFI_USEFILEATTRIBUTES As UInteger = &H10UI
        Private Const FILE_ATTRIBUTE_NORMAL As UInteger = &H80UI

        ''' <summary>
        ''' shell:::{CLSID} parsing names for shell folders that have no filesystem path. Both
        ''' SHCreateItemFromParsingName and SHParseDisplayName accept them, and cache keys for these
        ''' kinds carry no path.
        ''' </summary>
        Private Const ThisPcShellPath As String = "shell:::{20D04FE0-3AEA-1069-A2D8-08002B30309D}"
        Private Const RecycleBinShellPath As String = "shell:::{645FF040-5081-101B-9F08-00AA002F954E}"
        Private Const ControlPanelShellPath As String = "shell:::{26EE0668-A00A-44D7-9371-BEB064C98683}"
        Private Const NetworkShellPath As String = "shell:::{F02C1A0D-BE21-4350-88B0-7367FC96EF3C}"
        Private Const UserProfileShellPath As String = "shell:::{59031A47-3F72-44A7-89C5-5595FE6B30EE}"

        ''' <summary>
        ''' Shared members only; the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' PreserveSig False turns a failing HRESULT into an exception, which callers catch and map
        ''' to Nothing.
        ''' </summary>
        <DllImport("shell32.dll", EntryPoint:="SHCreateItemFromParsingName", CharSet:=CharSet.Unicode, PreserveSig:=False)>
        Private Shared Sub SHCreateItemFromParsingName(
            ByVal pszPath As String,
            ByVal pbc As IntPtr,
            <MarshalAs(UnmanagedType.LPStruct)> ByVal riid As Guid,
            <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object)
        End Sub

        ''' <summary>
        ''' Returns an HRESULT instead of throwing, and zero means success. A returned PIDL must be
        ''' released with ILFree.
        ''' </summary>
        <DllImport("shell32.dll", EntryPoint:="SHParseDisplayName", CharSet:=CharSet.Unicode)>
        Private Shared Function SHParseDisplayName(
            ByVal pszName As String,
            ByVal pbc As IntPtr,
            ByRef ppidl As IntPtr,
            ByVal sfgaoIn As UInteger,
            ByRef psfgaoOut As UInteger) As Integer
        End Function

        <DllImport("shell32.dll", EntryPoint:="ILFree")>
        Private Shared Sub ILFree(ByVal pidl As IntPtr)
        End Sub

        ''' <summary>
        ''' IntPtr overload for use with SHGFI_PIDL, where pszPath is an ID list. With
        ''' CharSet.Unicode it binds to the same wide export as the string overload below.
        ''' </summary>
        <DllImport("shell32.dll", EntryPoint:="SHGetFileInfo", CharSet:=CharSet.Unicode)>
        Private Shared Function SHGetFileInfo(
            ByVal pszPath As IntPtr,
            ByVal dwFileAttributes As UInteger,
            ByRef psfi As SHFILEINFO,
            ByVal cbFileInfo As UInteger,
            ByVal uFlags As UInteger) As IntPtr
        End Function

        <DllImport("shell32.dll", EntryPoint:="SHGetFileInfoW", CharSet:=CharSet.Unicode)>
        Private Shared Function SHGetFileInfoFromPath(
            ByVal pszPath As String,
            ByVal dwFileAttributes As UInteger,
            ByRef psfi As SHFILEINFO,
            ByVal cbFileInfo As UInteger,
            ByVal uFlags As UInteger) As IntPtr
        End Function

        ''' <summary>
        ''' Releases the HBITMAP returned by GetImage.
        ''' </summary>
        <DllImport("gdi32.dll", EntryPoint:="DeleteObject", SetLastError:=True)>
        Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
        End Function

        <DllImport("gdi32.dll", EntryPoint:="GetObjectW", SetLastError:=True)>
        Private Shared Function GetObjectBitmap(
            ByVal hObject As IntPtr,
            ByVal cbBuffer As Integer,
            ByRef lpvObject As NativeBitmapInfo) As Integer
        End Function

        <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")>
        Private Shared Sub CopyMemory(ByVal destination As IntPtr, ByVal source As IntPtr, ByVal length As UIntPtr)
        End Sub

        <DllImport("user32.dll", EntryPoint:="DestroyIcon", SetLastError:=True)>
        Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Native BITMAP structure returned by GetObject.
        ''' </summary>
        Private Structure NativeBitmapInfo
            ''' <summary>
            ''' Field order and types must mirror the native BITMAP, because this structure's size
            ''' is passed as cbBuffer. bmBits is non-zero only for DIB sections, and a negative
            ''' bmHeight marks top-down rows.
            ''' </summary>
            Friend bmType As Integer
            Friend bmWidth As Integer
            Friend bmHeight As Integer
            Friend bmWidthBytes As Integer
            Friend bmPlanes As UShort
            Friend bmBitsPixel As UShort
            Friend bmBits As IntPtr
        End Structure

        ''' <summary>
        ''' Native SHFILEINFO structure filled by SHGetFileInfo.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Structure SHFILEINFO
            ''' <summary>
            ''' Field sizes of 260 and 80 UTF-16 characters must match the native structure, because
            ''' Marshal.SizeOf of this type is passed as cbFileInfo. Once filled, the caller owns
            ''' hIcon.
            ''' </summary>
            Friend hIcon As IntPtr
            Friend iIcon As Integer
            Friend dwAttributes As UInteger
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
            Friend szDisplayName As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
            Friend szTypeName As String
        End Structure

        ''' <summary>
        ''' Native SIZE structure used by IShellItemImageFactory.
        ''' </summary>
        Private Structure SIZE
            ''' <summary>
            ''' Passed by value to GetImage, so the layout must stay two 32-bit integers.
            ''' </summary>
            Friend cx As Integer
            Friend cy As Integer
        End Structure

    End Class

End Namespace
