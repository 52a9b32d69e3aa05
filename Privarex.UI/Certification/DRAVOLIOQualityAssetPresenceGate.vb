Imports System.IO

Namespace Certification

    ''' <summary>
    ''' Which required project and quality assets exist under a project root.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityAssetPresenceReport

        ''' <summary>
        ''' Null sequences become empty lists, so a report with no required and no missing assets
        ''' has the status Verified.
        ''' </summary>
        Friend Sub New(projectRoot As String, requiredAssets As IEnumerable(Of String), missingAssets As IEnumerable(Of String))
            Me.RequiredAssets = If(requiredAssets, Enumerable.Empty(Of String)()).ToList().AsReadOnly()
            Me.MissingAssets = If(missingAssets, Enumerable.Empty(Of String)()).ToList().AsReadOnly()
        End Sub

        Friend ReadOnly Property RequiredAssets As IReadOnlyList(Of String)
        Friend ReadOnly Property MissingAssets As IReadOnlyList(Of String)

        Friend ReadOnly Property RequiredAssetCount As Integer
            Get
                Return RequiredAssets.Count
            End Get
        End Property

        Friend ReadOnly Property MissingAssetCount As Integer
            Get
                Return MissingAssets.Count
            End Get
        End Property

        Friend ReadOnly Property HasMissingAssets As Boolean
            Get
                Return MissingAssets.Count > 0
            End Get
        End Property

        Friend ReadOnly Property Status As DRAVOLIOQualityAssetPresenceStatus
            Get
                ' The status depends only on whether anything is missing; the number of required
                ' assets plays no part.
                Return If(HasMissingAssets, DRAVOLIOQualityAssetPresenceStatus.MissingAssets, DRAVOLIOQualityAssetPresenceStatus.Verified)
            End Get
        End Property

        ''' <summary>One line per missing asset, naming its relative path.</summary>
        Friend Function CreateMissingAssetList() As IReadOnlyList(Of String)
            ' Each line names the relative path as recorded by the gate, for example "Missing
            ' asset: Quality/" for a folder.
            Return MissingAssets.Select(Function(a) "Missing asset: " & a).ToList().AsReadOnly()
        End Function

    End Class

    ''' <summary>
    ''' Checks that the project file and the folders of the quality chain (architecture,
    ''' certification, quality and verification sources) exist under the project root.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityAssetPresenceGate

        Private Shared ReadOnly RequiredFiles As String() = {"Privarex.UI.vbproj"}
        Private Shared ReadOnly RequiredFolders As String() = {"Architecture", "Certification", "Quality", "Verification"}

        Private Sub New()
        End Sub

        Friend Shared Function Evaluate(projectRoot As String) As DRAVOLIOQualityAssetPresenceReport
            ' Only a blank root throws. A root that does not exist is accepted, and every required
            ' asset is then reported missing.
            If String.IsNullOrWhiteSpace(projectRoot) Then Throw New ArgumentException("A project root is required.", NameOf(projectRoot))

            Dim required As New List(Of String)()
            Dim missing As New List(Of String)()
            ' Files are listed before folders, so RequiredAssets always reads the project file
            ' first, then the four folders, five entries in all.
            For Each relative In RequiredFiles
                required.Add(relative)
                If Not File.Exists(Path.Combine(projectRoot, relative)) Then missing.Add(relative)
            Next
            For Each relative In RequiredFolders
                ' The trailing "/" marks folders in both lists, so "Quality/" cannot be confused
                ' with a file called "Quality".
                required.Add(relative & "/")
                ' A folder counts only if it directly holds at least one .vb file. An empty
                ' folder, or one whose sources lie only in subfolders, is reported missing like an
                ' absent one.
                If Not Directory.Exists(Path.Combine(projectRoot, relative)) OrElse
                   Not Directory.EnumerateFiles(Path.Combine(projectRoot, relative), "*.vb").Any() Then
                    missing.Add(relative & "/")
                End If
            Next

            Return New DRAVOLIOQualityAssetPresenceReport(projectRoot, required, missing)
        End Function

    End Class

End Namespace
