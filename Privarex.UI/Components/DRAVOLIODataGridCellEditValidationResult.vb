' Describes whether a cell edit may be committed, with a message when it may not. Instances come
' only from the shared Success value or from Failure, because the constructor is private.
Namespace Components
''' <summary>
''' Represents cell-edit validation outcome used during commit pipeline.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridCellEditValidationResult
    Friend ReadOnly Property IsValid As Boolean
    Friend ReadOnly Property Message As String

    Private Shared _Success As New DRAVOLIODataGridCellEditValidationResult(True, String.Empty)

    Private Sub New(isValid As Boolean, message As String)
        Me.IsValid = isValid
        Me.Message = If(message, String.Empty)
    End Sub

    Friend Shared ReadOnly Property Success As DRAVOLIODataGridCellEditValidationResult
        Get
            Return _Success
        End Get
    End Property

    Friend Shared Function Failure(message As String) As DRAVOLIODataGridCellEditValidationResult
        ' A null or whitespace-only message is replaced with a fixed default, so a failure always
        ' carries non-empty text.
        Dim resolvedMessage As String = If(message, String.Empty).Trim()
        If resolvedMessage.Length = 0 Then
            resolvedMessage = "The value cannot be committed."
        End If
        Return New DRAVOLIODataGridCellEditValidationResult(False, resolvedMessage)
    End Function
End Class
End Namespace
