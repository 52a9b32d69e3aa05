' Builds the top of the picker's tree: a single "This PC" root node and its ordered child list.
' BuildChildren lists the user's special folders first, then a "This PC" node, then the drive
' roots from the injected provider, and last the virtual Network, Control Panel and Recycle Bin
' nodes. Virtual nodes carry an empty FullPath, so FileSystemEntryChildrenLoader returns no
' children for them. When the provider or a path lookup fails, the exception goes to
' DRAVOLIOExceptionSilencer and the list is still returned without that part.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.IO
Imports Privarex.UI.Diagnostics

Namespace FileSystem
Friend NotInheritable Class FileSystemComputerRootBuilder
    Private ReadOnly _provider As IFileSystemProvider

    Friend Sub New()
        Me.New(New LocalFileSystemProvider())
    End Sub

    Friend Sub New(provider As IFileSystemProvider)
        ' A null provider falls back to the local file system provider, so _provider is never
        ' Nothing.
        _provider = If(provider, New LocalFileSystemProvider())
    End Sub

    Friend Function Build(includeSpecialFolders As Boolean, includeDrives As Boolean) As FileSystemEntry
        Return New FileSystemEntry() With {
            .Name = "This PC",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.Computer
        }
    End Function

    Friend Function BuildChildren(includeSpecialFolders As Boolean, includeDrives As Boolean) As List(Of FileSystemEntry)
        Dim result As New List(Of FileSystemEntry)()

        ' Each special folder is added only if its path resolves to non-blank text, so a missing
        ' folder just leaves a gap.
        If includeSpecialFolders Then
            AddSpecialFolderPath(result, "Desktop",
                                 Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                 FileSystemEntryType.Desktop)

            AddSpecialFolderPath(result, "Documents",
                                 Environment.GetFolderPath(Environment.SpecialFolder.Personal),
                                 FileSystemEntryType.Documents)

            AddSpecialFolderPath(result, "Downloads",
                                 GetDownloadsPath(),
                                 FileSystemEntryType.Downloads)

            AddSpecialFolderPath(result, "User Profile",
                                 Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
                                 FileSystemEntryType.UserProfile)
        End If

        result.Add(New FileSystemEntry() With {
            .Name = "This PC",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.Computer
        })

        ' A failing call or a null drive list is skipped, and the special folders and virtual
        ' nodes stay in place.
        If includeDrives Then
            Try
                Dim drives As List(Of FileSystemEntry) = _provider.GetRoots()

                If drives IsNot Nothing Then
                    result.AddRange(drives)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    NameOf(BuildChildren)
                )
            End Try
        End If

        ' These virtual nodes are always appended last, whether or not drives or special folders
        ' were included.
        result.Add(New FileSystemEntry() With {
            .Name = "Network",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.Network
        })
        result.Add(New FileSystemEntry() With {
            .Name = "Control Panel",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.ControlPanel
        })
        result.Add(New FileSystemEntry() With {
            .Name = "Recycle Bin",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.RecycleBin
        })

        Return result
    End Function

    Private Shared Sub AddSpecialFolderPath(result As List(Of FileSystemEntry),
                                            displayName As String,
                                            path As String,
                                            entryType As FileSystemEntryType)
        ' Blank paths are skipped, and a null display name becomes an empty name.
        If result Is Nothing OrElse String.IsNullOrWhiteSpace(path) Then Return

        result.Add(New FileSystemEntry() With {
            .Name = If(displayName, String.Empty),
            .FullPath = path,
            .EntryType = entryType
        })
    End Sub

    Private Shared Function GetDownloadsPath() As String
        Try
            Dim userProfile As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            If String.IsNullOrWhiteSpace(userProfile) Then
                Return String.Empty
            End If

            ' The path is derived from the profile rather than looked up directly; for example a
            ' profile of C:\Users\me gives C:\Users\me\Downloads, and the folder is not checked
            ' for existence.
            Return Path.Combine(userProfile, "Downloads")
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                Nothing,
                NameOf(GetDownloadsPath)
            )
            ' Any lookup failure yields an empty string, which AddSpecialFolderPath then skips.
            Return String.Empty
        End Try
    End Function
End Class
End Namespace
