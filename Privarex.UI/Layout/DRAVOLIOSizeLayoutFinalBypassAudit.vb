' Builds a fixed catalogue of layout bypass paths and wraps it in a read-only report that decides
' lockdown readiness. AuditBypasses creates eight literal entries in a fixed order and hands them
' to the report constructor. The constructor drops null entries and freezes the rest behind a
' ReadOnlyCollection. The report recomputes its counts by scanning the items on every read, and
' IsClosedForRuntimeBypassLockdown depends only on how many entries are PendingReview. Every entry
' built here is Closed or EngineOwned, so the report AuditBypasses returns always reports itself
' closed.
Imports System.Collections.ObjectModel

Namespace Layout

    ''' <summary>
    ''' Immutable record of one audited bypass. Owner and Guard are descriptive text only; nothing
    ''' in this file resolves them against real members or checks that the guard holds.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutBypassAuditItem
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Kind As DRAVOLIOSizeLayoutBypassKind
        Friend ReadOnly Property Status As DRAVOLIOSizeLayoutBypassStatus
        Friend ReadOnly Property Owner As String
        Friend ReadOnly Property Guard As String

        Friend Sub New(ByVal name As String,
                       ByVal kind As DRAVOLIOSizeLayoutBypassKind,
                       ByVal status As DRAVOLIOSizeLayoutBypassStatus,
                       ByVal owner As String,
                       ByVal guard As String)
            ' Null strings become String.Empty, so readers never null-check Name, Owner or Guard.
            ' Kind and Status are stored exactly as passed, with no validation.
            Me.Name = If(name, String.Empty)
            Me.Kind = kind
            Me.Status = status
            Me.Owner = If(owner, String.Empty)
            Me.Guard = If(guard, String.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' Summary over a frozen set of bypass items. It has no mutators, so every derived property is
    ''' a pure function of the items captured at construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutBypassAuditReport
        Private ReadOnly _items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutBypassAuditItem)

        Friend Sub New(ByVal items As IEnumerable(Of DRAVOLIOSizeLayoutBypassAuditItem))
            ' Copying into a private list filters out Nothing entries, so TotalItems counts only
            ' real items and CountByStatus never dereferences null. A Nothing sequence yields an
            ' empty report rather than an exception.
            Dim ls_Items = New List(Of DRAVOLIOSizeLayoutBypassAuditItem)
            If items IsNot Nothing Then
                For Each ls_Item In items
                    If ls_Item IsNot Nothing Then ls_Items.Add(ls_Item)
                Next
            End If
            ' The wrapped list is local to this constructor and no other code holds it, so Items
            ' cannot change after construction.
            _items = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutBypassAuditItem)(ls_Items)
        End Sub

        Friend ReadOnly Property Items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutBypassAuditItem)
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
                ' Recomputed with a linear scan on each read; nothing is cached.
                Return CountByStatus(DRAVOLIOSizeLayoutBypassStatus.PendingReview)
            End Get
        End Property

        Friend ReadOnly Property IsClosedForRuntimeBypassLockdown As Boolean
            Get
                ' Only PendingReview blocks lockdown; Closed and EngineOwned do not. For example,
                ' AuditBypasses yields 4 Closed and 4 EngineOwned items, so PendingReviewItems is
                ' 0 and this is True. An empty report is also closed, because 0 = 0.
                Return PendingReviewItems = 0
            End Get
        End Property

        ''' <summary>
        ''' Compares each item's Status by enum equality, so items with Kind set to anything are
        ''' counted alike.
        ''' </summary>
        Private Function CountByStatus(ByVal status As DRAVOLIOSizeLayoutBypassStatus) As Integer
            Dim ls_Count = 0
            For Each ls_Item In _items
                If ls_Item.Status = status Then ls_Count += 1
            Next
            Return ls_Count
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOSizeLayoutBypassAuditor
        ''' <summary>
        ''' The private constructor leaves AuditBypasses as the only entry point.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a new list and report on each call, built only from literals, so results never
        ''' depend on runtime state. Items appear in the order of the Add calls below.
        ''' </summary>
        Friend Shared Function AuditBypasses() As DRAVOLIOSizeLayoutBypassAuditReport
            Dim lo_Items = New List(Of DRAVOLIOSizeLayoutBypassAuditItem)

            lo_Items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
                         "Raw popup anchors",
                         DRAVOLIOSizeLayoutBypassKind.RawPopupAnchor,
                         DRAVOLIOSizeLayoutBypassStatus.Closed,
                         "DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorLogical",
                         "ComboBox, FileExplorer toolbar, command overflow, menu triggers, and tooltips must prefer " &
                         "FloatAnchorBounds before any compatibility fallback."))

            lo_Items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
                         "Empty integration context leakage",
                         DRAVOLIOSizeLayoutBypassKind.EmptyIntegrationContext,
                         DRAVOLIOSizeLayoutBypassStatus.EngineOwned,
                         "DRAVOLIOControlBase.ResolveSizeLayoutIntegrationContextInternal",
                         "Component direct/local placement must resolve live Theme/Profile/DPI context before the " &
                         "documented Empty fallback is used."))

            lo_Items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
                         "Direct local placement",
                         DRAVOLIOSizeLayoutBypassKind.DirectLocalPlacement,
                         DRAVOLIOSizeLayoutBypassStatus.EngineOwned,
                         "DRAVOLIOControlBase.SetLayoutPlacementInternal",
                         "Local bounds updates stay Friend/internal and must create or preserve DRAVOLIOLayoutSlot facts " &
                         "before mutating BoundsLogical."))

            lo_Items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
                         "Content geometry bypass",
                         DRAVOLIOSizeLayoutBypassKind.ContentGeometryBypass,
                         DRAVOLIOSizeLayoutBypassStatus.Closed,
                         "DRAVOLIOControlBase.GetLayoutContentBoundsPxInternal",
                         "TextInput rendering/caret/IME, GroupBox, Toolbar, FileBrowser, FilePicker, FileExplorer, " &
                         "and ComboBox content consumers use ContentBounds gateways."))

            lo_Items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
                         "Float anchor bypass",
                         DRAVOLIOSizeLayoutBypassKind.FloatAnchorBypass,
                         DRAVOLIOSizeLayoutBypassStatus.Closed,
                         "DRAVOLIOControlBase.GetLayoutFloatAnchorBoundsPxInternal",
                         "Runtime float anchor gateways consume FloatAnchorBounds from the layout slot and do not " &
                         "calculate anchors from raw control BoundsLogical."))

            lo_Items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
                         "Theme/profile refresh bypass",
                         DRAVOLIOSizeLayoutBypassKind.ThemeProfileRefreshBypass,
                         DRAVOLIOSizeLayoutBypassStatus.EngineOwned,
                         "DRAVOLIOSkiaRootHost.SizeLayoutRefreshRequested",
                         "ThemeHost invalidation and RuntimeSizeProfile changes enter retained layout through one " &
                         "root-host refresh signal before repaint."))

            lo_Items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
                         "Direct slot factory bypass",
                         DRAVOLIOSizeLayoutBypassKind.DirectSlotFactoryBypass,
                         DRAVOLIOSizeLayoutBypassStatus.Closed,
                         "DRAVOLIOLayoutSlotFactory",
                         "Low-level DRAVOLIOLayoutSlot.FromOuterBounds/FromSizeResult construction is confined to " &
                         "DRAVOLIOLayoutSystem and DRAVOLIOLayoutSlotFactory."))

            lo_Items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
                         "Measurement cache bypass",
                         DRAVOLIOSizeLayoutBypassKind.MeasurementCacheBypass,
                         DRAVOLIOSizeLayoutBypassStatus.EngineOwned,
                         "DRAVOLIOLayoutMeasureEngine typed one-pass cache",
                         "Measure/arrange reuse is allowed only through typed pass-local keys and is cleared at the " &
                         "pass boundary."))

            ' The report constructor copies this list, so later changes to lo_Items would not
            ' reach the report.
            Return New DRAVOLIOSizeLayoutBypassAuditReport(lo_Items)
        End Function
    End Class

End Namespace
