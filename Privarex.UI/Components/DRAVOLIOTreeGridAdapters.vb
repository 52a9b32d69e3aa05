' These types sit around a tree grid control. A write-back adapter forwards edited labels and cell
' values to the grid. An immutable snapshot records which row keys a scrolling window realized. An
' immutable source row normalizes a key, parent key, label and cell values, and can wrap any item.
' A layout plan turns a responsive profile into scaled pixel metrics and per-mode row and column
' limits. None of these types keeps shared mutable state, and apart from the adapter they are
' fixed once constructed.
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Components
''' <summary>
''' Each commit returns False when the tree is Nothing instead of throwing. Otherwise it returns
''' whatever the grid's matching Try method reports.
''' </summary>
Friend NotInheritable Class DRAVOLIOTreeGridSourceWriteBackAdapter
    Friend Function CommitLabel(tree As DRAVOLIOTreeGrid, rowKey As String, label As String) As Boolean
        Return If(tree Is Nothing, False, tree.TryWriteSourceRowLabel(rowKey, label))
    End Function

    Friend Function CommitValue(tree As DRAVOLIOTreeGrid, rowKey As String, columnKey As String, value As String) As Boolean
        Return If(tree Is Nothing, False, tree.TryWriteSourceRowValue(rowKey, columnKey, value))
    End Function
End Class

Friend NotInheritable Class DRAVOLIOTreeGridRowWindowSnapshot
    Private ReadOnly _keys As IReadOnlyList(Of String)

    ''' <summary>
    ''' Row indexes, the total and the capacity are clamped, but LastRowIndex is stored as given, so
    ''' it may be below FirstRowIndex. Keys are trimmed, and null or blank ones are dropped. Order
    ''' and duplicates are kept. For example, {" a ", Nothing, "", "b"} becomes {"a", "b"}.
    ''' </summary>
    Friend Sub New(firstRowIndex As Integer, lastRowIndex As Integer, totalVisibleRows As Integer,
                   requestedCapacity As Integer, projectionRevision As Integer, keys As IEnumerable(Of String))
        Me.FirstRowIndex = Math.Max(0, firstRowIndex)
        Me.LastRowIndex = lastRowIndex
        Me.TotalVisibleRows = Math.Max(0, totalVisibleRows)
        Me.RequestedCapacity = Math.Max(1, requestedCapacity)
        Me.ProjectionRevision = projectionRevision

        Dim ordered As New List(Of String)()
        If keys IsNot Nothing Then
            For Each keyValue In keys
                Dim key = If(keyValue, String.Empty).Trim()
                If key.Length > 0 Then ordered.Add(key)
            Next
        End If
        ' The keys are copied into an array, so later changes to the caller's sequence do not
        ' reach the snapshot.
        _keys = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(ordered.ToArray())
    End Sub

    Friend ReadOnly Property FirstRowIndex As Integer
    Friend ReadOnly Property LastRowIndex As Integer
    Friend ReadOnly Property TotalVisibleRows As Integer
    Friend ReadOnly Property RequestedCapacity As Integer
    Friend ReadOnly Property ProjectionRevision As Integer
    Friend ReadOnly Property RealizedRowKeys As IReadOnlyList(Of String)
        Get
            Return _keys
        End Get
    End Property
    Friend ReadOnly Property RealizedRowCount As Integer
        Get
            Return _keys.Count
        End Get
    End Property
    Friend ReadOnly Property IsEmpty As Boolean
        Get
            ' The snapshot counts as empty when either the visible total or the realized list is
            ' zero, even if the other is positive.
            Return TotalVisibleRows <= 0 OrElse RealizedRowCount <= 0
        End Get
    End Property
    Friend ReadOnly Property IsBounded As Boolean
        Get
            ' Because the constructor raises RequestedCapacity to at least 1, a capacity of 0 is
            ' stored as 1. One realized key is then still bounded, and two are not.
            Return RealizedRowCount <= RequestedCapacity
        End Get
    End Property
    Friend ReadOnly Property CoversPartialVisibleSet As Boolean
        Get
            ' For example, 100 visible rows with 20 realized rows gives True. Equal counts give
            ' False.
            Return TotalVisibleRows > RealizedRowCount
        End Get
    End Property

    ''' <summary>
    ''' The search is linear and ignores case. Stored keys are already trimmed, so the argument is
    ''' trimmed the same way before comparing. A blank argument never matches.
    ''' </summary>
    Friend Function ContainsKey(rowKey As String) As Boolean
        Dim key = If(rowKey, String.Empty).Trim()
        If key.Length = 0 Then Return False
        For Each realizedKey In _keys
            If String.Equals(realizedKey, key, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function
End Class

Friend NotInheritable Class DRAVOLIOTreeGridSourceRow
    Private ReadOnly _values As IReadOnlyList(Of String)

    ''' <summary>
    ''' Key and ParentKey are only trimmed, while the label and every value go through the grid
    ''' policy's normalization. The default empty ParentKey marks a row with no parent key.
    ''' </summary>
    Friend Sub New(key As String, label As String,
                   Optional values As IEnumerable(Of String) = Nothing,
                   Optional parentKey As String = "",
                   Optional expanded As Boolean = True)
        Me.Key = If(key, String.Empty).Trim()
        Me.ParentKey = If(parentKey, String.Empty).Trim()
        Me.Label = DRAVOLIOTreeGridPolicy.NormalizeRowLabel(label)
        Me.Expanded = expanded

        Dim copy As New List(Of String)()
        If values IsNot Nothing Then
            For Each value In values
                copy.Add(DRAVOLIOTreeGridPolicy.NormalizeCellText(value))
            Next
        End If

        ' When values is Nothing, the row gets an empty list rather than Nothing. The copy keeps
        ' the row independent of the caller's sequence.
        _values = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(copy.ToArray())
    End Sub

    Friend ReadOnly Property Key As String
    Friend ReadOnly Property ParentKey As String
    Friend ReadOnly Property Label As String
    Friend ReadOnly Property Expanded As Boolean

    Friend ReadOnly Property Values As IReadOnlyList(Of String)
        Get
            Return _values
        End Get
    End Property

    ''' <summary>
    ''' An item that is already a source row is returned as the same instance, and stableKey is then
    ''' ignored. Any other item becomes an expanded row with no values and no parent key. Its label
    ''' is the item's ToString text, or empty for Nothing.
    ''' </summary>
    Friend Shared Function FromItem(stableKey As String, item As Object) As DRAVOLIOTreeGridSourceRow
        Dim source = TryCast(item, DRAVOLIOTreeGridSourceRow)
        If source IsNot Nothing Then Return source

        Dim rowKey = If(stableKey, String.Empty).Trim()
        Dim text = If(item IsNot Nothing, item.ToString(), String.Empty)
        Return New DRAVOLIOTreeGridSourceRow(rowKey, text)
    End Function
End Class

Friend NotInheritable Class DRAVOLIOTreeGridLayoutPlan
    ''' <summary>
    ''' These eight thresholds are used only when no profile is supplied. In that case a default
    ''' profile is resolved from an empty size with the default size setting.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
        900.0F,
        500.0F,
        720.0F,
        380.0F,
        460.0F,
        260.0F,
        260.0F,
        170.0F)

    Private Sub New(
        profile As DRAVOLIOResponsiveLayoutProfile,
        dpi As Single,
        contentInsetPx As Single,
        headerHeightPx As Single,
        headerGapPx As Single,
        footerHeightPx As Single,
        footerGapPx As Single,
        gridHeaderHeightPx As Single,
        gridInnerInsetPx As Single,
        rowHeightPx As Single,
        rowGapPx As Single,
        summaryWidthPx As Single,
        maxVisibleRows As Integer,
        maxVisibleValueColumns As Integer,
        showHeader As Boolean,
        showHeaderSummary As Boolean,
        showFooter As Boolean)
        ' Create already resolves a non-null profile before calling this private constructor. The
        ' fallback repeats the same resolution in case a null ever reaches here.
        Dim resolved = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        ResponsiveProfile = resolved
        Mode = resolved.Mode
        ' A dpi that is NaN, infinite or not positive falls back to the profile's DpiScale. The
        ' result is never below 0.64.
        Me.Dpi = Math.Max(0.64F, PositiveOrDefault(dpi, resolved.DpiScale))
        Me.ContentInsetPx = PositiveOrZero(contentInsetPx)
        Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
        Me.HeaderGapPx = PositiveOrZero(headerGapPx)
        Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
        Me.FooterGapPx = PositiveOrZero(footerGapPx)
        Me.GridHeaderHeightPx = PositiveOrZero(gridHeaderHeightPx)
        Me.GridInnerInsetPx = PositiveOrZero(gridInnerInsetPx)
        ' A bad row height falls back to 12, and any smaller height is raised to 12. Row height is
        ' therefore never below 12 pixels.
        Me.RowHeightPx = Math.Max(12.0F, PositiveOrDefault(rowHeightPx, 12.0F))
        Me.RowGapPx = PositiveOrZero(rowGapPx)
        Me.SummaryWidthPx = PositiveOrZero(summaryWidthPx)
        ' At least one row and one value column are always allowed, whatever the caller passes.
        Me.MaxVisibleRows = Math.Max(1, maxVisibleRows)
        Me.MaxVisibleValueColumns = Math.Max(1, maxVisibleValueColumns)
        Me.ShowHeader = showHeader
        Me.ShowHeaderSummary = showHeaderSummary
        Me.ShowFooter = showFooter
    End Sub

    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOTreeGridLayoutPlan
        Dim resolved = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        ' Each of the three factors multiplies DpiScale by one profile scale and is floored at
        ' 0.64. For example, DpiScale 1.5 with ChromeScale 0.8 gives chromeDpi 1.2.
        Dim chromeDpi = Math.Max(0.64F, resolved.DpiScale * resolved.ChromeScale)
        Dim gapDpi = Math.Max(0.64F, resolved.DpiScale * resolved.GapScale)
        Dim contentDpi = Math.Max(0.64F, resolved.DpiScale * resolved.ContentScale)
        ' The header shows in every mode except Collapsed. The footer shows only in Full, Dense
        ' and Compact, and the header summary only in Full and Dense.
        Dim headerVisible = resolved.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        Dim footerVisible = resolved.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
             resolved.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
             resolved.Mode = DRAVOLIOResponsiveLayoutMode.Compact
        Dim showSummary = resolved.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
               resolved.Mode = DRAVOLIOResponsiveLayoutMode.Dense

        Dim defaultVisibleRows As Integer
        Dim defaultVisibleValueColumns As Integer
        ' The Math.Min calls reduce to fixed values: Dense gives 8 rows and 3 columns, Compact
        ' gives 6 and 2, and Collapsed or any other mode gives 4 and 1.
        Select Case resolved.Mode
            Case DRAVOLIOResponsiveLayoutMode.Full
                defaultVisibleRows = 9
                defaultVisibleValueColumns = 4
            Case DRAVOLIOResponsiveLayoutMode.Dense
                defaultVisibleRows = Math.Min(8, 9)
                defaultVisibleValueColumns = Math.Min(3, 4)
            Case DRAVOLIOResponsiveLayoutMode.Compact
                defaultVisibleRows = Math.Min(6, 9)
                defaultVisibleValueColumns = Math.Min(2, 4)
            Case Else
                defaultVisibleRows = Math.Min(4, 9)
                defaultVisibleValueColumns = 1
        End Select

        ' Each base size is multiplied by its factor. For example, with chromeDpi 1.25 the header
        ' is 52.5 pixels and the content inset is 20. A hidden header or footer gets zero height
        ' and zero gap. The plan's Dpi is the chrome factor, not the raw DpiScale.
        Return New DRAVOLIOTreeGridLayoutPlan(
             resolved,
             dpi:=chromeDpi,
             contentInsetPx:=16.0F * chromeDpi,
             headerHeightPx:=If(headerVisible, 42.0F * chromeDpi, 0.0F),
             headerGapPx:=If(headerVisible, 10.0F * gapDpi, 0.0F),
             footerHeightPx:=If(footerVisible, 26.0F * chromeDpi, 0.0F),
             footerGapPx:=If(footerVisible, 8.0F * gapDpi, 0.0F),
             gridHeaderHeightPx:=34.0F * chromeDpi,
             gridInnerInsetPx:=6.0F * gapDpi,
             rowHeightPx:=36.0F * contentDpi,
             rowGapPx:=4.0F * gapDpi,
             summaryWidthPx:=280.0F * chromeDpi,
             maxVisibleRows:=defaultVisibleRows,
             maxVisibleValueColumns:=defaultVisibleValueColumns,
             showHeader:=headerVisible,
             showHeaderSummary:=showSummary,
             showFooter:=footerVisible)
    End Function

    ''' <summary>
    ''' Zero counts as invalid here and takes the fallback.
    ''' </summary>
    Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
        Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F, fallback, value)
    End Function

    ''' <summary>
    ''' Unlike PositiveOrDefault, this keeps zero, so hidden parts can have zero height. Only
    ''' negative or non-finite values become 0.
    ''' </summary>
    Private Shared Function PositiveOrZero(value As Single) As Single
        Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F, 0.0F, value)
    End Function

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property ContentInsetPx As Single
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property HeaderGapPx As Single
    Friend ReadOnly Property FooterHeightPx As Single
    Friend ReadOnly Property FooterGapPx As Single
    Friend ReadOnly Property GridHeaderHeightPx As Single
    Friend ReadOnly Property GridInnerInsetPx As Single
    Friend ReadOnly Property RowHeightPx As Single
    Friend ReadOnly Property RowGapPx As Single
    Friend ReadOnly Property SummaryWidthPx As Single
    Friend ReadOnly Property MaxVisibleRows As Integer
    Friend ReadOnly Property MaxVisibleValueColumns As Integer
    Friend ReadOnly Property ShowHeader As Boolean
    Friend ReadOnly Property ShowHeaderSummary As Boolean
    Friend ReadOnly Property ShowFooter As Boolean
End Class
End Namespace
