Imports System.Collections.ObjectModel

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOTreeGrid

        ''' <summary>
        ''' Each of these events is raised through a Raise*Safe wrapper with EventArgs.Empty, so
        ''' handlers read the edit through the properties below. RowEditCommitted is raised after
        ''' ClearEditState, so its handlers already see IsEditingRow False and empty keys and draft.
        ''' </summary>
        Public Event RowEditStarted As EventHandler
        Public Event RowEditCommitted As EventHandler
        Public Event RowEditCanceled As EventHandler

        ''' <summary>
        ''' ClearEditState empties the row key, so this key alone decides whether an edit is active.
        ''' </summary>
        Public ReadOnly Property IsEditingRow As Boolean
            Get
                Return _editingRowKey.Length > 0
            End Get
        End Property

        Public ReadOnly Property EditingRowKey As String
            Get
                Return _editingRowKey
            End Get
        End Property

        Public ReadOnly Property EditingColumnKey As String
            Get
                Return _editingColumnKey
            End Get
        End Property

        ''' <summary>
        ''' BeginEdit stores an empty column key when the column argument is Nothing or blank, and
        ''' that marks a label edit.
        ''' </summary>
        Public ReadOnly Property IsEditingLabel As Boolean
            Get
                Return IsEditingRow AndAlso _editingColumnKey.Length = 0
            End Get
        End Property

        ''' <summary>
        ''' Starts equal to EditingOriginalText and afterwards always holds text already normalized
        ''' by NormalizeEditText.
        ''' </summary>
        Public ReadOnly Property EditingDraftText As String
            Get
                Return _editingDraftText
            End Get
        End Property

        Public ReadOnly Property EditingOriginalText As String
            Get
                Return _editingOriginalText
            End Get
        End Property

        ''' <summary>
        ''' Advanced when an edit begins, when the draft actually changes, on commit and cancel, and
        ''' when an edit is ended by force (NormalizeEditStateForRows, ClearRows, ClearColumns).
        ''' </summary>
        Public ReadOnly Property EditRevision As Integer
            Get
                Return _editRevision
            End Get
        End Property

        ''' <summary>
        ''' Any existing row can be edited; there is no read-only state.
        ''' </summary>
        Public Function CanEditRow(rowKey As String) As Boolean
            ' FindRow trims the key and matches it case-insensitively, so " A " finds row "a"; a
            ' blank key returns False.
            Return FindRow(rowKey) IsNot Nothing
        End Function

        ''' <summary>
        ''' NormalizeViewState keeps a selection whenever any row is visible, so this fails mainly
        ''' when the projection is empty.
        ''' </summary>
        Public Function BeginEditSelectedLabel() As Boolean
            If _selectedRowKey.Length = 0 Then Return False

            Return BeginEdit(_selectedRowKey, Nothing)
        End Function

        Public Function BeginEditSelectedValue(columnKey As String) As Boolean
            If _selectedRowKey.Length = 0 Then Return False

            Return BeginEdit(_selectedRowKey, columnKey)
        End Function

        ''' <summary>
        ''' Starts an edit on a row label (no column key) or on one cell. It replaces any active
        ''' edit without raising RowEditCanceled for that edit.
        ''' </summary>
        Public Function BeginEdit(rowKey As String,
                                  Optional columnKey As String = Nothing) As Boolean
            ' An unknown row returns False before any state is touched, so an edit already in
            ' progress keeps running.
            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return False

            Dim normalizedColumnKey As String = (If(columnKey, String.Empty)).Trim()
            Dim originalText As String = row.Label
            If normalizedColumnKey.Length > 0 Then
                Dim columnIndex = FindColumnIndex(normalizedColumnKey)
                ' An unknown column also returns early, leaving the current edit unchanged.
                If columnIndex < 0 Then Return False

                ' Stores the column's declared key, so EditingColumnKey keeps its original casing.
                normalizedColumnKey = _columns(columnIndex).Key
                If columnIndex < row.Values.Count Then
                    originalText = row.Values(columnIndex)
                Else
                    ' A missing cell is edited as empty text.
                    originalText = String.Empty
                End If
            End If

            ' The row's own Key is stored rather than the argument, so the ordinal comparisons in
            ' DrawRow and the footer match it.
            _editingRowKey = row.Key
            _editingColumnKey = normalizedColumnKey
            _editingOriginalText = originalText
            _editingDraftText = originalText
            AdvanceEditRevision()

            ' This runs before SetSelection and EnsureRowVisible, which read the visible rows. If
            ' a filter hides the row, the edit still starts and True is returned, but
            ' NormalizeViewState inside SetSelection moves the selection to the first visible row.
            If EnsureAncestorsExpanded(row) Then
                InvalidateTreeProjection("DRAVOLIOTreeGrid.BeginEdit")
            End If
            ' Moves the selection to the edited row without raising SelectedRowChanged.
            SetSelection(row.Key, False)
            EnsureRowVisible(row.Key)
            InvalidateVisual()
            ' Raised last, after edit state, selection and scroll position are all settled.
            RaiseRowEditStartedSafe()
            Return True
        End Function

        ''' <summary>
        ''' Returns False only when no edit is active; any text is accepted.
        ''' </summary>
        Public Function UpdateEditDraft(value As String) As Boolean
            If Not IsEditingRow Then Return False

            ' Label and cell drafts are normalized with the same rules used on commit.
            Dim normalized As String = NormalizeEditText(value, _editingColumnKey.Length = 0)
            ' Unchanged text returns True without advancing EditRevision.
            If String.Equals(_editingDraftText, normalized, StringComparison.Ordinal) Then Return True

            _editingDraftText = normalized
            ' EditRevision moves only on a real change, so repeated identical drafts do not look
            ' like edits to watchers.
            AdvanceEditRevision()
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Nothing commits the current draft; a value replaces the draft first.
        ''' </summary>
        Public Function CommitEdit(Optional value As String = Nothing) As Boolean
            If Not IsEditingRow Then Return False

            ' When the value differs, UpdateEditDraft advances EditRevision once, and the commit
            ' below advances it again.
            If value IsNot Nothing Then
                UpdateEditDraft(value)
            End If
            ' Copied to locals because ClearEditState empties these fields after the write.
            Dim rowKey = _editingRowKey
            Dim columnKey = _editingColumnKey
            Dim draftText = _editingDraftText
            ' TrySet* also returns True when the text is unchanged, so committing an untouched
            ' draft still counts as committed.
            Dim committed As Boolean
            ' On a real change, AfterRowContentMutation raises TreeGridChanged while IsEditingRow
            ' is still True; only afterwards is the edit state cleared.
            If columnKey.Length = 0 Then
                ' Committing detaches a bound items source, like any other manual change.
                committed = TrySetRowLabelCore(rowKey, draftText, True)
            Else
                committed = TrySetRowValueCore(rowKey, columnKey, draftText, True)
            End If

            ' The edit ends whether or not the write succeeded. A failed commit raises neither
            ' RowEditCommitted nor RowEditCanceled.
            ClearEditState()
            ' Advanced after clearing, so watchers comparing revisions notice that the edit ended.
            AdvanceEditRevision()
            InvalidateVisual()
            If committed Then RaiseRowEditCommittedSafe()
            Return committed
        End Function

        ''' <summary>
        ''' The row is never written; the draft is discarded and the row keeps its text.
        ''' </summary>
        Public Function CancelEdit() As Boolean
            If Not IsEditingRow Then Return False

            ClearEditState()
            AdvanceEditRevision()
            InvalidateVisual()
            RaiseRowEditCanceledSafe()
            Return True
        End Function

        ''' <summary>
        ''' Unchanged text returns True before the items source is detached, so only a real change
        ''' breaks the source link.
        ''' </summary>
        Public Function TrySetRowLabel(rowKey As String,
                                       label As String) As Boolean
            Return TrySetRowLabelCore(rowKey, label, True)
        End Function

        Public Function TrySetRowValue(rowKey As String,
                                       columnKey As String,
                                       value As String) As Boolean
            Return TrySetRowValueCore(rowKey, columnKey, value, True)
        End Function

        ''' <summary>
        ''' An unknown row returns an empty string, not Nothing.
        ''' </summary>
        Public Function GetRowLabel(rowKey As String) As String
            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return String.Empty

            Return row.Label
        End Function

        Public Function GetRowValue(rowKey As String,
                                     columnKey As String) As String
            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return String.Empty

            Dim columnIndex = FindColumnIndex(columnKey)
            ' A column past the row's stored values reads as empty without padding the row, unlike
            ' TrySetRowValueCore.
            If columnIndex < 0 OrElse columnIndex >= row.Values.Count Then Return String.Empty

            Return row.Values(columnIndex)
        End Function

        ''' <summary>
        ''' A fresh list is filled and wrapped, so callers cannot change row.Values through it; an
        ''' unknown row gives an empty list.
        ''' </summary>
        Public Function GetRowValues(rowKey As String) As IReadOnlyList(Of String)
            Dim row = FindRow(rowKey)
            Dim values As New List(Of String)()
            If row IsNot Nothing Then values.AddRange(row.Values)
            Return New ReadOnlyCollection(Of String)(values)
        End Function

        Friend Function HasActiveEditingContract() As Boolean
            Return DRAVOLIOTreeGridPolicy.HasEditingContractPath()
        End Function

        ''' <summary>
        ''' TrySetRowLabel and CommitEdit both pass True for detachSourceForManualMutation.
        ''' </summary>
        Private Function TrySetRowLabelCore(rowKey As String,
                                            label As String,
                                            detachSourceForManualMutation As Boolean) As Boolean
            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return False

            Dim normalized = DRAVOLIOTreeGridPolicy.NormalizeRowLabel(label)
            ' The ordinal comparison means a change of letter case alone still counts as a new
            ' label.
            If String.Equals(row.Label, normalized, StringComparison.Ordinal) Then Return True

            ' Captured because re-sorting and NormalizeViewState can move the selection;
            ' AfterRowContentMutation compares against this key.
            Dim oldSelectedKey = _selectedRowKey
            If detachSourceForManualMutation Then ClearItemsSourceLinkForManualMutation()
            row.Label = normalized
            AfterRowContentMutation("DRAVOLIOTreeGrid.TrySetRowLabel", oldSelectedKey)
            Return True
        End Function

        Private Function TrySetRowValueCore(rowKey As String,
                                            columnKey As String,
                                            value As String,
                                            detachSourceForManualMutation As Boolean) As Boolean
            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return False

            Dim columnIndex = FindColumnIndex(columnKey)
            If columnIndex < 0 Then Return False

            Dim normalized = DRAVOLIOTreeGridPolicy.NormalizeCellText(value)
            ' Missing cells are padded before the comparison, and the padding stays even when the
            ' value turns out unchanged.
            EnsureValueCapacity(row, columnIndex + 1)
            ' EnsureValueCapacity guarantees columnIndex is in range here.
            If String.Equals(row.Values(columnIndex), normalized, StringComparison.Ordinal) Then Return True

            Dim oldSelectedKey = _selectedRowKey
            If detachSourceForManualMutation Then ClearItemsSourceLinkForManualMutation()
            row.Values(columnIndex) = normalized
            AfterRowContentMutation("DRAVOLIOTreeGrid.TrySetRowValue", oldSelectedKey)
            Return True
        End Function

        ''' <summary>
        ''' Sort runs before InvalidateTreeProjection so the rebuilt projection reflects the new
        ''' order, and invalidation comes before NormalizeViewState, which reads the visible rows.
        ''' </summary>
        Private Sub AfterRowContentMutation(reason As String, oldSelectedKey As String)
            ' Sort is reapplied because the new text may move the row.
            ApplyActiveSortToTree()
            InvalidateTreeProjection(reason)
            NormalizeViewState()
            RequestSizeLayoutRefreshForSizeAffectingChange(reason)
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            If Not String.Equals(oldSelectedKey, _selectedRowKey, StringComparison.Ordinal) Then
                RaiseSelectedRowChangedSafe()
            End If
        End Sub

        ''' <summary>
        ''' Only grows the list, never trims it. Example: a row with 1 value and count 4 gets 3
        ''' empty strings appended.
        ''' </summary>
        Private Shared Sub EnsureValueCapacity(row As TreeGridRowState, count As Integer)
            If row Is Nothing Then Exit Sub
            While row.Values.Count < count
                row.Values.Add(String.Empty)
            End While
        End Sub

        ''' <summary>
        ''' Labels and cells use separate normalization rules, chosen by whether the edit has a
        ''' column key.
        ''' </summary>
        Private Shared Function NormalizeEditText(value As String,
                                                  isLabel As Boolean) As String
            If isLabel Then Return DRAVOLIOTreeGridPolicy.NormalizeRowLabel(value)

            Return DRAVOLIOTreeGridPolicy.NormalizeCellText(value)
        End Function

        ''' <summary>
        ''' Ends an edit whose row or column has disappeared, without raising RowEditCanceled.
        ''' </summary>
        Private Sub NormalizeEditStateForRows()
            If Not IsEditingRow Then Exit Sub
            ' The row is checked first; a missing row ends the edit whatever the column.
            If FindRow(_editingRowKey) Is Nothing Then
                ClearEditState()
                AdvanceEditRevision()
                Exit Sub
            End If
            ' Only a cell edit depends on its column still existing; a label edit continues.
            If _editingColumnKey.Length > 0 AndAlso FindColumnIndex(_editingColumnKey) < 0 Then
                ClearEditState()
                AdvanceEditRevision()
            End If
        End Sub

        ''' <summary>
        ''' Neither advances EditRevision nor repaints; every caller does both itself.
        ''' </summary>
        Private Sub ClearEditState()
            _editingRowKey = String.Empty
            _editingColumnKey = String.Empty
            _editingOriginalText = String.Empty
            _editingDraftText = String.Empty
        End Sub

        ''' <summary>
        ''' Wraps to 0 at the maximum instead of overflowing, so watchers should test for
        ''' inequality, not order.
        ''' </summary>
        Private Sub AdvanceEditRevision()
            If _editRevision = Integer.MaxValue Then
                _editRevision = 0
            Else
                _editRevision += 1
            End If
        End Sub

        ''' <summary>
        ''' A throwing handler stops the remaining handlers of this event, but the exception is
        ''' swallowed so the edit method still completes.
        ''' </summary>
        Private Sub RaiseRowEditStartedSafe()
            Try
                RaiseEvent RowEditStarted(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                                       "DRAVOLIOTreeGrid.RowEditStarted")
            End Try
        End Sub

        Private Sub RaiseRowEditCommittedSafe()
            Try
                RaiseEvent RowEditCommitted(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                                       "DRAVOLIOTreeGrid.RowEditCommitted")
            End Try
        End Sub

        Private Sub RaiseRowEditCanceledSafe()
            Try
                RaiseEvent RowEditCanceled(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                                       "DRAVOLIOTreeGrid.RowEditCanceled")
            End Try
        End Sub


    End Class
End Namespace
