Option Strict On
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports SkiaSharp

Namespace Verification

    ''' <summary>
    ''' Keeps the PNG files of render verification under one root: approved baselines in
    ''' "baselines", the latest captures in "current" and difference images in "diffs", each named
    ''' after the scenario id.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderBaselineStore

        ''' <summary>
        ''' The root is trimmed and made absolute, so a relative root is resolved against the
        ''' working directory once, at construction. A null, empty or whitespace root throws. The
        ''' three subfolder paths are only computed here; no folder is created.
        ''' </summary>
        Friend Sub New(rootDirectory As String)
            If String.IsNullOrWhiteSpace(rootDirectory) Then Throw New ArgumentException("A baseline store needs a root directory.", NameOf(rootDirectory))
            Me.RootDirectory = Path.GetFullPath(rootDirectory.Trim())
            BaselineDirectory = Path.Combine(Me.RootDirectory, "baselines")
            CurrentDirectory = Path.Combine(Me.RootDirectory, "current")
            DifferenceDirectory = Path.Combine(Me.RootDirectory, "diffs")
        End Sub

        Friend ReadOnly Property RootDirectory As String
        Friend ReadOnly Property BaselineDirectory As String
        Friend ReadOnly Property CurrentDirectory As String
        Friend ReadOnly Property DifferenceDirectory As String

        ''' <summary>
        ''' Directory.CreateDirectory does nothing for a folder that already exists, so this can run
        ''' any number of times. The save methods create their own folder, so this call is only
        ''' needed before something reads or lists the folders.
        ''' </summary>
        Friend Sub EnsureDirectories()
            Directory.CreateDirectory(BaselineDirectory)
            Directory.CreateDirectory(CurrentDirectory)
            Directory.CreateDirectory(DifferenceDirectory)
        End Sub

        ''' <summary>
        ''' All three path getters use GetFileName, so a scenario's baseline, current and difference
        ''' files share one name in different folders. A null scenario throws ArgumentNullException
        ''' from GetFileName.
        ''' </summary>
        Friend Function GetBaselinePath(scenario As DRAVOLIORenderVerificationScenario) As String
            Return Path.Combine(BaselineDirectory, GetFileName(scenario))
        End Function

        Friend Function GetCurrentPath(scenario As DRAVOLIORenderVerificationScenario) As String
            Return Path.Combine(CurrentDirectory, GetFileName(scenario))
        End Function

        Friend Function GetDifferencePath(scenario As DRAVOLIORenderVerificationScenario) As String
            Return Path.Combine(DifferenceDirectory, GetFileName(scenario))
        End Function

        ''' <summary>
        ''' This checks only that the file exists. LoadBaseline can still return Nothing for a file
        ''' that exists but does not decode.
        ''' </summary>
        Friend Function BaselineExists(scenario As DRAVOLIORenderVerificationScenario) As Boolean
            Return File.Exists(GetBaselinePath(scenario))
        End Function

        ''' <summary>Encodes the capture as PNG and writes it as the scenario's current image.</summary>
        Friend Function SaveCurrent(scenario As DRAVOLIORenderVerificationScenario, bitmap As SKBitmap) As DRAVOLIORenderSnapshotResult
            ' A null scenario throws next, from GetCurrentPath, before anything is written.
            If bitmap Is Nothing Then Throw New ArgumentNullException(NameOf(bitmap))
            Dim currentPath As String = GetCurrentPath(scenario)
            Directory.CreateDirectory(CurrentDirectory)
            Using image As SKImage = SKImage.FromBitmap(bitmap)
                Using data As SKData = image.Encode(SKEncodedImageFormat.Png, 100)
                    ' Encode returns Nothing when SkiaSharp cannot encode the image; that case is
                    ' turned into an IOException naming the scenario.
                    If data Is Nothing Then Throw New IOException("The capture could not be encoded as PNG: " & scenario.Id)
                    ' The hash comes from the same bytes that are written, so the snapshot's Hash
                    ' matches the file on disk and a later ComputeBaselineFileHash of a copied
                    ' baseline.
                    Dim bytes As Byte() = data.ToArray()
                    File.WriteAllBytes(currentPath, bytes)
                    Return New DRAVOLIORenderSnapshotResult(scenario, currentPath, ComputeHash(bytes))
                End Using
            End Using
        End Function

        ''' <summary>Copies the saved current PNG to the scenario's baseline, replacing any old one.</summary>
        Friend Function SaveBaselineFromCurrent(scenario As DRAVOLIORenderVerificationScenario, currentPng As DRAVOLIORenderSnapshotResult) As DRAVOLIORenderSnapshotResult
            ' The file at currentPng.Path must still exist, or File.Copy throws. The destination
            ' comes from the scenario argument, not from currentPng.Scenario.
            If currentPng Is Nothing Then Throw New ArgumentNullException(NameOf(currentPng))
            Dim baselinePath As String = GetBaselinePath(scenario)
            Directory.CreateDirectory(BaselineDirectory)
            File.Copy(currentPng.Path, baselinePath, True)
            ' The hash is reused rather than read back. It matches the baseline only while the
            ' current file is unchanged since SaveCurrent.
            Return New DRAVOLIORenderSnapshotResult(scenario, baselinePath, currentPng.Hash)
        End Function

        ''' <summary>The hash of the baseline file, or an empty string when there is none.</summary>
        Friend Function ComputeBaselineFileHash(scenario As DRAVOLIORenderVerificationScenario) As String
            Dim baselinePath As String = GetBaselinePath(scenario)
            ' An empty string never equals a 64-character hash, so comparing it with a snapshot
            ' hash reports a missing baseline as a mismatch.
            If Not File.Exists(baselinePath) Then Return String.Empty
            Return ComputeHash(File.ReadAllBytes(baselinePath))
        End Function

        ''' <summary>The decoded baseline (disposed by the caller), or Nothing when missing or unreadable.</summary>
        Friend Function LoadBaseline(scenario As DRAVOLIORenderVerificationScenario) As SKBitmap
            Return LoadPng(GetBaselinePath(scenario))
        End Function

        Friend Shared Function LoadPng(pngPath As String) As SKBitmap
            ' A null or empty path, or a missing file, returns Nothing without calling the
            ' decoder. The method is Shared so callers can load current captures by path.
            If String.IsNullOrEmpty(pngPath) OrElse Not File.Exists(pngPath) Then Return Nothing
            Return SKBitmap.Decode(pngPath)
        End Function

        ''' <summary>The scenario id with characters that a file name forbids replaced by "_", plus ".png".</summary>
        Private Shared Function GetFileName(scenario As DRAVOLIORenderVerificationScenario) As String
            If scenario Is Nothing Then Throw New ArgumentNullException(NameOf(scenario))
            ' An empty id becomes "scenario.png", so every scenario with an empty id shares one
            ' file.
            Dim name As String = If(scenario.Id.Length = 0, "scenario", scenario.Id)
            ' For example, on Windows the id "Button:Hover" becomes "Button_Hover.png". Ids that
            ' differ only in forbidden characters map to the same file.
            For Each invalidCharacter As Char In Path.GetInvalidFileNameChars()
                name = name.Replace(invalidCharacter, "_"c)
            Next
            Return name & ".png"
        End Function

        Private Shared Function ComputeHash(bytes As Byte()) As String
            Using sha As SHA256 = SHA256.Create()
                Dim hash As Byte() = sha.ComputeHash(bytes)
                ' SHA-256 gives 32 bytes, and each byte becomes two lowercase hex digits (10
                ' becomes "0a"), giving 64 characters.
                Dim text As New StringBuilder(hash.Length * 2)
                For Each value As Byte In hash
                    text.Append(value.ToString("x2", Globalization.CultureInfo.InvariantCulture))
                Next
                Return text.ToString()
            End Using
        End Function

    End Class

End Namespace
