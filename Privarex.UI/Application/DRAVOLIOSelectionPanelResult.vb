' Holds the outcome of a selection panel: the command that closed it, a cancelled flag, the
' selected keys and items, and the caller's user state. The constructor replaces Nothing lists
' with empty ones and a Nothing CommandId with an empty string, so these properties never return
' Nothing. Cancel builds the empty, cancelled form.
Namespace Application
Friend NotInheritable Class DRAVOLIOSelectionPanelResult
    ''' 選択結果の文字列キー。
    Private ReadOnly _selectedKeys As IReadOnlyList(Of String)

    ''' 選択結果の完全なアイテム情報。
    Private ReadOnly _selectedItems As IReadOnlyList(Of DRAVOLIOSelectionPanelItem)

    Friend ReadOnly Property CommandId As String
    Friend ReadOnly Property Cancelled As Boolean
    Friend ReadOnly Property UserState As Object

    Friend Sub New(commandId As String,
                   cancelled As Boolean,
                   selectedKeys As IReadOnlyList(Of String),
                   selectedItems As IReadOnlyList(Of DRAVOLIOSelectionPanelItem),
                   Optional userState As Object = Nothing)
        Me.CommandId = If(commandId, String.Empty)
        Me.Cancelled = cancelled
        ' Lists that are given are stored by reference, not copied, so a caller that keeps a
        ' changeable list can still change what this result reports.
        If selectedKeys Is Nothing Then Me._selectedKeys = New List(Of String)() Else Me._selectedKeys = selectedKeys
        If selectedItems Is Nothing Then Me._selectedItems = New List(Of DRAVOLIOSelectionPanelItem)() Else Me._selectedItems = selectedItems
        Me.UserState = userState
    End Sub

    Friend ReadOnly Property SelectedKeys As IReadOnlyList(Of String)
        Get
            Return _selectedKeys
        End Get
    End Property

    Friend ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOSelectionPanelItem)
        Get
            Return _selectedItems
        End Get
    End Property

    ''' <summary>
    ''' Only the keys are counted; a result with items but no keys reports False.
    ''' </summary>
    Friend ReadOnly Property HasSelection As Boolean
        Get
            Return _selectedKeys IsNot Nothing AndAlso _selectedKeys.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Cancel gives an empty CommandId, Cancelled True and two empty lists, so HasSelection is
    ''' False.
    ''' </summary>
    Friend Shared Function Cancel(Optional userState As Object = Nothing) As DRAVOLIOSelectionPanelResult
        Return New DRAVOLIOSelectionPanelResult(
            String.Empty,
            True,
            New List(Of String)(),
            New List(Of DRAVOLIOSelectionPanelItem)(),
            userState)
    End Function
End Class
End Namespace
