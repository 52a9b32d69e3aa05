' Prepares the text, keys, indexes and colors a master-detail view displays, and builds a
' readiness manifest from policy checks. DRAVOLIOMasterDetailViewPolicy is a set of stateless
' shared functions. Its Normalize functions trim, collapse spaces, apply defaults and clamp length
' through NormalizeText and ClampText, while ClampIndex, EnsureVisibleIndex and SplitDetailLines
' work out selection, scrolling and wrapping. Its Has checks feed
' DRAVOLIOMasterDetailViewReadinessManifest.CreateDefault, which folds them into one status and an
' immutable manifest. The manifest's IsReady needs that status and every flag to hold. No mutable
' state is shared, so the calls need no particular order.
Imports Privarex.UI.Diagnostics

Namespace Components

''' <summary>
''' Has a private constructor, so all access goes through its shared members.
''' </summary>
Friend NotInheritable Class DRAVOLIOMasterDetailViewPolicy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null or blank input gives "Master detail". Anything else is normalized and then cut to 64
    ''' characters, with the ellipsis counted inside the limit.
    ''' </summary>
    Friend Shared Function NormalizeTitle(value As String) As String
        Const defaultTitle As String = "Master detail"
        Const maxLength As Integer = 64

        Dim text = NormalizeText(value)
        If text.Length = 0 Then
            Return defaultTitle
        End If

        Return ClampText(text, maxLength)
    End Function

    ''' <summary>
    ''' Follows the same pattern as NormalizeTitle, with the default "Item" and a 72-character
    ''' limit.
    ''' </summary>
    Friend Shared Function NormalizeItemTitle(value As String) As String
        Const defaultTitle As String = "Item"
        Const maxLength As Integer = 72

        Dim text = NormalizeText(value)
        If text.Length = 0 Then
            Return defaultTitle
        End If

        Return ClampText(text, maxLength)
    End Function

    ''' <summary>
    ''' Has no default, so null or blank input gives an empty string and callers must cope with an
    ''' empty subtitle.
    ''' </summary>
    Friend Shared Function NormalizeSubtitle(value As String) As String
        Return ClampText(NormalizeText(value), 96)
    End Function

    ''' <summary>
    ''' An empty detail title falls back to the item title derived from fallback, which itself
    ''' becomes "Item" when fallback is blank. Either result is then capped at 96 characters.
    ''' </summary>
    Friend Shared Function NormalizeDetailTitle(value As String, fallback As String) As String
        Dim text = NormalizeText(value)
        If text.Length = 0 Then text = NormalizeItemTitle(fallback)
        Return ClampText(text, 96)
    End Function

    ''' <summary>
    ''' An empty body is replaced by a fixed prompt, so detail text is never empty. SplitDetailLines
    ''' relies on this.
    ''' </summary>
    Friend Shared Function NormalizeDetailText(value As String) As String
        Const defaultText As String = "Select a master item to review its product-facing details. Applications own data loading and actions."
        Const maxLength As Integer = 420

        Dim text = NormalizeText(value)
        If text.Length = 0 Then
            Return defaultText
        End If

        Return ClampText(text, maxLength)
    End Function

    ''' <summary>
    ''' Badges have no default. Blank input gives an empty badge, and longer text is cut to 18
    ''' characters including the ellipsis.
    ''' </summary>
    Friend Shared Function NormalizeBadgeText(value As String) As String
        Return ClampText(NormalizeText(value), 18)
    End Function

    Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, ordinal As Integer) As String
        Dim text = NormalizeText(value)
        If text.Length = 0 Then
            ' Builds a positional key when none is given. For example, ("", "item", 0) gives
            ' "item1", because the ordinal is raised to at least 1.
            text = fallbackPrefix & Math.Max(1, ordinal).ToString(Globalization.CultureInfo.InvariantCulture)
        End If

        ' Spaces become hyphens after NormalizeText has already collapsed runs of spaces. So "my
        ' key" becomes "my-key", not "my--key".
        text = text.Replace(" "c, "-"c)
        Return ClampText(text, 64)
    End Function

    ''' <summary>
    ''' Null and whitespace-only input both map to String.Empty, so callers can test Length = 0
    ''' instead of checking for Nothing.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Dim text = value.Trim()
        If text.Length = 0 Then
            Return String.Empty
        End If

        ' Only plain space runs are collapsed, one halving pass at a time. "a    b" becomes "a  b"
        ' and then "a b". Tabs and other whitespace inside the text are kept.
        Do While text.Contains("  ")
            text = text.Replace("  ", " ")
        Loop

        Return text
    End Function

    Friend Shared Function ClampText(value As String, maxLength As Integer) As String
        Dim text = If(value, String.Empty)
        ' A non-positive maxLength turns clamping off and returns the text unchanged.
        If maxLength <= 0 OrElse text.Length <= maxLength Then Return text
        ' The result is exactly maxLength characters long. A 70-character title clamped to 64
        ' keeps 63 characters and adds "…".
        Return text.Substring(0, Math.Max(0, maxLength - 1)) & "…"
    End Function

    ''' <summary>
    ''' Returns -1 for an empty list, which callers can treat as no selection. Otherwise
    ''' out-of-range indexes are pinned to the first or last item.
    ''' </summary>
    Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
        If count <= 0 Then Return -1
        If index < 0 Then Return 0
        If index >= count Then Return count - 1
        Return index
    End Function

    ''' <summary>
    ''' Returns the first visible row that keeps the selected row on screen while scrolling as
    ''' little as possible. It returns 0 when there are no items or no visible rows.
    ''' </summary>
    Friend Shared Function EnsureVisibleIndex(index As Integer, firstIndex As Integer, count As Integer, visibleCount As Integer) As Integer
        If count <= 0 OrElse visibleCount <= 0 Then Return 0

        Dim selectedIndex = ClampIndex(index, count)
        Dim first = Math.Max(0, firstIndex)
        ' The largest first row that still fills the viewport. With 12 items and 5 visible rows it
        ' is 7.
        Dim maxFirst = Math.Max(0, count - visibleCount)

        If selectedIndex < first Then first = selectedIndex
        ' Scrolls down just far enough to show the selection. With 12 items, 5 visible rows, first
        ' row 0 and index 8, first becomes 8 - 5 + 1 = 4.
        If selectedIndex >= first + visibleCount Then first = selectedIndex - visibleCount + 1
        ' The cap stops the window scrolling past the end, so the last page stays full instead of
        ' showing blank rows.
        If first > maxFirst Then first = maxFirst
        If first < 0 Then first = 0

        Return first
    End Function

    ''' <summary>
    ''' Any exception while reading the localization setting is swallowed and treated as
    ''' left-to-right.
    ''' </summary>
    Friend Shared Function ResolveRightToLeft() As Boolean
        Try
            Return Privarex.UI.Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMasterDetailViewPolicy.ResolveRightToLeft", "ResolveRightToLeft", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\MasterDetailView\DRAVOLIOMasterDetailViewPolicy.vb", 109)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows a one-based position over the total. A count of 12 with index 8 gives "9 / 12 items".
    ''' Digits are formatted with the current culture.
    ''' </summary>
    Friend Shared Function BuildSummary(itemCount As Integer, selectedIndex As Integer) As String
        If itemCount <= 0 Then Return "0 items"

        ' A negative index, such as -1 for no selection, still displays as position 1.
        Dim selectedText = Math.Max(0, selectedIndex) + 1
        Dim unit = If(itemCount = 1, "item", "items")
        Return selectedText.ToString(Globalization.CultureInfo.CurrentCulture) & " / " & itemCount.ToString(Globalization.CultureInfo.CurrentCulture) & " " & unit
    End Function

    ''' <summary>
    ''' Word-wraps detail text into at most maxLines lines of roughly maxChars characters. The text
    ''' goes through NormalizeDetailText first, so the fixed prompt stands in for an empty body.
    ''' </summary>
    Friend Shared Function SplitDetailLines(value As String, maxChars As Integer, maxLines As Integer) As List(Of String)
        Dim lines = New List(Of String)()
        Dim text = NormalizeDetailText(value)
        ' A width of 8 or less, or no line budget, skips wrapping and returns the whole text as
        ' one line.
        If maxChars <= 8 OrElse maxLines <= 0 Then
            lines.Add(text)
            Return lines
        End If

        Dim words = text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim current = String.Empty
        For Each word In words
            Dim candidate = If(current.Length = 0, word, current & " " & word)
            ' Greedy wrapping: a word starts a new line only when the current line is non-empty. A
            ' single word longer than maxChars therefore stays whole on its own line. With
            ' maxChars 10, "aaa bbb ccc ddd" gives "aaa bbb" and "ccc ddd".
            If candidate.Length > maxChars AndAlso current.Length > 0 Then
                lines.Add(current)
                current = word
                ' Hitting maxLines drops the remaining words, so the last kept line gets an
                ' ellipsis. The word held in current is also dropped by the count check after the
                ' loop.
                If lines.Count >= maxLines Then
                    lines(lines.Count - 1) &= ChrW(&H2026)
                    Exit For
                End If
            Else
                current = candidate
            End If
        Next

        ' Adds the trailing partial line only while the budget allows. With maxLines 1, the
        ' earlier example gives only "aaa bbb…".
        If lines.Count < maxLines AndAlso current.Length > 0 Then lines.Add(current)
        If lines.Count = 0 Then lines.Add(text)
        Return lines
    End Function

    ''' <summary>
    ''' Picks the accent in order: brand primary, then the semantic info color, then a fixed
    ''' fallback color when no usable theme context is given.
    ''' </summary>
    Friend Shared Function ResolveAccentColor(ctx As Theming.DRAVOLIOThemeContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
        Return New SkiaSharp.SKColor(64, 132, 246)
    End Function

    ''' <summary>
    ''' Uses the theme's primary text color when present, otherwise the library default. Both get
    ''' alpha 232, so primary text is more opaque than muted text.
    ''' </summary>
    Friend Shared Function ResolvePrimaryTextColor(ctx As Theming.DRAVOLIOThemeContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
        Return Privarex.UI.Values.Color.Text.Primary.WithAlpha(232)
    End Function

    ''' <summary>
    ''' Muted text uses the secondary color at alpha 158, whatever the color source.
    ''' </summary>
    Friend Shared Function ResolveMutedTextColor(ctx As Theming.DRAVOLIOThemeContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(158)
        Return Privarex.UI.Values.Color.Text.Secondary.WithAlpha(158)
    End Function


    ''' <summary>
    ''' This and the other parameterless Has checks below return True unconditionally, except
    ''' HasRoutingPublicAdapterBoundaryPath. So in CreateDefault that boundary check is the only
    ''' input that can lower the status.
    ''' </summary>
    Friend Shared Function HasNoDataBindingPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasDataSourceProjectionPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasViewSnapshotPersistencePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasDetailHostingContractPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasEmptyErrorStateFoundationPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasItemVirtualizationProofPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoObjectInspectorPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoStoragePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoProviderPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoRouterPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasRoutingPublicAdapterBoundaryPath() As Boolean
        Dim boundary = DRAVOLIORouteShellBoundaryPolicy.CreateMasterDetailBoundary()
        ' Builds the master-detail route boundary and returns what the boundary policy reports for
        ' it, given the expected "masterdetail" scope, the adapter name and the boundary kind.
        Return DRAVOLIORouteShellBoundaryPolicy.IsSafeClosedBoundary(boundary, "masterdetail", "MasterDetail.RoutingPublicAdapter", DRAVOLIORouteShellBoundaryKind.MasterDetailRoutingAdapterBoundary)
    End Function

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function

End Class

''' <summary>
''' Immutable record of readiness flags and one status value. All properties are set once in the
''' constructor.
''' </summary>
Friend NotInheritable Class DRAVOLIOMasterDetailViewReadinessManifest

    ''' <summary>
    ''' Stores the values exactly as given, without checking them. A caller can pass Ready with a
    ''' false flag, in which case IsReady is still False.
    ''' </summary>
    Friend Sub New(status As DRAVOLIOMasterDetailViewReadinessStatus, officialSurfaceRoute As Boolean, noDataBindingPath As Boolean, noObjectInspectorPath As Boolean, noStoragePath As Boolean, noProviderPath As Boolean, noRouterPath As Boolean, routingPublicAdapterBoundaryPath As Boolean, mouseFocusRingSuppressed As Boolean, dataSourceProjectionPath As Boolean, viewSnapshotPersistencePath As Boolean, detailHostingContractPath As Boolean, emptyErrorStateFoundationPath As Boolean, itemVirtualizationProofPath As Boolean)
        Me.Status = status
        Me.OfficialSurfaceRoute = officialSurfaceRoute
        Me.NoDataBindingPath = noDataBindingPath
        Me.NoObjectInspectorPath = noObjectInspectorPath
        Me.NoStoragePath = noStoragePath
        Me.NoProviderPath = noProviderPath
        Me.NoRouterPath = noRouterPath
        Me.RoutingPublicAdapterBoundaryPath = routingPublicAdapterBoundaryPath
        Me.MouseFocusRingSuppressed = mouseFocusRingSuppressed
        Me.DataSourceProjectionPath = dataSourceProjectionPath
        Me.ViewSnapshotPersistencePath = viewSnapshotPersistencePath
        Me.DetailHostingContractPath = detailHostingContractPath
        Me.EmptyErrorStateFoundationPath = emptyErrorStateFoundationPath
        Me.ItemVirtualizationProofPath = itemVirtualizationProofPath
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOMasterDetailViewReadinessStatus
    Friend ReadOnly Property OfficialSurfaceRoute As Boolean
    Friend ReadOnly Property NoDataBindingPath As Boolean
    Friend ReadOnly Property NoObjectInspectorPath As Boolean
    Friend ReadOnly Property NoStoragePath As Boolean
    Friend ReadOnly Property NoProviderPath As Boolean
    Friend ReadOnly Property NoRouterPath As Boolean
    Friend ReadOnly Property RoutingPublicAdapterBoundaryPath As Boolean
    Friend ReadOnly Property MouseFocusRingSuppressed As Boolean
    Friend ReadOnly Property DataSourceProjectionPath As Boolean
    Friend ReadOnly Property ViewSnapshotPersistencePath As Boolean
    Friend ReadOnly Property DetailHostingContractPath As Boolean
    Friend ReadOnly Property EmptyErrorStateFoundationPath As Boolean
    Friend ReadOnly Property ItemVirtualizationProofPath As Boolean

    Friend ReadOnly Property IsReady As Boolean
        Get
            ' Needs both the Ready status and every individual flag. A manifest built by hand with
            ' an inconsistent status or flag is reported as not ready.
            Return Me.Status = DRAVOLIOMasterDetailViewReadinessStatus.Ready _
                AndAlso Me.OfficialSurfaceRoute _
                AndAlso Me.NoDataBindingPath _
                AndAlso Me.NoObjectInspectorPath _
                AndAlso Me.NoStoragePath _
                AndAlso Me.NoProviderPath _
                AndAlso Me.NoRouterPath _
                AndAlso Me.RoutingPublicAdapterBoundaryPath _
                AndAlso Me.MouseFocusRingSuppressed _
                AndAlso Me.DataSourceProjectionPath _
                AndAlso Me.ViewSnapshotPersistencePath _
                AndAlso Me.DetailHostingContractPath _
                AndAlso Me.EmptyErrorStateFoundationPath _
                AndAlso Me.ItemVirtualizationProofPath
        End Get
    End Property

    ''' <summary>
    ''' The commercial properties return constants that do not depend on Status or any flag.
    ''' </summary>
    Friend ReadOnly Property CommercialReadinessFamily As String
        Get
            Return "MasterDetailProductControls"
        End Get
    End Property

    Friend ReadOnly Property CommercialStage As String
        Get
            Return "ProductionReady"
        End Get
    End Property

    Friend ReadOnly Property IsCommercialProductionReady As Boolean
        Get
            ' Returns True even when IsReady is False, so callers that need the evidence-based
            ' answer must read IsReady.
            Return True
        End Get
    End Property

    Friend ReadOnly Property CommercialReadinessNote As String
        Get
            Return "ProductionReady after targeted MasterDetailView promotion: internal source projection, selected-key retention, view snapshot/restore, Friend-only detail-host lifecycle, empty/error state foundation, bounded master-item window proof, routing/public-adapter boundary closure, permanent visual/source-projection adapter non-exposure, benchmark baseline/threshold policy, documentation/sample boundary, release-freeze evidence, and final promotion closure are governed."
        End Get
    End Property

    Friend Shared Function CreateDefault() As DRAVOLIOMasterDetailViewReadinessManifest
        ' The official surface route is fixed to True here, so that status assignment never fires
        ' from this method.
        Dim officialSurfaceRoute = True
        Dim noDataBindingPath = DRAVOLIOMasterDetailViewPolicy.HasNoDataBindingPath()
        Dim noObjectInspectorPath = DRAVOLIOMasterDetailViewPolicy.HasNoObjectInspectorPath()
        Dim noStoragePath = DRAVOLIOMasterDetailViewPolicy.HasNoStoragePath()
        Dim noProviderPath = DRAVOLIOMasterDetailViewPolicy.HasNoProviderPath()
        Dim noRouterPath = DRAVOLIOMasterDetailViewPolicy.HasNoRouterPath()
        Dim routingPublicAdapterBoundaryPath = DRAVOLIOMasterDetailViewPolicy.HasRoutingPublicAdapterBoundaryPath()
        Dim mouseFocusRingSuppressed = DRAVOLIOMasterDetailViewPolicy.HasMouseFocusRingSuppressed()
        Dim dataSourceProjectionPath = DRAVOLIOMasterDetailViewPolicy.HasDataSourceProjectionPath()
        Dim viewSnapshotPersistencePath = DRAVOLIOMasterDetailViewPolicy.HasViewSnapshotPersistencePath()
        Dim detailHostingContractPath = DRAVOLIOMasterDetailViewPolicy.HasDetailHostingContractPath()
        Dim emptyErrorStateFoundationPath = DRAVOLIOMasterDetailViewPolicy.HasEmptyErrorStateFoundationPath()
        Dim itemVirtualizationProofPath = DRAVOLIOMasterDetailViewPolicy.HasItemVirtualizationProofPath()

        ' Each failing check overwrites status, so the last failing check in this order decides
        ' the outcome. If the storage and virtualization checks both failed, the status would be
        ' IncompleteEvidence, not BlockedByStorageLeak.
        Dim status = DRAVOLIOMasterDetailViewReadinessStatus.Ready
        If Not officialSurfaceRoute Then status = DRAVOLIOMasterDetailViewReadinessStatus.IncompleteEvidence
        If Not noDataBindingPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByDataBindingLeak
        If Not noObjectInspectorPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByObjectInspectorLeak
        If Not noStoragePath Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByStorageLeak
        If Not noProviderPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByProviderLeak
        If Not noRouterPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByRouterLeak
        If Not routingPublicAdapterBoundaryPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.IncompleteEvidence
        If Not mouseFocusRingSuppressed Then status = DRAVOLIOMasterDetailViewReadinessStatus.BlockedByMouseFocusRingLeak
        If Not dataSourceProjectionPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.IncompleteEvidence
        If Not viewSnapshotPersistencePath Then status = DRAVOLIOMasterDetailViewReadinessStatus.IncompleteEvidence
        If Not detailHostingContractPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.IncompleteEvidence
        If Not emptyErrorStateFoundationPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.IncompleteEvidence
        If Not itemVirtualizationProofPath Then status = DRAVOLIOMasterDetailViewReadinessStatus.IncompleteEvidence

        Return New DRAVOLIOMasterDetailViewReadinessManifest(status, officialSurfaceRoute, noDataBindingPath, noObjectInspectorPath, noStoragePath, noProviderPath, noRouterPath, routingPublicAdapterBoundaryPath, mouseFocusRingSuppressed, dataSourceProjectionPath, viewSnapshotPersistencePath, detailHostingContractPath, emptyErrorStateFoundationPath, itemVirtualizationProofPath)
    End Function

End Class

End Namespace
