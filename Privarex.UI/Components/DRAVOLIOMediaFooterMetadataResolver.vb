' Turns a title, subtitle and media size into the two strings the media footer shows. Resolve
' normalizes both texts, keeps the title (or the default title), and builds the metadata line.
' With known pixel dimensions that line joins format, file size and dimensions; otherwise it is
' just the subtitle. Format comes from a file extension in the title or subtitle, and size from
' whichever of them names an existing file, so resolving can touch the file system. Failures at
' those input boundaries go to DRAVOLIOExceptionSilencer and leave that part empty.
Imports System.Globalization
Imports System.IO
Imports Privarex.UI.Diagnostics

Namespace Components

    Friend NotInheritable Class DRAVOLIOMediaFooterMetadataResolver

        Private Sub New()
            ' Static metadata normalizer for DRAVOLIOMediaFooter.
        End Sub

        Friend Shared Function Resolve(title As String, subtitle As String, defaultTitle As String, mediaWidth As Integer, mediaHeight As Integer) As DRAVOLIOMediaFooterMetadata
            Dim resolvedTitle As String = NormalizeText(title, defaultTitle)
            Dim resolvedSubtitle As String = NormalizeText(subtitle, String.Empty)
            Return New DRAVOLIOMediaFooterMetadata(resolvedTitle, ResolveMetadataText(resolvedTitle, resolvedSubtitle, mediaWidth, mediaHeight))
        End Function

        Friend Shared Function NormalizeText(value As String, fallback As String) As String
            ' Text is trimmed, and an empty result falls back to the fallback as given. Both are
            ' cut to 220 characters.
            Dim result As String = If(value, String.Empty).Trim()
            If result.Length = 0 Then result = If(fallback, String.Empty)
            If result.Length > 220 Then result = result.Substring(0, 220)
            Return result
        End Function

        Private Shared Function ResolveMetadataText(title As String, subtitle As String, mediaWidth As Integer, mediaHeight As Integer) As String
            ' Without positive dimensions the subtitle is shown as is. With them, the subtitle is
            ' dropped and only the derived parts remain.
            If mediaWidth <= 0 OrElse mediaHeight <= 0 Then Return subtitle
            Dim parts As New List(Of String)()
            Dim format As String = ResolveFormatText(title, subtitle)
            Dim fileSize As String = ResolveFileSizeText(title, subtitle)
            Dim dimensions As String = ResolveDimensionText(mediaWidth, mediaHeight)
            If format.Length > 0 Then parts.Add(format)
            If fileSize.Length > 0 Then parts.Add(fileSize)
            If dimensions.Length > 0 Then parts.Add(dimensions)
            ' For example, "photo.jpg" with a 2,500,000-byte file at 1920×1080 gives "JPG  •  2.4
            ' MB  •  1920 × 1080". Empty parts are left out, so no separator doubles up.
            Return String.Join("  •  ", parts.ToArray())
        End Function

        Private Shared Function ResolveDimensionText(mediaWidth As Integer, mediaHeight As Integer) As String
            If mediaWidth <= 0 OrElse mediaHeight <= 0 Then Return String.Empty
            Return mediaWidth.ToString(CultureInfo.InvariantCulture) & " × " & mediaHeight.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ResolveFormatText(title As String, subtitle As String) As String
            Dim extension As String = ResolveExtensionFromText(title)
            ' An extension in the title wins over one in the subtitle.
            If extension.Length = 0 Then extension = ResolveExtensionFromText(subtitle)
            If extension.Length = 0 Then Return String.Empty
            Return extension.ToUpperInvariant()
        End Function

        Private Shared Function ResolveExtensionFromText(text As String) As String
            Dim candidate As String = NormalizeText(text, String.Empty)
            If candidate.Length = 0 Then Return String.Empty
            Try
                ' Path.GetExtension can throw on malformed path text; the catch below turns that
                ' into an empty result.
                Dim extension As String = Path.GetExtension(candidate)
                If String.IsNullOrWhiteSpace(extension) Then Return String.Empty
                extension = extension.TrimStart("."c).Trim()
                If extension.Length = 0 Then Return String.Empty
                Return extension
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMediaFooterMetadataResolver.ResolveExtensionFromText", NameOf(ResolveExtensionFromText), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Media\MediaFooter\DRAVOLIOMediaFooterMetadataResolver.vb", 82)
            End Try
            Return String.Empty
        End Function

        Private Shared Function ResolveFileSizeText(title As String, subtitle As String) As String
            ' The subtitle is checked first, so a subtitle path decides the size when both name
            ' files.
            Dim path As String = ResolveExistingPath(title, subtitle)
            If path.Length = 0 Then Return String.Empty
            Try
                Dim file As New FileInfo(path)
                ' The file is checked again because it may be gone after ResolveExistingPath found
                ' it; reading Length can still fail and is silenced.
                If Not file.Exists Then Return String.Empty
                Return FormatFileSize(file.Length)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMediaFooterMetadataResolver.ResolveFileSizeText", NameOf(ResolveFileSizeText), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Media\MediaFooter\DRAVOLIOMediaFooterMetadataResolver.vb", 97)
            End Try
            Return String.Empty
        End Function

        Private Shared Function ResolveExistingPath(title As String, subtitle As String) As String
            If IsExistingFilePath(subtitle) Then Return subtitle
            If IsExistingFilePath(title) Then Return title
            Return String.Empty
        End Function

        Private Shared Function IsExistingFilePath(pathCandidate As String) As Boolean
            If String.IsNullOrWhiteSpace(pathCandidate) Then Return False
            Try
                ' File.Exists is false for directories, so a folder path yields no size.
                Return File.Exists(pathCandidate)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMediaFooterMetadataResolver.IsExistingFilePath", NameOf(IsExistingFilePath), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Media\MediaFooter\DRAVOLIOMediaFooterMetadataResolver.vb", 114)
            End Try
            Return False
        End Function

        Private Shared Function FormatFileSize(byteCount As Long) As String
            If byteCount < 0L Then Return String.Empty
            ' The units are binary (1024 steps), and "0.#" keeps at most one decimal and drops a
            ' trailing zero: 1536 gives "1.5 KB" and 2048 gives "2 KB".
            If byteCount >= 1073741824L Then Return (byteCount / 1073741824.0R).ToString("0.#", CultureInfo.InvariantCulture) & " GB"
            If byteCount >= 1048576L Then Return (byteCount / 1048576.0R).ToString("0.#", CultureInfo.InvariantCulture) & " MB"
            If byteCount >= 1024L Then Return (byteCount / 1024.0R).ToString("0.#", CultureInfo.InvariantCulture) & " KB"
            Return byteCount.ToString(CultureInfo.InvariantCulture) & " B"
        End Function

    End Class

End Namespace
