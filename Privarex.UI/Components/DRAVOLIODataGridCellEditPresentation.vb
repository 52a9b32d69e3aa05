' Holds an immutable snapshot of an in-progress cell edit: the target address, the edit text, the
' caret and selection, and the dirty and validation flags. The constructor clamps every position
' into the text, so readers can index the text without their own range checks.
Namespace Components
Friend NotInheritable Class DRAVOLIODataGridCellEditPresentation

    Friend ReadOnly Property RowIndex As Integer
    Friend ReadOnly Property ColumnIndex As Integer
    Friend ReadOnly Property Text As String
    Friend ReadOnly Property CaretIndex As Integer
    Friend ReadOnly Property SelectionStart As Integer
    Friend ReadOnly Property SelectionLength As Integer
    Friend ReadOnly Property IsDirty As Boolean
    Friend ReadOnly Property HasValidationError As Boolean
    Friend ReadOnly Property ValidationMessage As String

    Friend Sub New(rowIndex As Integer, columnIndex As Integer, text As String, caretIndex As Integer, selectionStart As Integer, selectionLength As Integer, isDirty As Boolean, hasValidationError As Boolean, validationMessage As String)
        Me.RowIndex = rowIndex
        Me.ColumnIndex = columnIndex
        Me.Text = If(text, String.Empty)
        ' The caret and selection start are clamped to 0..Text.Length, and the length to what
        ' remains after the start. For text "abc" with start 5 and length 2, the result is start 3
        ' and length 0, so HasSelection is False.
        Me.CaretIndex = Math.Max(0, Math.Min(Me.Text.Length, caretIndex))
        Me.SelectionStart = Math.Max(0, Math.Min(Me.Text.Length, selectionStart))
        Me.SelectionLength = Math.Max(0, Math.Min(Me.Text.Length - Me.SelectionStart, selectionLength))
        Me.IsDirty = isDirty
        Me.HasValidationError = hasValidationError
        Me.ValidationMessage = If(validationMessage, String.Empty)
    End Sub

    Friend ReadOnly Property IsValid As Boolean
        Get
            Return Me.RowIndex >= 0 AndAlso Me.ColumnIndex >= 0
        End Get
    End Property

    Friend ReadOnly Property HasSelection As Boolean
        Get
            Return Me.SelectionLength > 0
        End Get
    End Property
End Class
End Namespace
