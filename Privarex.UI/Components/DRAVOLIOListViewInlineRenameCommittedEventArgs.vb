Namespace Components
''' <summary>
''' Raised before an inline rename is applied. A handler that sets Cancel keeps the editor open
''' and shows ErrorMessage.
''' </summary>
Public NotInheritable Class DRAVOLIOListViewInlineRenameCommittedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Null texts become empty strings.
    ''' </summary>
    Friend Sub New(index As Integer, item As DRAVOLIOListViewItem, originalText As String, newText As String)
        Me.Index = index
        Me.Item = item
        Me.OriginalText = If(originalText, String.Empty)
        Me.NewText = If(newText, String.Empty)
        Me.ErrorMessage = String.Empty
    End Sub

    Public ReadOnly Property Index As Integer
    Public ReadOnly Property Item As DRAVOLIOListViewItem
    Public ReadOnly Property OriginalText As String
    Public ReadOnly Property NewText As String
    Public Property Cancel As Boolean
    Public Property ErrorMessage As String
End Class
End Namespace
