' Holds an immutable snapshot of what a file explorer surface ended with: the selected item or
' items, the current folder and two forms of the current path. The constructor replaces null
' inputs, so SelectedItems is never Nothing and both paths are at least empty strings.
' SelectedItem and CurrentFolder may still be Nothing. FromFloatResult maps the FloatRuntime
' result field by field, and a missing result becomes a fully empty snapshot.
Imports Privarex.UI.Components

Namespace Application
Public NotInheritable Class DRAVOLIOApplicationFileExplorerResult
    Private ReadOnly _SelectedItem As DRAVOLIOFileExplorerItem
    Private ReadOnly _SelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
    Private ReadOnly _CurrentFolder As DRAVOLIOFileExplorerItem
    Private ReadOnly _CurrentPath As String
    Private ReadOnly _CurrentDisplayPath As String

    Friend Sub New(selectedItem As DRAVOLIOFileExplorerItem,
                   selectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem),
                   currentFolder As DRAVOLIOFileExplorerItem,
                   currentPath As String,
                   currentDisplayPath As String)
        _SelectedItem = selectedItem
        ' A non-null list is stored as the same reference the caller passed in. Only Nothing is
        ' replaced, with a new empty list.
        _SelectedItems = If(selectedItems, New List(Of DRAVOLIOFileExplorerItem)())
        _CurrentFolder = currentFolder
        _CurrentPath = If(currentPath, String.Empty)
        _CurrentDisplayPath = If(currentDisplayPath, String.Empty)
    End Sub

    Public ReadOnly Property SelectedItem As DRAVOLIOFileExplorerItem
        Get
            Return _SelectedItem
        End Get
    End Property

    Public ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
        Get
            Return _SelectedItems
        End Get
    End Property

    Public ReadOnly Property CurrentFolder As DRAVOLIOFileExplorerItem
        Get
            Return _CurrentFolder
        End Get
    End Property

    Public ReadOnly Property CurrentPath As String
        Get
            Return _CurrentPath
        End Get
    End Property

    Public ReadOnly Property CurrentDisplayPath As String
        Get
            Return _CurrentDisplayPath
        End Get
    End Property

    Friend Shared Function FromFloatResult(result As Privarex.UI.FloatRuntime.DRAVOLIOFileExplorerFloatResult) As DRAVOLIOApplicationFileExplorerResult
        If result Is Nothing Then
            ' A missing FloatRuntime result still yields a usable object: no selection, no folder
            ' and empty paths.
            Return New DRAVOLIOApplicationFileExplorerResult(Nothing, New List(Of DRAVOLIOFileExplorerItem)(), Nothing, String.Empty, String.Empty)
        End If

        ' Any null field in the FloatRuntime result is normalized by the constructor, just as in
        ' the empty case above.
        Return New DRAVOLIOApplicationFileExplorerResult(
            result.SelectedItem,
            result.SelectedItems,
            result.CurrentFolder,
            result.CurrentPath,
            result.CurrentDisplayPath)
    End Function
End Class
End Namespace
