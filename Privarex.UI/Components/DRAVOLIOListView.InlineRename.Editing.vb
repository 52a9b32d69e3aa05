' Implements a single inline-rename session, with its state held in the _inlineRename* fields:
' target index, original and edited text, caret, selection, editor rectangle and last error.
' BeginInlineRename opens a session after discarding any previous one and makes the target the
' single selection. While the session is active, the list view's mouse, key and text handlers
' forward input here. CommitInlineRename trims and validates the edit, lets InlineRenameCommitted
' handlers veto it, and writes the item's Text on success. A failed commit keeps the session open,
' with an error message and the whole text selected, while CancelInlineRename(Boolean) resets
' every session field.
#Region "Imports"

Imports System
Imports System.IO
Imports System.Windows.Forms
Imports SkiaSharp

#End Region

Namespace Components
Partial Public NotInheritable Class DRAVOLIOListView

#Region "Inline Rename - Properties"

    Public ReadOnly Property IsInlineRenameActive As Boolean
        Get
            Return _inlineRenameActive
        End Get
    End Property

    ''' <summary>
    ''' Reads −1 whenever no session is active, whatever index is still stored.
    ''' </summary>
    Public ReadOnly Property InlineRenameIndex As Integer
        Get
            If Not _inlineRenameActive Then Return -1
            Return _inlineRenameIndex
        End Get
    End Property

#End Region

#Region "Inline Rename - Public Commands"

    ''' <summary>
    ''' Resolves the item to its index. An index outside the list is rejected by the index overload.
    ''' </summary>
    Public Function BeginInlineRename(item As DRAVOLIOListViewItem, Optional selectNameWithoutExtension As Boolean = True) As Boolean
        If item Is Nothing Then Return False
        Return BeginInlineRename(IndexOfItem(item), selectNameWithoutExtension)
    End Function

    ''' <summary>
    ''' Refuses out-of-range indexes, null items, non-selectable items and group headers. In each of
    ''' those cases it returns False and leaves any existing session untouched.
    ''' </summary>
    Public Function BeginInlineRename(itemIndex As Integer, Optional selectNameWithoutExtension As Boolean = True) As Boolean
        If itemIndex < 0 OrElse itemIndex >= _items.Count Then
            Return False
        End If

        Dim item As DRAVOLIOListViewItem = _items(itemIndex)
        If item Is Nothing Then Return False
        If Not item.IsSelectable Then Return False
        If item.IsGroupHeader Then Return False

        ' Any previous session is discarded without committing, so its unsaved edit is lost.
        CancelInlineRename(False)

        _inlineRenameActive = True
        _inlineRenameIndex = itemIndex
        ' A null Text is treated as an empty name. The caret set just after is then moved by the
        ' initial selection.
        _inlineRenameOriginalText = If(item.Text, String.Empty)
        _inlineRenameText = _inlineRenameOriginalText
        _inlineRenameCaretIndex = _inlineRenameText.Length
        _inlineRenameLastErrorText = String.Empty
        SelectInlineRenameInitialText(selectNameWithoutExtension)

        ' The renamed item becomes the single selection unless it already is the selected primary
        ' item.
        If Not _selection.IsSelected(itemIndex) OrElse SelectedIndex <> itemIndex Then
            If SelectSingle(itemIndex) Then
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End If
        End If

        EnsureSelectedVisible()
        RequestFocus()
        InvalidateVisual()
        Return True
    End Function

    Public Sub CancelInlineRename()
        CancelInlineRename(False)
    End Sub

#End Region

#Region "Inline Rename - Input"

    ''' <summary>
    ''' Clicks count as inside the editor only once its rectangle exceeds 1 px in both dimensions;
    ''' an Empty rectangle counts as outside. A left click inside moves the caret, and a right click
    ''' inside is simply consumed. A left click outside commits and is consumed even if the commit
    ''' fails. A right click outside cancels and returns False, so the list can go on to handle it.
    ''' </summary>
    Private Function HandleInlineRenameMouseDown(ctx As Theming.DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If Not _inlineRenameActive Then Return False
        Select Case button
            Case CInt(MouseButtons.Left), CInt(MouseButtons.Right)
                If _inlineRenameEditorRectPx.Width > 1.0F AndAlso _inlineRenameEditorRectPx.Height > 1.0F AndAlso _inlineRenameEditorRectPx.Contains(ptPx.X, ptPx.Y) Then
                    If button = CInt(MouseButtons.Left) Then
                        MoveInlineRenameCaretFromPoint(ctx, ptPx)
                    End If
                    Return True
                End If

                If button = CInt(MouseButtons.Left) Then
                    CommitInlineRename()
                    Return True
                End If

                CancelInlineRename(False)
                Return False

        End Select

        Return False
    End Function

    ''' <summary>
    ''' Enter commits, and a failed commit leaves the session open. Escape cancels. Space is
    ''' inserted here as text. Unhandled keys return True when Ctrl is held and False otherwise.
    ''' </summary>
    Private Function HandleInlineRenameKeyDown(ctx As Theming.DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        If Not _inlineRenameActive Then Return False

        Dim ctrl As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
        Dim shift As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

        Select Case keyCode
            Case Keys.Enter
                CommitInlineRename()
                Return True

            Case Keys.Escape
                CancelInlineRename(False)
                Return True

            Case Keys.Space
                ReplaceInlineRenameSelection(" ")
                Return True

            Case Keys.A
                If ctrl Then
                    SelectInlineRenameRange(0, _inlineRenameText.Length)
                    InvalidateVisual()
                    Return True
                End If

            Case Keys.C
                If ctrl Then
                    CopyInlineRenameSelectionToClipboard(False)
                    Return True
                End If

            Case Keys.X
                If ctrl Then
                    CopyInlineRenameSelectionToClipboard(True)
                    Return True
                End If

            Case Keys.V
                If ctrl Then
                    PasteInlineRenameTextFromClipboard()
                    Return True
                End If

            Case Keys.Left
                MoveInlineRenameCaret(-1, shift)
                Return True

            Case Keys.Right
                MoveInlineRenameCaret(1, shift)
                Return True

            Case Keys.Home
                SetInlineRenameCaret(0, shift)
                Return True

            Case Keys.End
                SetInlineRenameCaret(_inlineRenameText.Length, shift)
                Return True

            Case Keys.Back
                BackspaceInlineRenameText()
                Return True

            Case Keys.Delete
                DeleteInlineRenameText()
                Return True
        End Select

        Return ctrl
    End Function

    ''' <summary>
    ''' Null or empty input is consumed without change. CR and LF are removed so the name stays on
    ''' one line: "ab" followed by CRLF inserts "ab", and input made only of line breaks changes
    ''' nothing.
    ''' </summary>
    Private Function HandleInlineRenameTextInput(text As String) As Boolean
        If Not _inlineRenameActive Then Return False

        Dim value As String = If(text, String.Empty)
        If value.Length = 0 Then Return True

        value = value.Replace(ChrW(13), String.Empty).Replace(ChrW(10), String.Empty)
        If value.Length = 0 Then Return True

        ReplaceInlineRenameSelection(value)
        Return True
    End Function

#End Region

#Region "Inline Rename - Editing"

    ''' <summary>
    ''' Returns True when the session ends, whether the name was unchanged or applied. Returns False
    ''' when the session stays open with an error, or when it was cancelled because the target
    ''' vanished or became unselectable.
    ''' </summary>
    Private Function CommitInlineRename() As Boolean
        If Not _inlineRenameActive Then Return False

        Dim index As Integer = _inlineRenameIndex
        If index < 0 OrElse index >= _items.Count Then
            CancelInlineRename(False)
            Return False
        End If

        Dim item As DRAVOLIOListViewItem = _items(index)
        If item Is Nothing OrElse Not item.IsSelectable Then
            CancelInlineRename(False)
            Return False
        End If

        ' Validation uses trimmed text, so "   " is rejected as empty and a valid name is stored
        ' without surrounding spaces.
        Dim newText As String = If(_inlineRenameText, String.Empty).Trim()
        If newText.Length = 0 Then
            _inlineRenameLastErrorText = "Name cannot be empty."
            SelectInlineRenameRange(0, _inlineRenameText.Length)
            InvalidateVisual()
            Return False
        End If

        Dim oldText As String = _inlineRenameOriginalText
        ' The comparison is ordinal, so a case-only change such as "Report.txt" to "report.txt"
        ' counts as a rename and raises the event.
        If String.Equals(newText, oldText, StringComparison.Ordinal) Then
            CancelInlineRename(False)
            Return True
        End If

        ' Handlers may set Cancel and ErrorMessage to reject the name.
        Dim e As New DRAVOLIOListViewInlineRenameCommittedEventArgs(index, item, oldText, newText)
        RaiseEvent InlineRenameCommitted(Me, e)

        If e.Cancel Then
            _inlineRenameLastErrorText = If(e.ErrorMessage, String.Empty)
            If _inlineRenameLastErrorText.Length = 0 Then
                _inlineRenameLastErrorText = "Rename failed."
            End If

            SelectInlineRenameRange(0, _inlineRenameText.Length)
            RequestFocus()
            InvalidateVisual()
            Return False
        End If

        ' The slot is rechecked by index and reference because handlers may have changed the list.
        ' If the item moved, Text is not written but the session still ends.
        If index >= 0 AndAlso index < _items.Count AndAlso ReferenceEquals(_items(index), item) Then
            item.Text = newText
        End If

        CancelInlineRename(True)
        Return True
    End Function

    ''' <summary>
    ''' Safe to call repeatedly: it returns early when no session is active. Otherwise it resets
    ''' every session field to its inactive value and repaints.
    ''' </summary>
    Private Sub CancelInlineRename(commit As Boolean)
        If Not _inlineRenameActive Then Return

        _inlineRenameActive = False
        _inlineRenameIndex = -1
        _inlineRenameOriginalText = String.Empty
        _inlineRenameText = String.Empty
        _inlineRenameCaretIndex = 0
        _inlineRenameSelectionStart = -1
        _inlineRenameSelectionLength = 0
        _inlineRenameEditorRectPx = SKRect.Empty
        _inlineRenameLastErrorText = String.Empty
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Selects the base name: for "report.final.txt", the ".txt" extension has length 4, so the
    ''' first 12 characters are selected. When the extension is the whole text, as in ".config", the
    ''' entire text is selected. If Path.GetExtension throws, the whole text is selected. The caret
    ''' ends at the end of the selection.
    ''' </summary>
    Private Sub SelectInlineRenameInitialText(selectNameWithoutExtension As Boolean)
        Dim selectLength As Integer = _inlineRenameText.Length

        If selectNameWithoutExtension AndAlso selectLength > 0 Then
            Try
                Dim extension As String = Path.GetExtension(_inlineRenameText)
                If Not String.IsNullOrEmpty(extension) AndAlso extension.Length < _inlineRenameText.Length Then
                    selectLength = _inlineRenameText.Length - extension.Length
                End If
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(SelectInlineRenameInitialText), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\List\ListView\InlineRename\DRAVOLIOListView.InlineRename.Editing.vb", 31)
                selectLength = _inlineRenameText.Length
            End Try
        End If

        SelectInlineRenameRange(0, selectLength)
        _inlineRenameCaretIndex = selectLength
    End Sub

#End Region

End Class
End Namespace
