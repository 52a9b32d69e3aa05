' Stateless Shared helpers for the tree grid fall into three groups. Normalizers trim input, turn
' line breaks and tabs into spaces and cap the length. Clamps bound column weights, selection
' indices and a fixed nine-row scroll window. Colour resolvers try theme sources in order and fall
' back to fixed values. The remaining functions are reflection probes over DRAVOLIOTreeGrid: some
' require named members with a given visibility, others scan every reflected member name and type
' name for forbidden substrings. Nothing is cached, so each probe re-reads metadata on every call,
' and the projection gate calls two of them before it exercises a live grid.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Reflection
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components

    ''' <summary>
    ''' Shared helpers for the tree grid: text and key normalization, index and scroll clamping,
    ''' theme colour fallbacks, and reflection checks that feed the readiness manifest. The
    ''' reflection checks look members up by exact name, so renaming a listed DRAVOLIOTreeGrid member, or
    ''' changing its scope, makes a check false at run time rather than failing the build.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeGridPolicy

        ''' <summary>
        ''' The empty Private constructor prevents instances; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A missing or whitespace-only title becomes "Tree grid", and longer titles are cut to 96
        ''' characters.
        ''' </summary>
        Friend Shared Function NormalizeTitle(ByVal value As String) As String
            Dim normalized As String = NormalizeText(value, "Tree grid", 96)
            If normalized.Length = 0 Then Return "Tree grid"
            Return normalized
        End Function

        ''' <summary>
        ''' Column headers are capped at 72 characters, shorter than the 96 allowed for row labels
        ''' and cell text.
        ''' </summary>
        Friend Shared Function NormalizeColumnHeader(ByVal value As String) As String
            Return NormalizeText(value, "Column", 72)
        End Function

        Friend Shared Function NormalizeRowLabel(ByVal value As String) As String
            Return NormalizeText(value, "Untitled row", 96)
        End Function

        ''' <summary>
        ''' Cell and filter text fall back to an empty string, so whitespace-only input yields ""
        ''' rather than placeholder text.
        ''' </summary>
        Friend Shared Function NormalizeCellText(ByVal value As String) As String
            Return NormalizeText(value, String.Empty, 96)
        End Function

        Friend Shared Function NormalizeFilterText(ByVal value As String) As String
            Return NormalizeText(value, String.Empty, 96)
        End Function

        ''' <summary>
        ''' Unlike NormalizeText, keys keep repeated inner spaces and are capped at 64 characters,
        ''' so "a  b" and "a b" stay distinct keys.
        ''' </summary>
        Friend Shared Function NormalizeKey(ByVal value As String, ByVal fallbackPrefix As String,
                                            ByVal fallbackIndex As Integer) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            ' The fallback is built only when the trimmed key is empty, and indices below 1 are
            ' raised to 1. For example, prefix "row" with index 0 gives "row1", and index 5 gives
            ' "row5".
            If normalized.Length = 0 Then normalized = fallbackPrefix & Math.Max(1, fallbackIndex).ToString(CultureInfo.InvariantCulture)
            normalized = normalized.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
            ' Two keys that differ only after the 64th character become equal here, so callers
            ' must tolerate duplicates.
            If normalized.Length > 64 Then normalized = normalized.Substring(0, 64)
            Return normalized
        End Function

        Friend Shared Function NormalizeText(ByVal value As String, ByVal fallback As String,
                                             ByVal maxLength As Integer) As String
            ' Trimming happens before the line-break replacement, so inner CR, LF and tab
            ' characters become spaces and never end up leading or trailing.
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then normalized = If(fallback, String.Empty)
            normalized = normalized.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
            ' Replace works in a single pass, so the loop repeats until no double space is left.
            ' For example, "a\r\n\tb" becomes "a   b" and then "a b".
            While normalized.Contains("  ")
                normalized = normalized.Replace("  ", " ")
            End While
            ' A maxLength of zero or less disables the cap. Because the cut comes after
            ' collapsing, the result can end in a single space.
            If maxLength > 0 AndAlso normalized.Length > maxLength Then normalized = normalized.Substring(0, maxLength)
            Return normalized
        End Function

        Friend Shared Function NormalizeWidthWeight(ByVal value As Single) As Single
            ' NaN and infinities become the neutral weight 1.0, and finite values are clamped to
            ' 0.25–4.0; for example, 0.1 gives 0.25 and 10 gives 4.0.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 1.0F
            If value < 0.25F Then Return 0.25F
            If value > 4.0F Then Return 4.0F
            Return value
        End Function

        Friend Shared Function ClampIndex(ByVal index As Integer, ByVal count As Integer) As Integer
            ' An empty or negative count yields -1, meaning no selection; otherwise the index is
            ' clamped, so index 7 with count 5 gives 4.
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' The window height is fixed at nine rows. The result is the top row index that keeps
        ''' selectedIndex inside rows top through top+8, moving the window as little as possible.
        ''' </summary>
        Friend Shared Function EnsureVisibleRowIndex(ByVal selectedIndex As Integer, ByVal currentTopIndex As Integer,
                                                     ByVal visibleRowCount As Integer) As Integer
            If visibleRowCount <= 0 Then Return 0
            Dim maxTop As Integer = Math.Max(0, visibleRowCount - 9)
            ' currentTopIndex is first clamped to 0..visibleRowCount-9, and with nine or fewer
            ' rows it is always 0.
            Dim top As Integer = Math.Max(0, Math.Min(currentTopIndex, maxTop))
            If selectedIndex < 0 Then Return top
            ' A selection above the window becomes the new top, so with top 3 and selected 1 the
            ' result is 1.
            If selectedIndex < top Then Return Math.Max(0, selectedIndex)
            ' A selection below the window is placed on the last row. With 20 rows, top 3 and
            ' selected 15, maxTop is 11 and the result is min(11, 7) = 7, showing rows 7–15.
            If selectedIndex >= top + 9 Then Return Math.Max(0, Math.Min(maxTop, selectedIndex - 9 + 1))
            Return top
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean
            ' Any exception from the localization lookup is reported to the silencer and treated
            ' as left-to-right.
            Try
                Return Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTreeGridPolicy.ResolveRightToLeft",
                                                          "ResolveRightToLeft",
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\TreeGrid\DRAVOLIOTreeGridPolicy.vb",
                                                          104)
                Return False
            End Try
        End Function

        Friend Shared Function BuildSummary(ByVal rowCount As Integer, ByVal columnCount As Integer,
                                            ByVal visibleRowCount As Integer) As String
            ' Only exactly 1 takes the singular form, so 0 reads "0 rows". Numbers use the current
            ' culture, so (1, 3, 0) gives "1 row • 3 columns • 0 visible".
            Dim rowsText As String = If(rowCount = 1, "1 row", rowCount.ToString(CultureInfo.CurrentCulture) & " rows")
            Dim columnsText As String = If(columnCount = 1, "1 column", columnCount.ToString(CultureInfo.CurrentCulture) & " columns")
            Dim visibleText As String = visibleRowCount.ToString(CultureInfo.CurrentCulture) & " visible"
            Return rowsText & " • " & columnsText & " • " & visibleText
        End Function

        Friend Shared Function ResolveAccentColor(ByVal ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            ' The brand primary colour wins over the semantic Info colour, and the fixed opaque
            ' RGB value applies only when neither theme is present.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return New SkiaSharp.SKColor(64, 132, 246)
        End Function

        Friend Shared Function ResolvePrimaryTextColor(ByVal ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            ' Both branches apply the same alpha of 232, so the theme only changes the hue. Muted
            ' text below uses 164 and is therefore more transparent.
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            Return Values.Color.Text.Primary.WithAlpha(232)
        End Function

        Friend Shared Function ResolveMutedTextColor(ByVal ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(164)
            Return Values.Color.Text.Secondary.WithAlpha(164)
        End Function

        ''' <summary>
        ''' Every condition must hold. Unsealing DRAVOLIOTreeGrid, or dropping the base class or either
        ''' interface, makes this false.
        ''' </summary>
        Friend Shared Function HasOfficialVisualSurface() As Boolean
            Dim treeGridType As Type = GetType(DRAVOLIOTreeGrid)
            ' The three type checks use IsAssignableFrom, so they also pass when the base class or
            ' an interface is inherited indirectly.
            Return treeGridType.IsPublic AndAlso treeGridType.IsClass AndAlso treeGridType.IsSealed AndAlso
                   GetType(DRAVOLIOControlBase).IsAssignableFrom(treeGridType) AndAlso
                   GetType(Composition.IMASLayoutParticipant).IsAssignableFrom(treeGridType) AndAlso
                   GetType(Layout.IMASIntrinsicSizeContract).IsAssignableFrom(treeGridType)
        End Function

        Friend Shared Function HasCachedProjectionPath() As Boolean
            Dim treeGridType As Type = GetType(DRAVOLIOTreeGrid)
            ' These lookups pass only Instance and NonPublic. A Friend or Private member satisfies
            ' them, while making one of these members Public or Shared makes the probe false.
            ' GetMethod by name alone throws AmbiguousMatchException if a listed method is
            ' overloaded.
            Return treeGridType.GetField("_visibleRowsCache", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetField("_treeRevision", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetField("_visibleRowsCacheRevision", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("InvalidateTreeProjection", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing
        End Function

        Friend Shared Function HasNoStoragePath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOTreeGrid), "Storage", "Repository", "Database", "Directory", "FileStream")
        End Function

        Friend Shared Function HasNoExternalProviderPath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOTreeGrid), "ExternalProvider", "RemoteProvider", "DataProvider", "Client")
        End Function

        Friend Shared Function HasNoBindingEnginePath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOTreeGrid), "BindingEngine", "Binder", "ViewModel")
        End Function

        Friend Shared Function HasItemsSourceProjectionPath() As Boolean
            Dim treeGridType As Type = GetType(DRAVOLIOTreeGrid)
            ' SetItemsSource must stay non-public. Friend counts as non-public to reflection,
            ' which lets the gate call it from the same assembly while a Public declaration would
            ' fail this probe.
            Return treeGridType.GetField("_itemsSource", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetField("_sourceRevision", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("SetItemsSource", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("RebuildRowsFromItemsSource", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("ReplaceRowsFromSource", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   GetType(DRAVOLIOTreeGridSourceRow) IsNot Nothing
        End Function

        Friend Shared Function HasViewportWindowingPath() As Boolean
            Dim treeGridType As Type = GetType(DRAVOLIOTreeGrid)
            Return treeGridType.GetField("_topRowIndex", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetField("_rowViewportCapacity", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("ResolveRowViewportMaxTop", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("GetVisibleSourceKeys", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing
        End Function

        Friend Shared Function HasSortFilterProjectionPath() As Boolean
            Dim treeGridType As Type = GetType(DRAVOLIOTreeGrid)
            ' These lookups include Public as well as NonPublic, so the members may have any
            ' visibility but must still be instance members.
            Return treeGridType.GetField("_rowFilterText", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetField("_sortColumnKey", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("FilterRows", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("ClearRowFilter", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("SortRowsByLabel", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("SortRowsByColumn", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("AppendVisibleRowIfAllowed", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("ApplyActiveSortToTree", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing
        End Function

        Friend Shared Function HasEditingContractPath() As Boolean
            Dim treeGridType As Type = GetType(DRAVOLIOTreeGrid)
            Return treeGridType.GetField("_editingRowKey", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetField("_editingDraftText", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("BeginEdit", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("UpdateEditDraft", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("CommitEdit", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("CancelEdit", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("TrySetRowLabel", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("TrySetRowValue", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing
        End Function

        Friend Shared Function HasSourceWriteBackAdapterPath() As Boolean
            Dim treeGridType As Type = GetType(DRAVOLIOTreeGrid)
            Dim adapterType As Type = GetType(DRAVOLIOTreeGridSourceWriteBackAdapter)
            ' The adapter methods may have any visibility, but the two grid write-back methods
            ' must be non-public instance methods.
            Return adapterType IsNot Nothing AndAlso
                   adapterType.GetMethod("CommitLabel", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   adapterType.GetMethod("CommitValue", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("TryWriteSourceRowLabel", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("TryWriteSourceRowValue", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing
        End Function

        Friend Shared Function HasIncrementalSourceUpdatePath() As Boolean
            Dim treeGridType As Type = GetType(DRAVOLIOTreeGrid)
            Return treeGridType.GetMethod("TryApplyIncrementalItemsSourceChange", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("TryApplyIncrementalSourceAdd", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("TryApplyIncrementalSourceRemove", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("TryApplyIncrementalSourceReplace", BindingFlags.Instance Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   GetType(DRAVOLIOTreeGridIncrementalSourceUpdateGate) IsNot Nothing
        End Function

        Friend Shared Function HasLargeDataWindowingProofPath() As Boolean
            Dim treeGridType As Type = GetType(DRAVOLIOTreeGrid)
            ' GetRealizedRowKeys passes the virtualization scan below because that scan matches
            ' only the whole substring "RealizationRange", not "Realized".
            Return treeGridType.GetMethod("CreateRowWindowSnapshot", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("GetRealizedRowKeys", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("HasBoundedRowWindow", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   treeGridType.GetMethod("SetDiagnosticRowViewportCapacity", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   GetType(DRAVOLIOTreeGridRowWindowSnapshot) IsNot Nothing
        End Function

        Friend Shared Function HasNoTreeViewDataGridWrapperPath() As Boolean
            ' "DataGrid" alone already matches any name containing "DataGridView". Names
            ' containing "TreeGrid" match none of these tokens.
            Return Not HasForbiddenMember(GetType(DRAVOLIOTreeGrid), "TreeView", "DataGridView", "DataGrid")
        End Function

        Friend Shared Function HasNoVirtualizationEnginePath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOTreeGrid), "Virtualization", "Virtualizer", "RealizationRange",
                                          "RecyclePool")
        End Function

        ''' <summary>
        ''' Only a WantsPointerFocus override declared on DRAVOLIOTreeGrid itself counts. Its return
        ''' value is not evaluated.
        ''' </summary>
        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return OverridesPointerFocusPolicy(GetType(DRAVOLIOTreeGrid))
        End Function

        ''' <summary>
        ''' Returns True when any field, property or method name, or its type's full name, contains
        ''' a token, ignoring case. For example, a field named _clientArea makes
        ''' HasNoExternalProviderPath false.
        ''' </summary>
        Private Shared Function HasForbiddenMember(ByVal type As Type, ByVal ParamArray tokens As String()) As Boolean
            ' Null input reports no forbidden member, so the HasNo… probes return True.
            If type Is Nothing OrElse tokens Is Nothing Then Return False

            ' DeclaredOnly is not set, so the scan also covers inherited members that reflection
            ' returns for these flags. Type names include the namespace, so any member whose type
            ' lives in a namespace containing a token also matches.
            For Each field As FieldInfo In type.GetFields(BindingFlags.Instance Or BindingFlags.Static Or
                                                          BindingFlags.Public Or BindingFlags.NonPublic)
                If ContainsAny(field.Name, tokens) OrElse
                   ContainsAny(field.FieldType.FullName, tokens) Then Return True
            Next

            For Each prop As PropertyInfo In type.GetProperties(BindingFlags.Instance Or BindingFlags.Static Or
                                                                BindingFlags.Public Or BindingFlags.NonPublic)
                If ContainsAny(prop.Name, tokens) OrElse
                   ContainsAny(prop.PropertyType.FullName, tokens) Then Return True
            Next

            For Each method As MethodInfo In type.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or
                                                             BindingFlags.Public Or BindingFlags.NonPublic)
                ' Property and event accessors and operators are skipped, because their property
                ' names are already covered by the property scan.
                If method.IsSpecialName Then Continue For
                ' ReturnType.FullName can be Nothing for generic parameters; ContainsAny treats
                ' that as an empty string.
                If ContainsAny(method.Name, tokens) OrElse ContainsAny(method.ReturnType.FullName, tokens) Then Return True
            Next

            Return False
        End Function

        Private Shared Function OverridesPointerFocusPolicy(ByVal type As Type) As Boolean
            If type Is Nothing Then Return False
            ' Only instance non-public methods are searched, so a Public WantsPointerFocus is not
            ' found. An overload of the same name would make GetMethod throw.
            Dim method As MethodInfo = type.GetMethod("WantsPointerFocus", BindingFlags.Instance Or BindingFlags.NonPublic)
            ' DeclaringType must be the given type itself, so a definition that exists only on a
            ' base class returns False.
            Return method IsNot Nothing AndAlso method.DeclaringType Is type AndAlso method.ReturnType Is GetType(Boolean)
        End Function

        Private Shared Function ContainsAny(ByVal value As String, ByVal tokens As IEnumerable(Of String)) As Boolean
            ' A Nothing value is scanned as an empty string, which matches no token.
            Dim text As String = If(value, String.Empty)
            For Each token As String In tokens
                ' Null or empty tokens are ignored rather than matching everything.
                If token IsNot Nothing AndAlso token.Length > 0 AndAlso
                   text.IndexOf(token, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Next
            Return False
        End Function

    End Class

End Namespace
