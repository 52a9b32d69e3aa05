' Holds the string command identifiers for the file explorer context menu. Item commands share the
' "fileExplorer.item." prefix, and the paste command uses "fileExplorer.folder." because it acts
' on a folder rather than on a selected item.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Components

    ''' <summary>
    ''' Centralizes command identifiers used by the file explorer context menu system.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerContextMenuCommands

        ''' <summary>
        ''' The private constructor prevents instances, so the class is used only through its
        ''' constants.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Const Open As String = "fileExplorer.item.open"
        Friend Const OpenInWindows As String = "fileExplorer.item.openInWindows"

        Friend Const Cut As String = "fileExplorer.item.cut"
        Friend Const Copy As String = "fileExplorer.item.copy"
        Friend Const CopyPath As String = "fileExplorer.item.copyPath"

        Friend Const Rename As String = "fileExplorer.item.rename"
        Friend Const Delete As String = "fileExplorer.item.delete"

        Friend Const Properties As String = "fileExplorer.item.properties"

        Friend Const Paste As String = "fileExplorer.folder.paste"

    End Class

End Namespace
