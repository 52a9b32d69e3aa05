' Catalogues weak or fallback layout paths and reports whether any still await review, in the same
' shape as the bypass audit. AuditWeakPaths builds six literal entries in a fixed order and passes
' them to the report. The report constructor filters out nulls and freezes the rest in a
' ReadOnlyCollection. IsClosedForCleanupLockdown is True exactly when no entry has the
' PendingReview status. The shown entries are CompatibilityOnly, EngineOwned or Closed, so the
' returned report is always closed for cleanup lockdown.
Imports System.Collections.ObjectModel

Namespace Layout

    ''' <summary>
    ''' Immutable description of one weak path. Owner and Guard are text for readers; no code here
    ''' enforces or checks them.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutWeakPathAuditItem
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Kind As DRAVOLIOSizeLayoutWeakPathKind
        Friend ReadOnly Property Status As DRAVOLIOSizeLayoutWeakPathStatus
        Friend ReadOnly Property Owner As String
        Friend ReadOnly Property Guard As String

        Friend Sub New(ByVal name As String,
                       ByVal kind As DRAVOLIOSizeLayoutWeakPathKind,
                       ByVal status As DRAVOLIOSizeLayoutWeakPathStatus,
                       ByVal owner As String,
                       ByVal guard As String)
            ' Null text becomes String.Empty, while Kind and Status are kept as passed.
            Me.Name = If(name, String.Empty)
            Me.Kind = kind
            Me.Status = status
            Me.Owner = If(owner, String.Empty)
            Me.Guard = If(guard, String.Empty)
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOSizeLayoutWeakPathAuditReport
        Private ReadOnly _items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutWeakPathAuditItem)

        ''' <summary>
        ''' Rejects null entries while copying. Because the private list is never exposed except
        ''' through the read-only wrapper, the report's contents are fixed once construction ends.
        ''' </summary>
        Friend Sub New(ByVal items As IEnumerable(Of DRAVOLIOSizeLayoutWeakPathAuditItem))
            Dim ls_Items = New List(Of DRAVOLIOSizeLayoutWeakPathAuditItem)
            If items IsNot Nothing Then
                For Each ls_Item In items
                    If ls_Item IsNot Nothing Then ls_Items.Add(ls_Item)
                Next
            End If
            _items = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutWeakPathAuditItem)(ls_Items)
        End Sub

        Friend ReadOnly Property Items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutWeakPathAuditItem)
            Get
                Return _items
            End Get
        End Property

        Friend ReadOnly Property TotalItems As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend ReadOnly Property PendingReviewItems As Integer
            Get
                ' Scanned afresh on each access; cost grows linearly with the item count.
                Return CountByStatus(DRAVOLIOSizeLayoutWeakPathStatus.PendingReview)
            End Get
        End Property

        Friend ReadOnly Property IsClosedForCleanupLockdown As Boolean
            Get
                ' CompatibilityOnly counts as settled here, just like Closed and EngineOwned.
                ' Example: AuditWeakPaths gives 2 CompatibilityOnly, 2 EngineOwned and 2 Closed,
                ' so the pending count is 0 and this returns True.
                Return PendingReviewItems = 0
            End Get
        End Property

        ''' <summary>
        ''' Matches on Status alone by enum equality; Kind plays no part in any count.
        ''' </summary>
        Private Function CountByStatus(ByVal status As DRAVOLIOSizeLayoutWeakPathStatus) As Integer
            Dim ls_Count = 0
            For Each ls_Item In _items
                If ls_Item.Status = status Then ls_Count += 1
            Next
            Return ls_Count
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOSizeLayoutWeakPathAuditor
        ''' <summary>
        ''' The class cannot be instantiated; callers use the shared AuditWeakPaths.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call builds a fresh list and report from constants. Changing an entry's status to
        ''' PendingReview is the only change in this method that would flip
        ''' IsClosedForCleanupLockdown to False.
        ''' </summary>
        Friend Shared Function AuditWeakPaths() As DRAVOLIOSizeLayoutWeakPathAuditReport
            Dim lo_Items = New List(Of DRAVOLIOSizeLayoutWeakPathAuditItem)

            lo_Items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
                         "IMASLayoutParticipant compatibility fallback",
                         DRAVOLIOSizeLayoutWeakPathKind.CompositionParticipantFallback,
                         DRAVOLIOSizeLayoutWeakPathStatus.CompatibilityOnly,
                         "DRAVOLIOControlLayoutMeasurer",
                         "Composition may consult the Friend-only IMASLayoutParticipant only after a concrete " &
                         "IMASIntrinsicSizeContract failed to provide usable DRAVOLIOSize facts."))

            lo_Items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
                         "Intrinsic fallback registry",
                         DRAVOLIOSizeLayoutWeakPathKind.IntrinsicFallbackRegistry,
                         DRAVOLIOSizeLayoutWeakPathStatus.CompatibilityOnly,
                         "DRAVOLIOIntrinsicSizeRegistry",
                         "Fallback sizes are generic diagnostic support after contract failure; they must emit " &
                         "DRAVOLIOSize.FallbackIntrinsicSize and must not encode per-control sizing policy."))

            lo_Items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
                         "Float surface size fallback",
                         DRAVOLIOSizeLayoutWeakPathKind.FloatSurfaceFallback,
                         DRAVOLIOSizeLayoutWeakPathStatus.EngineOwned,
                         "DRAVOLIOFloatSurfaceSizeContractResolver",
                         "MessageBox, FilePicker, and FileExplorer request builders consume " &
                         "IMASFloatSurfaceSizeContract first, then use the old resolver only as guarded fallback."))

            lo_Items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
                         "Popup anchor fallback",
                         DRAVOLIOSizeLayoutWeakPathKind.PopupAnchorFallback,
                         DRAVOLIOSizeLayoutWeakPathStatus.Closed,
                         "DRAVOLIOLayoutSlotBoundsResolver",
                         "ComboBox, command overflow, shell menus, tooltips, and FileExplorer toolbar anchors " &
                         "prefer FloatAnchorBounds from the active layout slot."))

            lo_Items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
                         "Local placement context fallback",
                         DRAVOLIOSizeLayoutWeakPathKind.LocalPlacementContext,
                         DRAVOLIOSizeLayoutWeakPathStatus.EngineOwned,
                         "DRAVOLIOControlBase.CreateLayoutSlotForBoundsInternal",
                         "Direct/local placement resolves a live host integration context before falling back to " &
                         "DRAVOLIOSizeLayoutIntegrationContext.Empty."))

            lo_Items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
                         "Source audit coverage",
                         DRAVOLIOSizeLayoutWeakPathKind.SourceAuditCoverage,
                         DRAVOLIOSizeLayoutWeakPathStatus.Closed,
                         "Privarex UI test harness source scanners",
                         "Lockdown tests scan source for forbidden raw slot construction, duplicated profile refresh, " &
                         "repaint-only theme changes, and stale popup/content geometry bypasses."))

            ' The report copies the list, so lo_Items can go out of scope without affecting it.
            Return New DRAVOLIOSizeLayoutWeakPathAuditReport(lo_Items)
        End Function
    End Class

End Namespace
