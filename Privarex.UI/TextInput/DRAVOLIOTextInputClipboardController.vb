' Moves text between an input's selection and a clipboard service, and hands every text change to
' a DRAVOLIOTextInputController so the change goes through that controller's command and undo
' path. Copy and cut read the selection from the given state. Paste asks the caller for the
' remaining capacity and an optional normalizer, then passes the result to PasteText. Each method
' returns False and does nothing when an argument is missing, when a read-only flag applies, or
' when there is no text to move.
Imports Privarex.UI.Services

Namespace TextInput

    Friend NotInheritable Class DRAVOLIOTextInputClipboardController
        Private _service As IMASClipboardService = New DRAVOLIOWinFormsClipboardService()

        Friend Sub New()
        End Sub

        Friend Property Service As IMASClipboardService
            Get
                Return _service
            End Get
            Set(value As IMASClipboardService)
                ' Assigning Nothing installs a fresh WinForms-backed service, so the getter never
                ' returns Nothing after a set.
                _service = If(value, CType(New DRAVOLIOWinFormsClipboardService(), IMASClipboardService))
            End Set
        End Property

        Friend Function CopySelection(state As DRAVOLIOTextInputState) As Boolean
            If state Is Nothing Then Return False

            Dim selected As String = If(state.SelectedText, String.Empty)
            If String.IsNullOrEmpty(selected) Then Return False
            If _service IsNot Nothing Then _service.SetText(selected)
            Return False
        End Function

        Friend Function CutSelection(state As DRAVOLIOTextInputState, controller As DRAVOLIOTextInputController, isReadOnly As Boolean) As Boolean
            If state Is Nothing OrElse controller Is Nothing Then Return False
            If isReadOnly Then Return False

            Dim selected As String = If(state.SelectedText, String.Empty)
            If String.IsNullOrEmpty(selected) Then Return False
            ' The clipboard is written before the delete runs, so the selection stays copied even
            ' when the delete reports no change.
            If _service IsNot Nothing Then _service.SetText(selected)
            ' The result is whether the deletion changed the text.
            Return controller.DeleteSelection()
        End Function

        Friend Function PasteClipboard(controller As DRAVOLIOTextInputController,
                                       isReadOnly As Boolean,
                                       getRemainingCapacity As Func(Of Integer),
                                       normalizeIncomingText As Func(Of String, Integer, String)) As Boolean
            If controller Is Nothing Then Return False
            If isReadOnly Then Return False

            If _service Is Nothing OrElse Not _service.HasText() Then Return False

            ' A missing capacity callback counts as zero room, and zero room ends the paste.
            Dim maxInsert As Integer = If(getRemainingCapacity Is Nothing, 0, getRemainingCapacity())
            If maxInsert = 0 Then Return False

            Dim rawText As String = If(_service.GetText(), String.Empty)
            ' The normalizer receives the raw clipboard text and the room left, for example 3
            ' characters. If it returns Nothing, the text becomes empty and the paste is
            ' cancelled.
            Dim sanitized As String = If(normalizeIncomingText Is Nothing,
                                         If(rawText, String.Empty),
                                         If(normalizeIncomingText(rawText, maxInsert), String.Empty))
            If sanitized.Length = 0 Then Return False

            Return controller.PasteText(sanitized)
        End Function
    End Class
End Namespace
