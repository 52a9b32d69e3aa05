' Keeps one scroll record per scrollable region, keyed by owner plus logical key, and gives each a
' SkiaScrollAdapter that holds the offset and draws the scrollbar. ApplyRequests runs each layout
' pass: it creates or updates the owner's records, removes the owner's records that were not
' requested, and rebuilds a grid-bucket index used for hit-testing. Wheel and pointer methods find
' the smallest overflowing region under the point, send the input to its adapter, and track which
' record has the pointer captured and which is hovered. Every dictionary and the capture and hover
' keys are shared state behind _sync. Adapter calls go through InvokeAdapterInput so that adapter
' invalidations they raise do not reach the host callback.
Imports System.Globalization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Scroll
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Timing
Imports SkiaSharp

Namespace Composition
    Friend NotInheritable Class DRAVOLIOCompositionScrollState

        ''' <summary>
        ''' Nominal gutter width; ScrollbarHitRegion raises it to at least 15 logical units when
        ''' building the hit strip.
        ''' </summary>
        Friend Const ScrollbarGutterLogical As Single = 13.0!
        ''' <summary>
        ''' Thickness and minimum thumb length handed to ScrollFactory.Create when a record's
        ''' adapter is first made.
        ''' </summary>
        Private Const COMPOSITION_SCROLL_THICKNESS_DIP As Single = 9.5!
        Private Const COMPOSITION_SCROLL_THUMB_MIN_DIP As Single = 36.0!
        ''' <summary>
        ''' Size of one square hit-test grid cell in logical units. A coordinate of 200 falls in
        ''' cell 2, because floor(200 / 96) = 2.
        ''' </summary>
        Private Const COMPOSITION_SCROLL_LOOKUP_BUCKET_LOGICAL As Single = 96.0!

        ''' <summary>
        ''' Index key under which every overflowing record is registered, so a global owner query
        ''' can see all records.
        ''' </summary>
        Private Const COMPOSITION_SCROLL_GLOBAL_LOOKUP_OWNER As String = ""

        ''' <summary>
        ''' Guards the three dictionaries, _capturedKey, _hoverKey and the hit-test counters;
        ''' private helpers that touch them expect the caller to hold it already.
        ''' </summary>
        Private ReadOnly _sync As New Object()

        ''' <summary>
        ''' Storage key (owner key + "::" + logical key) to record; it is the only owner of the
        ''' records and their adapters.
        ''' </summary>
        Private ReadOnly _records As New Dictionary(Of String, ScrollRecord)(StringComparer.Ordinal)
        ''' <summary>
        ''' Owner key to grid buckets. Rebuilt from _records by RebuildLookupIndex and emptied
        ''' whenever a record is removed.
        ''' </summary>
        Private ReadOnly _lookupByOwner As New Dictionary(Of String, ScrollLookupIndex)(StringComparer.Ordinal)
        ''' <summary>
        ''' Logical key to storage key, so GetOffset can resolve a key that carries no owner prefix.
        ''' </summary>
        Private ReadOnly _logicalKeyLookup As New Dictionary(Of String, String)(StringComparer.Ordinal)

        ''' <summary>
        ''' Host callback that asks for a repaint when an adapter invalidates outside an input call;
        ''' may be Nothing.
        ''' </summary>
        Private ReadOnly _requestScrollUpdate As Action

        ''' <summary>
        ''' Storage key of the record that received a pointer-down; later moves are routed to it
        ''' even when the pointer leaves its region.
        ''' </summary>
        Private _capturedKey As String = Nothing
        ''' <summary>
        ''' Storage key of the record last given a MouseMove, so it can get MouseLeave when the
        ''' pointer moves elsewhere.
        ''' </summary>
        Private _hoverKey As String = Nothing
        ''' <summary>
        ''' Diagnostic counters written only by FindBestRecordAt: candidates in the hit bucket, and
        ''' how many of them were examined.
        ''' </summary>
        Private _lastHitTestProbeCount As Integer
        Private _lastHitTestCandidateCount As Integer
        ''' <summary>
        ''' True while an adapter call made through InvokeAdapterInput is running;
        ''' RequestAdapterInvalidation checks it.
        ''' </summary>
        Private _suppressAdapterInvalidation As Boolean

        Friend Sub New(Optional requestScrollUpdate As Action = Nothing)
            _requestScrollUpdate = requestScrollUpdate
        End Sub

        Friend ReadOnly Property LastHitTestProbeCount As Integer
            Get
                SyncLock _sync
                    Return _lastHitTestProbeCount
                End SyncLock
            End Get
        End Property

        Friend ReadOnly Property LastHitTestCandidateCount As Integer
            Get
                SyncLock _sync
                    Return _lastHitTestCandidateCount
                End SyncLock
            End Get
        End Property

        Friend ReadOnly Property RuntimeRecordCount As Integer
            Get
                SyncLock _sync
                    Return _records.Count
                End SyncLock
            End Get
        End Property

        Friend ReadOnly Property RuntimeLookupOwnerCount As Integer
            Get
                SyncLock _sync
                    Return _lookupByOwner.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Counts records matching the owner token; a null or global token matches every record, so
        ''' the full count is returned.
        ''' </summary>
        Friend Function RuntimeRecordCountForOwner(ownerKeyPrefix As String) As Integer
            SyncLock _sync
                Dim ownerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)

                Dim matchingCount As Integer = 0
                For Each record In _records.Values
                    If IsOwnedRecord(record, ownerToken) Then
                        matchingCount += 1
                    End If
                Next

                Return matchingCount
            End SyncLock
        End Function

        ''' <summary>
        ''' Reports how many keys share the grid cell under the point, before the exact containment
        ''' test, and leaves the LastHitTest counters untouched.
        ''' </summary>
        Friend Function RuntimeCandidateCountAt(
            ownerKeyPrefix As String,
            pointLogical As SKPoint,
            scrollbarOnly As Boolean
        ) As Integer
            SyncLock _sync
                Dim keys = FindCandidateKeys(
                DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix),
                pointLogical,
                scrollbarOnly
            )

                Return If(keys Is Nothing, 0, keys.Count)
            End SyncLock
        End Function

        ''' <summary>
        ''' Syncs one owner's records with this pass's requests and returns True if any adapter
        ''' offset moved. A null array removes every record of that owner, and under a global token
        ''' every record is in scope. Duplicate request keys map to the same record, so the last
        ''' request wins.
        ''' </summary>
        Friend Function ApplyRequests(
        requests As DRAVOLIOLayoutScrollRequest(),
        ownerKeyPrefix As String,
        ctx As DRAVOLIOThemeContext
    ) As Boolean
            Dim changed As Boolean = False

            Dim ownerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)

            Dim activeKeys As New HashSet(Of String)(StringComparer.Ordinal)

            If requests IsNot Nothing Then
                For Each request In requests
                    If request Is Nothing Then Continue For

                    ' Blank keys become a fixed default key, so requests with no key share a
                    ' single record per owner.
                    Dim logicalKey = NormalizeKey(request.Key)
                    Dim storageKey = BuildStorageKey(ownerToken, logicalKey)

                    ' Collected before UpdateRegion so that ClearMissing keeps every record named
                    ' in this batch.
                    activeKeys.Add(storageKey)

                    ' The record is created or updated here without holding _sync; UpdateRegion
                    ' takes the lock for its own work.
                    If UpdateRegion(
                    storageKey,
                    logicalKey,
                    ownerToken,
                    request.ViewportLogical,
                    request.ContentHeightLogical,
                    request.ViewportHeightLogical,
                    ctx
                ) Then
                        changed = True
                    End If
                Next
            End If

            ' Removing records empties the lookup tables, so the rebuild below must follow before
            ' hit-testing works again.
            ClearMissing(ownerToken, activeKeys)

            SyncLock _sync
                RebuildLookupIndex()
            End SyncLock

            Return changed
        End Function

        ''' <summary>
        ''' Creates the record if needed, then refreshes its geometry and adapter. The result
        ''' compares the adapter offset before and after: 120 becoming 100 differs by 20, which is
        ''' more than 0.01, so it returns True. A record with no adapter reports 0 both times.
        ''' </summary>
        Private Function UpdateRegion(
        key As String,
        logicalKey As String,
        ownerToken As DRAVOLIOCompositionScrollOwnerToken,
        viewport As SKRect,
        contentHeight As Single,
        viewportHeight As Single,
        ctx As DRAVOLIOThemeContext
    ) As Boolean
            Dim record As ScrollRecord
            Dim previousOffset As Single
            Dim containsKey As Boolean

            Dim normalizedKey = NormalizeKey(key)

            SyncLock _sync

                record = Nothing
                containsKey = _records.TryGetValue(normalizedKey, record)

                ' A new record starts with no adapter. Without a theme context none is created and
                ' the record is skipped by hit-testing, rendering and the index.
                If Not containsKey Then
                    record = New ScrollRecord() With {
                    .Key = normalizedKey
                }

                    _records(normalizedKey) = record
                End If

                record.LogicalKey = NormalizeKey(logicalKey)
                ' A null token is stored as GlobalOwner, so IsOwnedRecord and LookupOwnerKey
                ' always receive a token.
                record.OwnerToken = If(ownerToken, DRAVOLIOCompositionScrollOwnerToken.GlobalOwner)

                ' Offset is read before Update because the adapter may clamp it to the new content
                ' height.
                previousOffset = If(record.Adapter Is Nothing, 0.0!, record.Adapter.Offset)

                record.Viewport = viewport
                record.ContentHeight = SafeNonNegative(contentHeight)
                record.ViewportHeight = SafeNonNegative(viewportHeight)
                ' Time of the latest update or pointer-down on this record.
                record.LastTouchedUtc = DRAVOLIOTimeProvider.UtcNow()

                If ctx IsNot Nothing Then
                    If record.Adapter Is Nothing Then
                        record.Adapter = ScrollFactory.Create(
                        ctx,
                        AddressOf RequestAdapterInvalidation,
                        COMPOSITION_SCROLL_THICKNESS_DIP,
                        COMPOSITION_SCROLL_THUMB_MIN_DIP,
                        Nothing
                    )
                    Else
                        record.Adapter.UpdateThemeContext(ctx)
                    End If
                End If

                If record.Adapter IsNot Nothing Then
                    ' An invalid or missing DPI becomes 1 so the adapter never gets zero, negative
                    ' or non-finite scaling.
                    Dim dpi = NormalizeDpi(If(ctx Is Nothing, 1.0!, ctx.Dpi))

                    ' Wrapped so that any invalidation the adapter raises during its own layout
                    ' update does not call back into the host.
                    InvokeAdapterInput(Function()
                                           record.Adapter.Update(
                                                viewport,
                                                dpi,
                                                record.ContentHeight)
                                           Return False
                                       End Function)
                End If

                ' Once content fits, a drag or hover on a scrollbar that is no longer drawn is
                ' dropped, so later pointer moves do not reach it.
                If Not HasOverflow(record) Then
                    record.IsCaptured = False

                    If String.Equals(_capturedKey, normalizedKey, StringComparison.Ordinal) Then
                        _capturedKey = Nothing
                    End If

                    If String.Equals(_hoverKey, normalizedKey, StringComparison.Ordinal) Then
                        _hoverKey = Nothing
                    End If

                    If record.Adapter IsNot Nothing Then
                        record.Adapter.CancelInteraction()
                    End If
                End If

                Return Math.Abs(If(record.Adapter Is Nothing, 0.0!, record.Adapter.Offset) - previousOffset) > 0.01!
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs one adapter call with invalidation suppressed and returns its result. The earlier
        ''' flag value is saved and put back in Finally, so nested calls and exceptions leave the
        ''' flag as it was.
        ''' </summary>
        Private Function InvokeAdapterInput(
            action As Func(Of Boolean)
        ) As Boolean
            If action Is Nothing Then Return False

            Dim previous = _suppressAdapterInvalidation
            _suppressAdapterInvalidation = True

            Try
                Return action.Invoke()
            Finally
                _suppressAdapterInvalidation = previous
            End Try
        End Function

        ''' <summary>
        ''' Passed to each adapter as its invalidation callback. It forwards to the host only
        ''' outside InvokeAdapterInput, because input handlers already report changes through their
        ''' Boolean results.
        ''' </summary>
        Private Sub RequestAdapterInvalidation()
            If _suppressAdapterInvalidation Then Return

            Dim callback = _requestScrollUpdate
            If callback Is Nothing Then Return

            Try
                callback.Invoke()
            Catch ex As Exception
                ' A failing host callback is logged as diagnostic only, so the adapter that raised
                ' the invalidation is not interrupted.
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "Composition.Scroll.AdapterInvalidation",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "RequestAdapterInvalidation"
            )
            End Try
        End Sub


        ''' <summary>
        ''' Returns the adapter offset for a storage key, or for a logical key through
        ''' _logicalKeyLookup, and 0 when neither has a record with an adapter.
        ''' </summary>
        Friend Function GetOffset(key As String) As Single
            Dim normalizedKey = NormalizeKey(key)

            SyncLock _sync
                Dim record As ScrollRecord = Nothing

                If _records.TryGetValue(normalizedKey, record) Then

                    If record IsNot Nothing AndAlso record.Adapter IsNot Nothing Then
                        Return record.Adapter.Offset
                    End If
                End If


                ' The logical map is filled only by RebuildLookupIndex. If several owners share a
                ' logical key, it holds whichever record the rebuild visited last.
                Dim storageKey As String = Nothing

                If _logicalKeyLookup.TryGetValue(normalizedKey, storageKey) AndAlso
               _records.TryGetValue(storageKey, record) Then

                    If record IsNot Nothing AndAlso record.Adapter IsNot Nothing Then
                        Return record.Adapter.Offset
                    End If
                End If

                Return 0.0!
            End SyncLock
        End Function

        '// true dönerse Composition bir scroll tüketmiştir; diğer scroll alanlarına geçmez.
        Friend Function TryWheelAt(
        ownerKeyPrefix As String,
        pointLogical As SKPoint,
        delta As Integer
    ) As Boolean
            ' Wheel hits use the whole viewport, not only the scrollbar strip. The adapter's
            ' MouseWheel result is returned unchanged.
            SyncLock _sync
                Dim record = FindBestRecordAt(
                DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix),
                pointLogical,
                scrollbarOnly:=False
            )

                If record Is Nothing OrElse record.Adapter Is Nothing Then
                    Return False
                End If

                Return InvokeAdapterInput(Function()
                                              Return record.Adapter.MouseWheel(delta, 64.0!)
                                          End Function)
            End SyncLock
        End Function

        ''' <summary>
        ''' Only the scrollbar strip accepts a press. Capture is taken only when the adapter reports
        ''' a change, so a press it ignores does not start a drag.
        ''' </summary>
        Friend Function TryPointerDownAt(
        ownerKeyPrefix As String,
        pointLogical As SKPoint
    ) As Boolean
            SyncLock _sync
                Dim record = FindBestRecordAt(
                DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix),
                pointLogical,
                scrollbarOnly:=True
            )

                If record Is Nothing OrElse record.Adapter Is Nothing Then
                    Return False
                End If

                Dim changed = InvokeAdapterInput(Function()
                                                     Return record.Adapter.MouseDown(
                                                                pointLogical,
                                                                48.0!,
                                                                0.85!)
                                                 End Function)

                If changed Then
                    _capturedKey = record.Key
                    _hoverKey = record.Key
                    record.IsCaptured = True
                    record.LastTouchedUtc = DRAVOLIOTimeProvider.UtcNow()
                End If

                Return changed
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns True if hover or drag state changed and a repaint is needed.
        ''' </summary>
        Friend Function TryPointerMoveAt(
        ownerKeyPrefix As String,
        pointLogical As SKPoint
    ) As Boolean
            SyncLock _sync
                Dim ownerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)

                ' While dragging, the captured record gets every move no matter where the pointer
                ' is, which lets the thumb follow a drag outside the region. If the captured
                ' record belongs to another owner, the move falls through to hover handling.
                If Not String.IsNullOrEmpty(_capturedKey) Then
                    Dim captured As ScrollRecord = Nothing

                    If _records.TryGetValue(_capturedKey, captured) AndAlso
                     captured IsNot Nothing AndAlso
                     captured.Adapter IsNot Nothing AndAlso
                     IsOwnedRecord(captured, ownerToken) Then

                        Return InvokeAdapterInput(Function()
                                                      Return captured.Adapter.MouseMove(pointLogical)
                                                  End Function)
                    End If
                End If

                Dim record = FindBestRecordAt(
                ownerToken,
                pointLogical,
                scrollbarOnly:=True
            )

                Dim changed As Boolean = False

                ' The hover target changed or was lost, so the previous record gets MouseLeave
                ' before the new one gets MouseMove.
                If Not String.IsNullOrEmpty(_hoverKey) AndAlso
                (record Is Nothing OrElse
                 Not String.Equals(_hoverKey, record.Key, StringComparison.Ordinal)) Then

                    Dim previous As ScrollRecord = Nothing

                    If _records.TryGetValue(_hoverKey, previous) AndAlso
                     previous IsNot Nothing AndAlso
                     previous.Adapter IsNot Nothing AndAlso
                     IsOwnedRecord(previous, ownerToken) AndAlso
                     InvokeAdapterInput(Function()
                                            previous.Adapter.MouseLeave()
                                            Return True
                                        End Function) Then

                        changed = True
                    End If

                    ' Cleared even when the previous record was missing or belonged to another
                    ' owner, so a stale hover key does not persist.
                    _hoverKey = Nothing
                End If

                If record IsNot Nothing AndAlso record.Adapter IsNot Nothing Then
                    _hoverKey = record.Key

                    If InvokeAdapterInput(Function()
                                              Return record.Adapter.MouseMove(pointLogical)
                                          End Function) Then
                        changed = True
                    End If
                End If

                Return changed
            End SyncLock
        End Function

        ''' <summary>
        ''' Sends MouseUp to the captured record if the caller owns it. Capture is cleared in every
        ''' case.
        ''' </summary>
        Friend Function TryPointerUpAt(
        ownerKeyPrefix As String,
        pointLogical As SKPoint
    ) As Boolean
            SyncLock _sync
                Dim ownerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)

                Dim changed As Boolean = False

                If Not String.IsNullOrEmpty(_capturedKey) Then
                    Dim captured As ScrollRecord = Nothing

                    If _records.TryGetValue(_capturedKey, captured) AndAlso
                     captured IsNot Nothing AndAlso
                     captured.Adapter IsNot Nothing AndAlso
                     IsOwnedRecord(captured, ownerToken) Then

                        changed = InvokeAdapterInput(Function()
                                                         Return captured.Adapter.MouseUp()
                                                     End Function)

                        captured.IsCaptured = False
                    End If
                End If

                _capturedKey = Nothing
                Return changed
            End SyncLock
        End Function

        ''' <summary>
        ''' Sends MouseLeave to the hovered record if the caller owns it; the hover key is cleared
        ''' either way.
        ''' </summary>
        Friend Function PointerLeave(ownerKeyPrefix As String) As Boolean
            SyncLock _sync
                Dim ownerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)

                Dim changed As Boolean = False

                If Not String.IsNullOrEmpty(_hoverKey) Then
                    Dim previous As ScrollRecord = Nothing

                    If _records.TryGetValue(_hoverKey, previous) AndAlso
                     previous IsNot Nothing AndAlso
                     previous.Adapter IsNot Nothing AndAlso
                     IsOwnedRecord(previous, ownerToken) AndAlso
                     InvokeAdapterInput(Function()
                                            previous.Adapter.MouseLeave()
                                            Return True
                                        End Function) Then

                        changed = True
                    End If
                End If

                _hoverKey = Nothing
                Return changed
            End SyncLock
        End Function

        ''' <summary>
        ''' Cancels a drag without MouseUp and reports True whenever an owned captured adapter
        ''' existed. Capture is always cleared.
        ''' </summary>
        Friend Function CancelPointerCapture(ownerKeyPrefix As String) As Boolean
            SyncLock _sync
                Dim ownerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)

                Dim changed As Boolean = False

                If Not String.IsNullOrEmpty(_capturedKey) Then
                    Dim captured As ScrollRecord = Nothing

                    If _records.TryGetValue(_capturedKey, captured) AndAlso
                     captured IsNot Nothing AndAlso
                     captured.Adapter IsNot Nothing AndAlso
                     IsOwnedRecord(captured, ownerToken) Then

                        changed = InvokeAdapterInput(Function()
                                                         captured.Adapter.CancelInteraction()
                                                         Return True
                                                     End Function)

                        captured.IsCaptured = False
                    End If
                End If

                _capturedKey = Nothing
                Return changed
            End SyncLock
        End Function

        ''' <summary>
        ''' Draws scrollbars only for owned records whose content overflows. Records are copied to a
        ''' list under the lock and drawn after it is released, so painting does not hold _sync.
        ''' </summary>
        Friend Sub RenderIndicators(
        ownerKeyPrefix As String,
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext
    )
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            Dim ownerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)

            Dim records As List(Of ScrollRecord)

            SyncLock _sync
                records = New List(Of ScrollRecord)()

                For Each pair In _records
                    If IsOwnedRecord(pair.Value, ownerToken) Then
                        records.Add(pair.Value)
                    End If
                Next
            End SyncLock

            For Each record In records
                If record Is Nothing OrElse record.Adapter Is Nothing Then
                    Continue For
                End If

                If Not HasOverflow(record) Then
                    Continue For
                End If

                ' The theme context is reapplied before each draw, so the indicators use the
                ' context passed to this paint call.
                record.Adapter.UpdateThemeContext(ctx)
                record.Adapter.Draw(canvas, True)
            Next
        End Sub

        ''' <summary>
        ''' Removes and disposes every record matching the owner (all records for a global token),
        ''' then rebuilds the index.
        ''' </summary>
        Friend Sub ClearOwner(ownerKeyPrefix As String)
            SyncLock _sync
                Dim ownerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)
                Dim removals As New List(Of String)()

                ' Keys are collected first and removed afterwards, because removing during the
                ' loop would invalidate the dictionary enumerator.
                For Each key In _records.Keys
                    If IsOwnedRecord(_records(key), ownerToken) Then
                        removals.Add(key)
                    End If
                Next

                For Each key In removals
                    RemoveRecord(key)
                Next

                RebuildLookupIndex()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removes the owner's records whose storage keys are not in activeKeys. The caller must
        ''' hold _sync or rebuild the index afterwards, because removals empty the lookup tables.
        ''' </summary>
        Private Sub ClearMissing(
        ownerToken As DRAVOLIOCompositionScrollOwnerToken,
        activeKeys As HashSet(Of String)
    )
            SyncLock _sync
                Dim removals As New List(Of String)()

                For Each key In _records.Keys
                    If IsOwnedRecord(_records(key), ownerToken) AndAlso
                   (activeKeys Is Nothing OrElse Not activeKeys.Contains(key)) Then
                        removals.Add(key)
                    End If
                Next

                For Each key In removals
                    RemoveRecord(key)
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Picks the overflowing owned record under the point with the smallest viewport area, so a
        ''' nested inner region beats its container. For example, 400x300 (120000) beats 800x600
        ''' (480000). On a tie the first candidate stays, because the comparison is strict. The
        ''' caller must hold _sync.
        ''' </summary>
        Private Function FindBestRecordAt(
        ownerToken As DRAVOLIOCompositionScrollOwnerToken,
        pointLogical As SKPoint,
        scrollbarOnly As Boolean
    ) As ScrollRecord
            Dim candidateKeys = FindCandidateKeys(ownerToken, pointLogical, scrollbarOnly)
            _lastHitTestCandidateCount = If(candidateKeys Is Nothing, 0, candidateKeys.Count)
            _lastHitTestProbeCount = 0

            If candidateKeys Is Nothing OrElse candidateKeys.Count = 0 Then
                Return Nothing
            End If

            Dim best As ScrollRecord = Nothing
            Dim bestArea As Single = Single.PositiveInfinity

            For Each candidateKey In candidateKeys
                _lastHitTestProbeCount += 1
                Dim record As ScrollRecord = Nothing
                If String.IsNullOrEmpty(candidateKey) OrElse
               Not _records.TryGetValue(candidateKey, record) OrElse
               Not IsOwnedRecord(record, ownerToken) OrElse
               record Is Nothing OrElse
               record.Adapter Is Nothing OrElse
               Not HasOverflow(record) Then
                    Continue For
                End If

                ' Buckets are coarse 96-unit cells, so each candidate still needs an exact
                ' containment test against the strip or the viewport.
                Dim contains = If(scrollbarOnly,
                              ScrollbarHitRegion(record).Contains(pointLogical.X, pointLogical.Y),
                              record.Viewport.Contains(pointLogical.X, pointLogical.Y))

                If Not contains Then
                    Continue For
                End If

                ' Areas are clamped to at least 1, so a degenerate viewport never gets zero or
                ' negative area.
                Dim area = Math.Max(1.0!, record.Viewport.Width * record.Viewport.Height)

                If area < bestArea Then
                    bestArea = area
                    best = record
                End If
            Next

            Return best
        End Function

        ''' <summary>
        ''' Returns the live bucket list for the cell under the point, not a copy, or Nothing when
        ''' the owner has no index or the cell is empty. The caller must hold _sync.
        ''' </summary>
        Private Function FindCandidateKeys(
        ownerToken As DRAVOLIOCompositionScrollOwnerToken,
        pointLogical As SKPoint,
        scrollbarOnly As Boolean
    ) As List(Of String)
            Dim ownerKey = LookupOwnerKey(ownerToken)

            Dim ownerIndex As ScrollLookupIndex = Nothing

            If Not _lookupByOwner.TryGetValue(ownerKey, ownerIndex) Then
                Return Nothing
            End If

            Dim bucketKey = BuildBucketKey(pointLogical)
            Dim buckets = If(scrollbarOnly, ownerIndex.ScrollbarBuckets, ownerIndex.ViewportBuckets)

            Dim candidates As List(Of String) = Nothing

            If buckets.TryGetValue(bucketKey, candidates) Then
                Return candidates
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Rebuilds both lookup tables from _records. Only records with an adapter and overflowing
        ''' content are bucketed. Each is added under the global key and also under its own owner
        ''' key when that differs, so global queries see every region and owner queries see only
        ''' theirs.
        ''' </summary>
        Private Sub RebuildLookupIndex()
            _lookupByOwner.Clear()
            _logicalKeyLookup.Clear()

            For Each pair In _records
                Dim record = pair.Value
                If record Is Nothing Then Continue For

                ' The logical-key map includes non-overflowing records, so GetOffset still
                ' resolves them.
                If Not String.IsNullOrEmpty(record.LogicalKey) AndAlso record.Adapter IsNot Nothing Then
                    _logicalKeyLookup(record.LogicalKey) = record.Key
                End If

                If record.Adapter Is Nothing OrElse Not HasOverflow(record) Then
                    Continue For
                End If

                AddRecordToLookup(COMPOSITION_SCROLL_GLOBAL_LOOKUP_OWNER, record)

                Dim explicitOwner = LookupOwnerKey(record.OwnerToken)
                If Not String.Equals(explicitOwner, COMPOSITION_SCROLL_GLOBAL_LOOKUP_OWNER, StringComparison.Ordinal) Then
                    AddRecordToLookup(explicitOwner, record)
                End If
            Next
        End Sub

        Private Sub AddRecordToLookup(
            ownerKey As String,
            record As ScrollRecord
        )
            If record Is Nothing Then Return

            Dim ownerIndex As ScrollLookupIndex = Nothing

            If Not _lookupByOwner.TryGetValue(ownerKey, ownerIndex) Then
                ownerIndex = New ScrollLookupIndex()
                _lookupByOwner(ownerKey) = ownerIndex
            End If

            AddRegionToBuckets(
                ownerIndex.ViewportBuckets,
                record.Viewport,
                record.Key
            )

            AddRegionToBuckets(
                ownerIndex.ScrollbarBuckets,
                ScrollbarHitRegion(record),
                record.Key
            )
        End Sub

        ''' <summary>
        ''' Adds the key to every cell the rectangle touches. Left 90, right 200, top 0, bottom 100
        ''' gives columns 0 to 2 and rows 0 to 1, which is six buckets.
        ''' </summary>
        Private Sub AddRegionToBuckets(
            buckets As Dictionary(Of String, List(Of String)),
            region As SKRect,
            key As String
        )
            If buckets Is Nothing OrElse
               String.IsNullOrEmpty(key) OrElse
               region.IsEmpty Then
                Return
            End If

            ' The right and bottom edges are included, so a region ending exactly on a cell
            ' boundary is also listed in the next cell.
            Dim minX = BucketCoordinate(region.Left)
            Dim maxX = BucketCoordinate(region.Right)
            Dim minY = BucketCoordinate(region.Top)
            Dim maxY = BucketCoordinate(region.Bottom)

            For y = minY To maxY
                For x = minX To maxX
                    Dim bucketKey = BuildBucketKey(x, y)
                    Dim bucket As List(Of String) = Nothing

                    If Not buckets.TryGetValue(bucketKey, bucket) Then
                        bucket = New List(Of String)()
                        buckets(bucketKey) = bucket
                    End If

                    bucket.Add(key)
                Next
            Next
        End Sub

        Private Shared Function LookupOwnerKey(ownerToken As DRAVOLIOCompositionScrollOwnerToken) As String
            If ownerToken Is Nothing OrElse ownerToken.IsGlobal Then
                Return COMPOSITION_SCROLL_GLOBAL_LOOKUP_OWNER
            End If

            Return ownerToken.Key
        End Function

        Private Shared Function BuildBucketKey(point As SKPoint) As String
            Return BuildBucketKey(
            BucketCoordinate(point.X),
            BucketCoordinate(point.Y)
        )
        End Function

        ''' <summary>
        ''' Cell key "x:y" with invariant digits, so the same cell always produces the same string;
        ''' cell (2, -1) gives "2:-1".
        ''' </summary>
        Private Shared Function BuildBucketKey(
            x As Integer,
            y As Integer
        ) As String
            Return x.ToString(CultureInfo.InvariantCulture) &
               ":" &
               y.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Floors toward negative infinity, so -10 maps to cell -1 rather than 0. NaN and
        ''' infinities map to cell 0.
        ''' </summary>
        Private Shared Function BucketCoordinate(value As Single) As Integer
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0
            End If

            Return CInt(Math.Floor(value / COMPOSITION_SCROLL_LOOKUP_BUCKET_LOGICAL))
        End Function

        ''' <summary>
        ''' Scrollbar hit strip along the viewport's right edge. The gutter is max(13, 15) = 15, so
        ''' a viewport with right edge 400 is hit from x 385 to 400 over its full height.
        ''' </summary>
        Private Function ScrollbarHitRegion(record As ScrollRecord) As SKRect
            If record Is Nothing OrElse record.Viewport.IsEmpty Then
                Return SKRect.Empty
            End If

            Dim gutter = Math.Max(ScrollbarGutterLogical, 15.0!)

            Return New SKRect(
            record.Viewport.Right - gutter,
            record.Viewport.Top,
            record.Viewport.Right,
            record.Viewport.Bottom
        )
        End Function

        ''' <summary>
        ''' Content counts as overflowing only when it exceeds the viewport height by more than 0.5.
        ''' Content 600.4 over a viewport of 600 does not scroll; content 1000 does.
        ''' </summary>
        Private Function HasOverflow(record As ScrollRecord) As Boolean
            If record Is Nothing Then
                Return False
            End If

            If record.Viewport.IsEmpty Then
                Return False
            End If

            Return record.ContentHeight > record.ViewportHeight + 0.5!
        End Function

        ''' <summary>
        ''' Disposes the adapter, clears capture and hover that point at the key, and removes the
        ''' record. Both lookup tables are emptied, so hit-testing and GetOffset's logical fallback
        ''' find nothing until RebuildLookupIndex runs. The caller must hold _sync.
        ''' </summary>
        Private Sub RemoveRecord(key As String)
            Dim record As ScrollRecord = Nothing

            If _records.TryGetValue(key, record) Then
                If record IsNot Nothing AndAlso record.Adapter IsNot Nothing Then
                    Try
                        record.Adapter.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(RemoveRecord))
                    End Try
                End If

                If String.Equals(_capturedKey, key, StringComparison.Ordinal) Then
                    _capturedKey = Nothing
                End If

                If String.Equals(_hoverKey, key, StringComparison.Ordinal) Then
                    _hoverKey = Nothing
                End If

                _records.Remove(key)
                _lookupByOwner.Clear()
                _logicalKeyLookup.Clear()

            End If
        End Sub

        ''' <summary>
        ''' A null or global token matches every record, even a null one. Otherwise the record's
        ''' token must equal the given one.
        ''' </summary>
        Private Function IsOwnedRecord(
        record As ScrollRecord,
        ownerToken As DRAVOLIOCompositionScrollOwnerToken
    ) As Boolean
            If ownerToken Is Nothing OrElse ownerToken.IsGlobal Then
                Return True
            End If

            If record Is Nothing Then
                Return False
            End If

            Return DRAVOLIOCompositionScrollOwnerToken.Same(record.OwnerToken, ownerToken)
        End Function

        Private Shared Function BuildStorageKey(
        ownerToken As DRAVOLIOCompositionScrollOwnerToken,
        logicalKey As String
    ) As String
            ' The owner key is prefixed to the normalized logical key, so two owners can reuse the
            ' same logical key without sharing a record.
            Return If(ownerToken Is Nothing, String.Empty, ownerToken.Key) &
               "::" &
               NormalizeKey(logicalKey)
        End Function

        ''' <summary>
        ''' Surrounding whitespace is trimmed, so " a " and "a" name the same record.
        ''' </summary>
        Private Shared Function NormalizeKey(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return "DRAVOLIOPage.Form.Scroll"
            End If

            Return value.Trim()
        End Function

        ''' <summary>
        ''' NaN, infinities and negatives become 0, so a bad height cannot create overflow or break
        ''' the adapter update.
        ''' </summary>
        Private Shared Function SafeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0! Then
                Return 0.0!
            End If

            Return value
        End Function

        Private Shared Function NormalizeDpi(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0! Then
                Return 1.0!
            End If

            Return value
        End Function

        ''' <summary>
        ''' Per-region state held only by the outer class. Key is the storage key in _records, and
        ''' IsCaptured mirrors whether _capturedKey points at this record.
        ''' </summary>
        Private NotInheritable Class ScrollRecord
            Friend Key As String = String.Empty
            Friend LogicalKey As String = String.Empty
            Friend OwnerToken As DRAVOLIOCompositionScrollOwnerToken = DRAVOLIOCompositionScrollOwnerToken.GlobalOwner
            Friend Viewport As SKRect
            Friend ContentHeight As Single
            Friend ViewportHeight As Single
            Friend Adapter As SkiaScrollAdapter
            Friend LastTouchedUtc As DateTime
            Friend IsCaptured As Boolean
        End Class

        ''' <summary>
        ''' The two grid indexes of one owner, each mapping an "x:y" cell key to the storage keys of
        ''' regions touching that cell: whole viewports for wheel hits and scrollbar strips for
        ''' pointer hits.
        ''' </summary>
        Private NotInheritable Class ScrollLookupIndex
            Friend ReadOnly ViewportBuckets As _
            New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)

            Friend ReadOnly ScrollbarBuckets As _
            New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
        End Class
    End Class
End Namespace
