Option Strict On
Option Explicit On

Imports System.Windows.Forms

Namespace Components
''' <summary>
''' Text buffer of one open cell edit: caret, selection, dirty and validation state, and the
''' conversion of the typed text back to the column's value type on commit.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridCellEditSession
    Private ReadOnly _column As DRAVOLIODataGridColumn
    ''' <summary>
    ''' When the column has no value type, TryResolveCommitValue uses the runtime type of this value
    ''' as the target type.
    ''' </summary>
    Private ReadOnly _originalValue As Object
    Private ReadOnly _culture As DRAVOLIODataViewCultureSnapshot
    ''' <summary>
    ''' The original text is formatted once. IsDirty compares the current text to it ordinally, so
    ''' retyping the same characters counts as clean.
    ''' </summary>
    Private ReadOnly _originalText As String
    Private _text As String
    ''' <summary>
    ''' The selection runs between the caret and the anchor in either order. The anchor may lie past
    ''' the caret after Shift+Left. Both stay within 0 to the length of the text.
    ''' </summary>
    Private _caretIndex As Integer
    Private _selectionAnchor As Integer
    Private _validationMessage As String = String.Empty

    Private Sub New(address As DRAVOLIODataGridCellAddress,
                    column As DRAVOLIODataGridColumn,
                    originalValue As Object,
                    culture As DRAVOLIODataViewCultureSnapshot)
        _column = column
        _originalValue = originalValue
        ' With no culture, the Invariant snapshot formats the starting text and converts values on
        ' commit.
        _culture = If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)
        _originalText = _culture.FormatValue(originalValue)
        _text = _originalText
        ' The whole value starts selected, so typing replaces it.
        _selectionAnchor = 0
        ' For an original value of 42, the text is "42" with the anchor at 0 and the caret at 2,
        ' so SelectionStart is 0 and SelectionLength is 2.
        _caretIndex = _text.Length
    End Sub

    ''' <summary>
    ''' Nothing when there is no column to edit.
    ''' </summary>
    Friend Shared Function Begin(address As DRAVOLIODataGridCellAddress,
                                 column As DRAVOLIODataGridColumn,
                                 originalValue As Object,
                                 culture As DRAVOLIODataViewCultureSnapshot) As DRAVOLIODataGridCellEditSession
        If address Is Nothing OrElse column Is Nothing Then Return Nothing
        Return New DRAVOLIODataGridCellEditSession(address, column, originalValue, culture)
    End Function

    Friend ReadOnly Property Text As String
        Get
            Return _text
        End Get
    End Property

    Friend ReadOnly Property CaretIndex As Integer
        Get
            Return _caretIndex
        End Get
    End Property

    Friend ReadOnly Property SelectionStart As Integer
        Get
            ' For caret 1 and anchor 4, the selection starts at 1 and is 3 long.
            Return Math.Min(_caretIndex, _selectionAnchor)
        End Get
    End Property

    Friend ReadOnly Property SelectionLength As Integer
        Get
            Return Math.Abs(_caretIndex - _selectionAnchor)
        End Get
    End Property

    Friend ReadOnly Property HasSelection As Boolean
        Get
            Return SelectionLength > 0
        End Get
    End Property

    Friend ReadOnly Property SelectedText As String
        Get
            Return _text.Substring(SelectionStart, SelectionLength)
        End Get
    End Property

    Friend ReadOnly Property IsDirty As Boolean
        Get
            Return Not String.Equals(_text, _originalText, StringComparison.Ordinal)
        End Get
    End Property

    Friend ReadOnly Property HasValidationError As Boolean
        Get
            Return _validationMessage.Length > 0
        End Get
    End Property

    Friend ReadOnly Property ValidationMessage As String
        Get
            Return _validationMessage
        End Get
    End Property

    Friend Sub SetValidationFailure(message As String)
        ' The message is stored as the Message of a Failure result, the same form
        ' TryResolveCommitValue stores. Editing the text clears it again.
        _validationMessage = DRAVOLIODataGridCellEditValidationResult.Failure(message).Message
    End Sub

    ''' <summary>
    ''' Replaces the selection with text. Control characters are dropped; False when nothing
    ''' printable was given.
    ''' </summary>
    Friend Function InsertText(text As String) As Boolean
        ' Only control characters are filtered out. "a", tab, "b" inserts "ab". A lone line break
        ' returns False and leaves the text and selection untouched.
        Dim printable As New System.Text.StringBuilder()
        For Each ch As Char In If(text, String.Empty)
            If Not Char.IsControl(ch) Then printable.Append(ch)
        Next
        If printable.Length = 0 Then Return False

        ReplaceSelection(printable.ToString())
        Return True
    End Function

    ''' <summary>
    ''' A cell holds one line, so pasted line breaks become spaces.
    ''' </summary>
    Friend Sub PasteText(text As String)
        ' CrLf is replaced first, so a Windows line break becomes one space rather than two. "1",
        ' CrLf, "2" becomes "1 2". Tabs are later dropped by InsertText.
        Dim singleLine As String = If(text, String.Empty).Replace(ControlChars.CrLf, " ").Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c)
        InsertText(singleLine)
    End Sub

    ''' <summary>
    ''' Caret movement, selection and deletion keys. False for keys the session does not use.
    ''' </summary>
    Friend Function HandleKeyDown(keyCode As Keys, controlPressed As Boolean, shiftPressed As Boolean) As Boolean
        Select Case keyCode
            Case Keys.Left
                ' With a selection and no Shift, Left collapses to the selection start instead of
                ' moving one further. With Shift, the caret moves while the anchor stays put.
                ' MoveCaret clamps, so Left at position 0 stays at 0.
                MoveCaret(If(HasSelection AndAlso Not shiftPressed, SelectionStart, _caretIndex - 1), shiftPressed)
            Case Keys.Right
                ' With a selection and no Shift, Right collapses to the selection end, which is
                ' the larger of the caret and the anchor.
                MoveCaret(If(HasSelection AndAlso Not shiftPressed, SelectionStart + SelectionLength, _caretIndex + 1), shiftPressed)
            Case Keys.Home
                MoveCaret(0, shiftPressed)
            Case Keys.End
                MoveCaret(_text.Length, shiftPressed)
            Case Keys.A
                ' Plain A is not handled here and returns False, so the caller can treat it as
                ' typed text. Ctrl+A selects everything.
                If Not controlPressed Then Return False
                _selectionAnchor = 0
                _caretIndex = _text.Length
            Case Keys.Back
                If Not HasSelection Then
                    ' Backspace at position 0 is consumed without a change. Otherwise the anchor
                    ' moves one left, so ReplaceSelection removes the preceding character. For
                    ' "abc" with the caret at 2, the result is "ac" with the caret at 1.
                    If _caretIndex = 0 Then Return True
                    _selectionAnchor = _caretIndex - 1
                End If
                ReplaceSelection(String.Empty)
            Case Keys.Delete
                If Not HasSelection Then
                    ' Delete at the end is consumed without a change. Otherwise the anchor moves
                    ' one right, so the following character goes and the caret stays where it was.
                    If _caretIndex >= _text.Length Then Return True
                    _selectionAnchor = _caretIndex + 1
                End If
                ReplaceSelection(String.Empty)
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Converts the text to the column's value type (or, for an untyped column, to the type of
    ''' the original value). Empty text commits Nothing, except for text columns. On failure the
    ''' session keeps a validation message and stays open.
    ''' </summary>
    Friend Function TryResolveCommitValue(ByRef value As Object, ByRef validation As DRAVOLIODataGridCellEditValidationResult) As Boolean
        value = Nothing
        Dim typeCode As TypeCode = _column.ValueTypeCode
        ' An untyped column whose original value is Nothing or DBNull keeps TypeCode.Empty and
        ' commits the raw text.
        If typeCode = TypeCode.Empty AndAlso _originalValue IsNot Nothing AndAlso Not TypeOf _originalValue Is DBNull Then
            typeCode = Type.GetTypeCode(_originalValue.GetType())
        End If

        Dim failure As String = Nothing

        ' String, Object and untyped columns take the text unchanged, even when it is empty or
        ' blank, and cannot fail validation.
        If typeCode = TypeCode.String OrElse typeCode = TypeCode.Empty OrElse typeCode = TypeCode.Object Then
            value = _text
        ElseIf _text.Trim().Length = 0 Then
            value = Nothing
        Else
            Select Case typeCode
                Case TypeCode.Boolean
                    Dim result As Boolean
                    If _culture.TryConvertBoolean(_text.Trim(), result) Then value = result Else failure = "Enter True or False."
                Case TypeCode.DateTime
                    Dim result As DateTime
                    If _culture.TryConvertDateTime(_text.Trim(), result) Then value = result Else failure = "Enter a valid date."
                Case TypeCode.Char
                    ' Char checks the untrimmed text, so " x" fails with the message. A lone space
                    ' is blank and was already committed as Nothing above.
                    If _text.Length = 1 Then value = _text(0) Else failure = "Enter a single character."
                Case Else
                    Dim number As Decimal
                    ' All remaining types are parsed as Decimal and then converted. "300" for a
                    ' Byte column fails as out of range. "2.5" for Int32 commits 2, because
                    ' Decimal conversion rounds half to even.
                    If Not _culture.TryConvertDecimal(_text.Trim(), number) Then
                        failure = "Enter a valid number."
                    Else
                        Try
                            value = Convert.ChangeType(number, typeCode, _culture.FormatCulture)
                        Catch ex As OverflowException
                            failure = "The number is out of range."
                        End Try
                    End If
            End Select
        End If

        ' On failure the value is reset and the message is kept. HasValidationError then stays
        ' True until the next edit or a successful commit.
        If failure IsNot Nothing Then
            value = Nothing
            validation = DRAVOLIODataGridCellEditValidationResult.Failure(failure)
            _validationMessage = validation.Message
            Return False
        End If

        validation = DRAVOLIODataGridCellEditValidationResult.Success
        _validationMessage = String.Empty
        Return True
    End Function

    Private Sub MoveCaret(index As Integer, extendSelection As Boolean)
        ' The index is clamped to the text. An index of -1 becomes 0, and one past the end becomes
        ' the length.
        _caretIndex = Math.Max(0, Math.Min(_text.Length, index))
        ' Without Shift, the anchor follows the caret, so any selection collapses.
        If Not extendSelection Then _selectionAnchor = _caretIndex
    End Sub

    Private Sub ReplaceSelection(replacement As String)
        Dim start As Integer = SelectionStart
        ' For "hello" with selection start 1 and length 2, replacing with "X" gives "hXlo" and
        ' leaves the caret at 2.
        _text = _text.Substring(0, start) & replacement & _text.Substring(start + SelectionLength)
        _caretIndex = start + replacement.Length
        _selectionAnchor = _caretIndex
        ' Editing clears the previous validation message until the next commit attempt.
        _validationMessage = String.Empty
    End Sub
End Class
End Namespace
