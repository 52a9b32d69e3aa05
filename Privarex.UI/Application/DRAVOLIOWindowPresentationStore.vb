' Persists window placements as small UTF-8 text files, one per sanitized key, in a
' WindowPresentation folder under the application settings path. Save writes Version, ProfileKind,
' WindowState and Bounds lines as name=value pairs. Load reads them back tolerantly, ignoring
' unknown or malformed lines. File system errors in either direction are swallowed through the
' exception silencer, so callers see only Nothing or False.
Imports System
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.RuntimeSettings

Namespace Application

    Friend NotInheritable Class DRAVOLIOWindowPresentationStore

        Private Const FolderName As String = "WindowPresentation"
        Private Const FileExtension As String = ".txt"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing for a blank key, a missing file, a read failure, or a file that yields
        ''' neither positive bounds nor a Maximized state.
        ''' </summary>
        Friend Shared Function Load(ByVal key As String) As DRAVOLIOWindowPresentationState
            Dim filePath As String = ResolvePath(key)

            If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
                Return Nothing
            End If

            Try
                Dim state As New DRAVOLIOWindowPresentationState()
                Dim lines = File.ReadAllLines(filePath, Encoding.UTF8)

                For index As Integer = 0 To lines.Length - 1
                    Dim line As String = If(lines(index), String.Empty).Trim()
                    If line.Length = 0 Then Continue For

                    Dim separatorIndex = line.IndexOf("="c)

                    ' Skips lines with no '=' or with nothing before it. Only the first '=' splits
                    ' the line, so a value may itself contain '='.
                    If separatorIndex <= 0 Then
                        Continue For
                    End If

                    Dim name = line.Substring(0, separatorIndex).Trim()
                    Dim value = line.Substring(separatorIndex + 1).Trim()

                    ' Names match case-insensitively. The Version line and any other unknown name
                    ' are ignored, and a repeated name overwrites the earlier value.
                    Select Case name.ToUpperInvariant()
                        Case "PROFILEKIND"
                            Dim profileKind As DRAVOLIOWindowPresentationProfileKind = DRAVOLIOWindowPresentationProfileKind.Standard

                            ' An unparsable value leaves the default already in the state, so a
                            ' bad ProfileKind keeps Standard and a bad WindowState keeps Normal.
                            If [Enum].TryParse(Of DRAVOLIOWindowPresentationProfileKind)(value, True, profileKind) Then
                                state.ProfileKind = profileKind
                            End If

                        Case "WINDOWSTATE"
                            Dim windowState As FormWindowState = FormWindowState.Normal

                            If [Enum].TryParse(Of FormWindowState)(value, True, windowState) Then
                                state.WindowState = windowState
                            End If

                        Case "BOUNDS"
                            state.Bounds = ParseBounds(value)
                    End Select
                Next

                If state.HasBounds OrElse state.WindowState = FormWindowState.Maximized Then
                    Return state
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, "WindowPresentationStore.Load")
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns True only when the file was fully replaced. A null state, or a key that
        ''' sanitizes to nothing, returns False before the disk is touched.
        ''' </summary>
        Friend Shared Function Save(ByVal key As String, ByVal state As DRAVOLIOWindowPresentationState) As Boolean
            If state Is Nothing Then
                Return False
            End If

            Try
                Dim filePath As String = ResolvePath(key)

                If String.IsNullOrWhiteSpace(filePath) Then
                    Return False
                End If

                Dim directoryPath As String = Path.GetDirectoryName(filePath)

                If Not String.IsNullOrWhiteSpace(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
                    Directory.CreateDirectory(directoryPath)
                End If

                Dim builder As New StringBuilder()
                builder.AppendLine("Version=1")
                builder.AppendLine("ProfileKind=" & state.ProfileKind.ToString())
                builder.AppendLine("WindowState=" & state.WindowState.ToString())
                builder.AppendLine("Bounds=" & FormatBounds(state.Bounds))

                ' The text goes to a .tmp file first, so a failed write leaves the previous file
                ' intact. The old file is deleted before the move because File.Move will not
                ' overwrite an existing target.
                Dim temporaryFile As String = filePath & ".tmp"
                File.WriteAllText(temporaryFile, builder.ToString(), Encoding.UTF8)

                If File.Exists(filePath) Then
                    File.Delete(filePath)
                End If

                File.Move(temporaryFile, filePath)
                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, "WindowPresentationStore.Save")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The key is made usable as a single path segment; if nothing usable remains, String.Empty
        ''' tells Load and Save to do nothing.
        ''' </summary>
        Private Shared Function ResolvePath(ByVal key As String) As String
            Dim safeKey As String = DRAVOLIORuntimeSettingsPathResolver.SanitizePathSegment(key, String.Empty)
            If String.IsNullOrWhiteSpace(safeKey) Then Return String.Empty

            Return DRAVOLIORuntimeSettingsPathResolver.ResolveApplicationSettingsFilePath(safeKey & FileExtension, FolderName)
        End Function

        ''' <summary>
        ''' Expects x,y,width,height as invariant integers, for example "323,163,1273,714". Negative
        ''' x or y values are kept, since monitors left of or above the primary have negative
        ''' coordinates. A wrong segment count, a bad number or a non-positive size gives
        ''' Rectangle.Empty.
        ''' </summary>
        Private Shared Function ParseBounds(ByVal value As String) As Rectangle
            If String.IsNullOrWhiteSpace(value) Then Return Rectangle.Empty
            Dim segments = value.Split(","c)
            If segments Is Nothing OrElse segments.Length <> 4 Then Return Rectangle.Empty

            Dim x As Integer
            If Not Integer.TryParse(segments(0).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, x) Then Return Rectangle.Empty
            Dim y As Integer
            If Not Integer.TryParse(segments(1).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, y) Then Return Rectangle.Empty
            Dim width As Integer
            If Not Integer.TryParse(segments(2).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, width) Then Return Rectangle.Empty
            Dim height As Integer
            If Not Integer.TryParse(segments(3).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, height) Then Return Rectangle.Empty
            If width <= 0 OrElse height <= 0 Then Return Rectangle.Empty

            Return New Rectangle(x, y, width, height)
        End Function

        Private Shared Function FormatBounds(ByVal bounds As Rectangle) As String
            Return bounds.X.ToString(CultureInfo.InvariantCulture) & "," &
                   bounds.Y.ToString(CultureInfo.InvariantCulture) & "," &
                   bounds.Width.ToString(CultureInfo.InvariantCulture) & "," &
                   bounds.Height.ToString(CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
