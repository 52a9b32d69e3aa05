Option Strict On
Option Explicit On
Option Infer Off

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        ''' <summary>
        ''' The manifest comes only from CreateDefault, so it does not reflect the current items,
        ''' content state or source link.
        ''' </summary>
        Friend Function CreateMasterDetailViewReadinessManifest() As DRAVOLIOMasterDetailViewReadinessManifest
            Return DRAVOLIOMasterDetailViewReadinessManifest.CreateDefault()
        End Function

        ''' <summary>
        ''' The message is capped at 420 characters. The default message applies only when Nothing
        ''' is passed.
        ''' </summary>
        Friend Function SetMasterDetailEmptyState(Optional message As String = Nothing, Optional reason As String = "") As Boolean
            ' A Nothing message becomes the default text before NormalizeText runs, and the result
            ' is then capped at 420 characters. SetMasterDetailContentState repeats the same
            ' normalize-and-clamp step.
            Dim resolvedMessage As String = DRAVOLIOMasterDetailViewPolicy.ClampText(DRAVOLIOMasterDetailViewPolicy.NormalizeText(If(message, "No master items yet")), 420)
            ' The optional reason defaults to an empty string, not Nothing, so the
            ' "MasterDetail.Empty" fallback applies only to an explicit Nothing. Otherwise the
            ' writer receives the given reason and decides what a blank one becomes.
            Return SetMasterDetailContentState(DRAVOLIOMasterDetailContentStateKind.Empty, resolvedMessage, If(reason, "MasterDetail.Empty"))
        End Function

        Friend Function SetMasterDetailErrorState(message As String, Optional reason As String = "") As Boolean
            Dim resolvedMessage As String = DRAVOLIOMasterDetailViewPolicy.ClampText(DRAVOLIOMasterDetailViewPolicy.NormalizeText(message), 420)
            ' The error state never carries an empty message.
            If resolvedMessage.Length = 0 Then resolvedMessage = "Unable to load master/detail content."
            ' Like the other setters, this returns the writer's result, which is True whether or
            ' not anything changed.
            Return SetMasterDetailContentState(DRAVOLIOMasterDetailContentStateKind.Faulted, resolvedMessage, If(reason, "MasterDetail.Error"))
        End Function

        Friend Function ClearMasterDetailStatusState(Optional reason As String = "") As Boolean
            ' The message passed here is already empty, and the writer forces an empty message for
            ' Normal in any case.
            Return SetMasterDetailContentState(DRAVOLIOMasterDetailContentStateKind.Normal, String.Empty, If(reason, "MasterDetail.Normal"))
        End Function

        Friend Function CreateMasterDetailContentStateSnapshot() As DRAVOLIOMasterDetailContentStateSnapshot
            ' Reads the fields directly and changes nothing. The item count, selected key and
            ' source revision let callers check the content state against the list it describes.
            Return New DRAVOLIOMasterDetailContentStateSnapshot(_masterDetailContentState, _masterDetailContentMessage, _masterDetailContentReason, _masterDetailContentStateRevision, _items.Count, SelectedItemKey, _masterDetailSourceRevision)
        End Function

        ''' <summary>
        ''' Changes the live view: all items are cleared and one test item is left behind.
        ''' </summary>
        Friend Function HasEmptyErrorStateFoundationForTests() As Boolean
            ' The steps must run in this order. The cleared list must show the empty state, then
            ' an error must replace it, then adding one item must bring the view back to Normal
            ' with exactly one item.
            ClearItems()
            Dim emptySnapshot As DRAVOLIOMasterDetailContentStateSnapshot = CreateMasterDetailContentStateSnapshot()
            If emptySnapshot Is Nothing OrElse Not emptySnapshot.IsStructurallyValid OrElse Not emptySnapshot.IsEmptyStateVisible Then Return False
            If Not SetMasterDetailErrorState("Provider failed", "MasterDetail.EmptyErrorProof") Then Return False
            Dim errorSnapshot As DRAVOLIOMasterDetailContentStateSnapshot = CreateMasterDetailContentStateSnapshot()
            If errorSnapshot Is Nothing OrElse Not errorSnapshot.IsStructurallyValid OrElse Not errorSnapshot.IsErrorStateVisible Then Return False
            ' The final check requires the Normal state after this add, so adding an item has to
            ' clear the error state set above.
            AddItem("case-1", "Case 1", "Ready", "Detail", "Loaded detail", Nothing)
            Dim normalSnapshot As DRAVOLIOMasterDetailContentStateSnapshot = CreateMasterDetailContentStateSnapshot()
            Return normalSnapshot IsNot Nothing AndAlso normalSnapshot.IsStructurallyValid AndAlso normalSnapshot.IsNormalState AndAlso normalSnapshot.ItemCount = 1
        End Function

        ''' <summary>
        ''' The single writer of the content state. The revision increases only on a real change,
        ''' and True is returned either way.
        ''' </summary>
        Private Function SetMasterDetailContentState(kind As DRAVOLIOMasterDetailContentStateKind, message As String, reason As String) As Boolean
            ' Callers already normalize, but the writer repeats the step so every stored message
            ' obeys the 420 limit whatever path reached it.
            Dim normalizedMessage As String = DRAVOLIOMasterDetailViewPolicy.ClampText(DRAVOLIOMasterDetailViewPolicy.NormalizeText(message), 420)
            ' The normal state never carries a message.
            If kind = DRAVOLIOMasterDetailContentStateKind.Normal Then normalizedMessage = String.Empty
            Dim normalizedReason As String = DRAVOLIOMasterDetailViewPolicy.NormalizeText(reason)
            ' A blank reason is replaced by the state name, for example "Empty".
            If normalizedReason.Length = 0 Then normalizedReason = kind.ToString()
            ' All three values are compared ordinally. A repeat call, such as clearing the status
            ' twice with the same reason, leaves the revision and the visual untouched.
            If _masterDetailContentState = kind AndAlso String.Equals(_masterDetailContentMessage, normalizedMessage, StringComparison.Ordinal) AndAlso String.Equals(_masterDetailContentReason, normalizedReason, StringComparison.Ordinal) Then Return True
            _masterDetailContentState = kind
            _masterDetailContentMessage = normalizedMessage
            _masterDetailContentReason = normalizedReason
            ' Snapshots expose this counter, so it counts stored changes, not calls.
            _masterDetailContentStateRevision += 1
            ' A repaint is needed because the master and detail empty texts are resolved from
            ' these fields during drawing.
            InvalidateVisual()
            Return True
        End Function

        Private Sub ClearMasterDetailStatusForLoadedItems(reason As String)
            ' With no items the current Empty or Faulted message stays. Clearing it here would
            ' make both empty panes fall back to their default texts.
            If _items.Count <= 0 Then Return
            ClearMasterDetailStatusState(reason)
        End Sub

        ''' <summary>
        ''' An error message takes priority, then any status message, then the default text.
        ''' </summary>
        Private Function ResolveMasterEmptyText() As String
            ' While Faulted, the stored message is returned even if it is empty, so the default
            ' text below never replaces an error.
            If _masterDetailContentState = DRAVOLIOMasterDetailContentStateKind.Faulted Then Return _masterDetailContentMessage
            ' A Normal state always stores an empty message, so in that state this check falls
            ' through to the default.
            If _masterDetailContentMessage.Length > 0 Then Return _masterDetailContentMessage
            Return "No master items yet"
        End Function

        Private Function ResolveDetailEmptyText() As String
            ' This uses the same priority as the master text, and only the final default differs.
            If _masterDetailContentState = DRAVOLIOMasterDetailContentStateKind.Faulted Then Return _masterDetailContentMessage
            If _masterDetailContentMessage.Length > 0 Then Return _masterDetailContentMessage
            Return "Select an item to see details"
        End Function

    End Class

End Namespace
