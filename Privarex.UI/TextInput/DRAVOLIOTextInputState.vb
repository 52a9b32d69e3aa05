Namespace TextInput
    ''' <summary>
    ''' The editable text of one text box with its caret, selection and settings. Version advances
    ''' on every change of text, caret, selection or selection anchor, so callers detect changes by
    ''' comparing versions.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputState
        ''' <summary>
        ''' Mask character shown for every character when the system password character is used.
        ''' </summary>
        Friend Const SystemPasswordChar As Char = ChrW(&H25CF)

        Private _text As String = String.Empty
        Private _caretIndex As Integer
        Private _selectionStart As Integer
        Private _selectionLength As Integer
        Private _selectionAnchor As Integer = -1
        Private _maxLength As Integer
        Private _version As Integer

#Region "Settings"
        Friend Property [ReadOnly] As Boolean

        Friend Property UseSystemPasswordChar As Boolean

        ''' <summary>
        ''' NUL means no mask character.
        ''' </summary>
        Friend Property PasswordChar As Char = ChrW(0)

        ''' <summary>
        ''' 0 means no limit. Lowering the limit below the text length truncates the text.
        ''' </summary>
        Friend Property MaxLength As Integer
            Get
                Return _maxLength
            End Get
            Set(value As Integer)
                _maxLength = Math.Max(0, value)
                If _maxLength > 0 AndAlso _text.Length > _maxLength Then
                    Dim cut As Integer = _maxLength
                    ' A surrogate pair is never split by the cut.
                    If Char.IsHighSurrogate(_text(cut - 1)) Then cut -= 1
                    _text = _text.Substring(0, cut)
                    Touch()
                    Clamp()
                End If
            End Set
        End Property
#End Region

#Region "Text and selection"
        ''' <summary>
        ''' Assigning text clears the selection and keeps the caret inside the new text.
        ''' </summary>
        Friend Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)
                If String.Equals(_text, normalized, StringComparison.Ordinal) Then Return
                _text = normalized
                _selectionLength = 0
                _selectionAnchor = -1
                _caretIndex = Math.Min(_caretIndex, _text.Length)
                _selectionStart = _caretIndex
                Touch()
            End Set
        End Property

        Friend ReadOnly Property Version As Integer
            Get
                Return _version
            End Get
        End Property

        Friend ReadOnly Property CaretIndex As Integer
            Get
                Return _caretIndex
            End Get
        End Property

        Friend ReadOnly Property SelectionStart As Integer
            Get
                Return _selectionStart
            End Get
        End Property

        Friend ReadOnly Property SelectionLength As Integer
            Get
                Return _selectionLength
            End Get
        End Property

        Friend ReadOnly Property SelectionEnd As Integer
            Get
                Return _selectionStart + _selectionLength
            End Get
        End Property

        Friend ReadOnly Property HasSelection As Boolean
            Get
                Return _selectionLength > 0
            End Get
        End Property

        ''' <summary>
        ''' Where a pointer selection gesture started; -1 when no gesture is in progress.
        ''' </summary>
        Friend ReadOnly Property SelectionAnchor As Integer
            Get
                Return _selectionAnchor
            End Get
        End Property

        Friend ReadOnly Property SelectedText As String
            Get
                If _selectionLength <= 0 Then Return String.Empty
                Return _text.Substring(_selectionStart, _selectionLength)
            End Get
        End Property

        ''' <summary>
        ''' The text as shown: masked when a password character is in use.
        ''' </summary>
        Friend ReadOnly Property DisplayText As String
            Get
                If UseSystemPasswordChar Then Return New String(SystemPasswordChar, _text.Length)
                If PasswordChar <> ChrW(0) Then Return New String(PasswordChar, _text.Length)
                Return _text
            End Get
        End Property
#End Region

#Region "Mutations"
        ''' <summary>
        ''' Characters that may still be inserted in place of the selection; Integer.MaxValue
        ''' without a limit.
        ''' </summary>
        Friend Function GetRemainingCapacity() As Integer
            If _maxLength <= 0 Then Return Integer.MaxValue
            Return Math.Max(0, _maxLength - _text.Length + _selectionLength)
        End Function

        ''' <summary>
        ''' Places the caret and selection; every index is clamped into the text.
        ''' </summary>
        Friend Sub SetCaretAndSelection(caretIndex As Integer, selectionStart As Integer, selectionLength As Integer, selectionAnchor As Integer)
            Dim caret As Integer = ClampIndex(caretIndex)
            Dim start As Integer = ClampIndex(selectionStart)
            Dim length As Integer = Math.Max(0, Math.Min(selectionLength, _text.Length - start))
            Dim anchor As Integer = If(selectionAnchor < 0, -1, ClampIndex(selectionAnchor))
            If caret = _caretIndex AndAlso start = _selectionStart AndAlso length = _selectionLength AndAlso anchor = _selectionAnchor Then Return
            _caretIndex = caret
            _selectionStart = start
            _selectionLength = length
            _selectionAnchor = anchor
            Touch()
        End Sub

        ''' <summary>
        ''' Replaces length characters at start with value and puts the caret after the inserted
        ''' text with no selection.
        ''' </summary>
        Friend Sub ReplaceRange(start As Integer, length As Integer, value As String)
            Dim safeStart As Integer = ClampIndex(start)
            Dim safeLength As Integer = Math.Max(0, Math.Min(length, _text.Length - safeStart))
            Dim inserted As String = If(value, String.Empty)
            _text = _text.Substring(0, safeStart) & inserted & _text.Substring(safeStart + safeLength)
            _caretIndex = safeStart + inserted.Length
            _selectionStart = _caretIndex
            _selectionLength = 0
            _selectionAnchor = -1
            Touch()
        End Sub

        Friend Sub ClearAll()
            If _text.Length = 0 AndAlso _caretIndex = 0 AndAlso _selectionLength = 0 AndAlso _selectionAnchor = -1 Then Return
            _text = String.Empty
            _caretIndex = 0
            _selectionStart = 0
            _selectionLength = 0
            _selectionAnchor = -1
            Touch()
        End Sub

        ''' <summary>
        ''' Pulls caret, selection and anchor back inside the text.
        ''' </summary>
        Friend Sub Clamp()
            SetCaretAndSelection(_caretIndex, _selectionStart, _selectionLength, _selectionAnchor)
        End Sub

        Friend Function CaptureSnapshot() As Snapshot
            Return New Snapshot(_text, _caretIndex, _selectionStart, _selectionLength)
        End Function

        Friend Sub Restore(value As Snapshot)
            If value Is Nothing Then Return
            If Not String.Equals(_text, value.Text, StringComparison.Ordinal) Then
                _text = value.Text
                Touch()
            End If
            SetCaretAndSelection(value.CaretIndex, value.SelectionStart, value.SelectionLength, -1)
        End Sub

        Private Function ClampIndex(index As Integer) As Integer
            If index < 0 Then Return 0
            If index > _text.Length Then Return _text.Length
            Return index
        End Function

        Private Sub Touch()
            _version = If(_version = Integer.MaxValue, 0, _version + 1)
        End Sub
#End Region

        ''' <summary>
        ''' Text, caret and selection at one moment, for undo and redo.
        ''' </summary>
        Friend NotInheritable Class Snapshot
            Friend Sub New(text As String, caretIndex As Integer, selectionStart As Integer, selectionLength As Integer)
                Me.Text = If(text, String.Empty)
                Me.CaretIndex = caretIndex
                Me.SelectionStart = selectionStart
                Me.SelectionLength = selectionLength
            End Sub

            Friend ReadOnly Property Text As String
            Friend ReadOnly Property CaretIndex As Integer
            Friend ReadOnly Property SelectionStart As Integer
            Friend ReadOnly Property SelectionLength As Integer
        End Class
    End Class
End Namespace
