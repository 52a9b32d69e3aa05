Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO
Imports System.Text
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.RuntimeSettings

Namespace Layout

    ''' <summary>
    ''' Owns disk persistence for the active runtime size profile.
    ''' The runtime service keeps the selected profile in memory, while this store preserves that selection across
    ''' application restarts by saving/loading a small stable text file.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeProfilePersistenceStore
        Private Const FileName As String = "size-profile.txt"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the Default profile when the path is blank, the file is missing, its text does
        ''' not parse, or any file error occurs.
        ''' </summary>
        Friend Shared Function LoadOrDefault() As DRAVOLIOSizeProfile
            Dim kind As DRAVOLIOSizeProfileKind = DRAVOLIOSizeProfileKind.Default
            Try
                Dim settingsPath As String = ResolveSettingsFilePath()
                If String.IsNullOrWhiteSpace(settingsPath) OrElse Not File.Exists(settingsPath) Then Return DRAVOLIOSizeProfile.Default
                Dim text As String = If(File.ReadAllText(settingsPath, Encoding.UTF8), String.Empty).Trim()
                ' Parsing ignores case, and surrounding whitespace is trimmed first. Enum.TryParse
                ' also accepts numeric text, so FromKind can receive a number that names no
                ' declared kind.
                If [Enum].TryParse(text, True, kind) Then Return DRAVOLIOSizeProfile.FromKind(kind)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, "SizeProfilePersistence.LoadOrDefault")
            End Try

            Return DRAVOLIOSizeProfile.Default
        End Function

        ''' <summary>
        ''' Returns False when no settings path resolves or when any file operation throws. The
        ''' error is swallowed, not rethrown.
        ''' </summary>
        Friend Shared Function Save(profile As DRAVOLIOSizeProfile) As Boolean
            Try
                Dim normalized As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
                Dim settingsPath As String = ResolveSettingsFilePath()
                If String.IsNullOrWhiteSpace(settingsPath) Then Return False

                Dim directoryPath As String = Path.GetDirectoryName(settingsPath)
                If Not String.IsNullOrWhiteSpace(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
                    Directory.CreateDirectory(directoryPath)
                End If

                Dim tempPath As String = settingsPath & ".tmp"
                ' Stores only the Kind name, which LoadOrDefault parses back with Enum.TryParse.
                File.WriteAllText(tempPath, normalized.Kind.ToString(), Encoding.UTF8)
                ' File.Move on .NET Framework throws if the destination exists, so the old file is
                ' deleted first.
                If File.Exists(settingsPath) Then File.Delete(settingsPath)
                File.Move(tempPath, settingsPath)
                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, "SizeProfilePersistence.Save")
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Resolves the stable Size/Layout profile setting path under the active application settings root.
        ''' Runtime persistence must not infer locations from designer/debug paths because that can drift from
        ''' the production installation location and invalidate the chosen global profile.
        ''' </summary>
        Friend Shared Function ResolveSettingsFilePath() As String
            Return DRAVOLIORuntimeSettingsPathResolver.ResolveApplicationSettingsFilePath(FileName)
        End Function
    End Class

End Namespace
