' Builds the settings file and folder paths under the user's local application data folder, inside
' a per-application folder and an optional sub folder. ResolveApplicationSettingsFilePath cleans
' the file name and then asks ResolveApplicationSettingsFolderPath for the folder. That method
' calls ResolveApplicationStorageName for the application segment. The file name, the sub folder
' and the storage name all pass through SanitizePathSegment. A blank file name, or a local
' application data folder that cannot be found, yields String.Empty, so callers must check for it
' before using the path.
Imports System.IO
Imports Privarex.UI.Diagnostics

Namespace RuntimeSettings

''' <summary>
''' Builds paths of the form LocalApplicationData\Privarex
''' UI\RuntimeSettings\&lt;application&gt;[\&lt;sub folder&gt;]. Only strings are built; no folder
''' or file is created here.
''' </summary>
Friend NotInheritable Class DRAVOLIORuntimeSettingsPathResolver

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The file name is cleaned before the folder is resolved, so a blank or whitespace name
    ''' returns String.Empty without reading the environment; e.g. on Windows "a:b.json" becomes
    ''' "a_b.json".
    ''' </summary>
    Friend Shared Function ResolveApplicationSettingsFilePath(fileName As String, Optional subFolderName As String = Nothing) As String
        Dim sanitizedFileName As String = SanitizePathSegment(fileName, String.Empty)
        If String.IsNullOrWhiteSpace(sanitizedFileName) Then
            Return String.Empty
        End If

        Dim folderPath As String = ResolveApplicationSettingsFolderPath(subFolderName)
        If String.IsNullOrWhiteSpace(folderPath) Then
            Return String.Empty
        End If
        Return Path.Combine(folderPath, sanitizedFileName)
    End Function

    Friend Shared Function ResolveApplicationSettingsFolderPath(Optional subFolderName As String = Nothing) As String
        ' GetFolderPath returns an empty string when the special folder is not available; the
        ' check turns that into an empty result instead of a relative path.
        Dim localApplicationDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If String.IsNullOrWhiteSpace(localApplicationDataPath) Then
            Return String.Empty
        End If

        Dim applicationStorageName As String = ResolveApplicationStorageName()
        Dim folderPath As String = Path.Combine(localApplicationDataPath, "Privarex UI", "RuntimeSettings", applicationStorageName)
        ' A sub folder that is blank after trimming is dropped, so Nothing, "" and "  " all yield
        ' the application folder itself.
        Dim sanitizedSubFolderName As String = SanitizePathSegment(subFolderName, String.Empty)
        If Not String.IsNullOrWhiteSpace(sanitizedSubFolderName) Then
            folderPath = Path.Combine(folderPath, sanitizedSubFolderName)
        End If

        Return folderPath
    End Function

    ''' <summary>
    ''' Trims the value and replaces each character from GetInvalidFileNameChars with '_'; the
    ''' trimmed fallback, with Nothing read as "", is used when nothing remains. Example: "
    ''' report?.txt " becomes "report_.txt".
    ''' </summary>
    Friend Shared Function SanitizePathSegment(value As String, fallback As String) As String
        Dim candidate As String = (If(value, String.Empty)).Trim()
        If candidate.Length = 0 Then
            Return (If(fallback, String.Empty)).Trim()
        End If

        Dim characters() As Char = candidate.ToCharArray()
        Dim invalidCharacters() As Char = Path.GetInvalidFileNameChars()
        For index As Integer = 0 To characters.Length - 1
            If Array.IndexOf(invalidCharacters, characters(index)) >= 0 Then
                characters(index) = "_"c
            End If
        Next

        Dim sanitizedValue As String = New String(characters).Trim()
        If sanitizedValue.Length = 0 Then
            Return (If(fallback, String.Empty)).Trim()
        End If

        Return sanitizedValue
    End Function

    ''' <summary>
    ''' Tries the entry assembly name, then the AppDomain friendly name, then "DefaultApplication".
    ''' Each lookup failure is logged through DRAVOLIOExceptionSilencer and treated as empty, so the
    ''' next source is tried.
    ''' </summary>
    Private Shared Function ResolveApplicationStorageName() As String
        Dim applicationStorageName As String = String.Empty

        Try
            Dim entryAssembly As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
            ' GetEntryAssembly can return Nothing when the process entry point is unmanaged; that
            ' case falls through to the friendly name.
            If entryAssembly IsNot Nothing Then
                Dim assemblyName As Reflection.AssemblyName = entryAssembly.GetName()
                If assemblyName IsNot Nothing Then
                    applicationStorageName = assemblyName.Name
                End If
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                "RuntimeSettings.ResolveEntryAssemblyName",
                "ResolveApplicationStorageName",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\RuntimeSettings\DRAVOLIORuntimeSettingsPathResolver.vb",
                76)
            applicationStorageName = String.Empty
        End Try

        If String.IsNullOrWhiteSpace(applicationStorageName) Then
            Try
                applicationStorageName = AppDomain.CurrentDomain.FriendlyName
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "RuntimeSettings.ResolveFriendlyApplicationName",
                    "ResolveApplicationStorageName",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\RuntimeSettings\DRAVOLIORuntimeSettingsPathResolver.vb",
                    84)
                applicationStorageName = String.Empty
            End Try
        End If

        If String.IsNullOrWhiteSpace(applicationStorageName) Then
            applicationStorageName = "DefaultApplication"
        End If

        ' The result is cleaned last because assembly and domain names are not checked for
        ' file-name characters; the fallback keeps the segment from becoming empty.
        Return SanitizePathSegment(applicationStorageName, "DefaultApplication")
    End Function

End Class

End Namespace
