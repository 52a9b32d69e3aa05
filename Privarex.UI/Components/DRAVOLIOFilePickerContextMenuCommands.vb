' Holds the string identifiers for the file picker's context menu commands. The private
' constructor stops anyone from making an instance, so the constants can only be reached through
' the class name.
Namespace Components
Friend NotInheritable Class DRAVOLIOFilePickerContextMenuCommands
    Friend Const Open As String = "filePicker.open"
    Friend Const OpenInWindows As String = "filePicker.openInWindows"
    Friend Const Cut As String = "filePicker.cut"
    Friend Const Copy As String = "filePicker.copy"
    Friend Const CopyPath As String = "filePicker.copyPath"
    Friend Const Paste As String = "filePicker.paste"
    Friend Const Rename As String = "filePicker.rename"
    Friend Const Delete As String = "filePicker.delete"
    Friend Const Properties As String = "filePicker.properties"
    Friend Const Refresh As String = "filePicker.refresh"

    Private Sub New()
    End Sub
End Class
End Namespace
