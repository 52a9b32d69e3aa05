' Assembles a page's layout tree from one ordered list of mixed entries: single controls,
' sections, nested group builders and included pages. Each adding call appends to the list in call
' order, and each group method appends its new builder before returning it. A builder's position
' is therefore fixed when it is created, while its settings are read only during BuildNode.
' BuildNode dispatches each entry by type and wraps the results in a page node, taking spacing and
' padding either from a profile resolved by ApplicationPage or from the manual values scaled by
' the size profile. CollectControls uses the same dispatch.
Imports System.ComponentModel

Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Application


Public NotInheritable Class DRAVOLIOApplicationLayoutPageBuilder

    ''' <summary>
    ''' Stores entries as Object; BuildEntryNode and CollectEntryControls recognise them through
    ''' TypeOf checks. A new entry type must be added to both of those methods, or it is dropped
    ''' from the layout and from control collection.
    ''' </summary>
    Private ReadOnly _entries As New List(Of Object)
    Private _spacing As Single = 14.0F
    ''' <summary>
    ''' The default padding comes from the size tokens and is used only when no application page
    ''' profile is active.
    ''' </summary>
    Private _padding As DRAVOLIOLayoutInset = DRAVOLIOApplicationLayoutSizeTokens.PagePadding()
    ''' <summary>
    ''' The value 0 is scaled and passed on unless a width is set, which is the same value the
    ''' profile path passes when its profile has no max width.
    ''' </summary>
    Private _maxContentWidth As Single = 0.0F
    ''' <summary>
    ''' While this is set, BuildNode uses the profile's spacing, padding and max width and ignores
    ''' the manual fields. Every manual spacing, padding or width setter clears it, so whichever of
    ''' ApplicationPage or a manual setter runs last decides the result.
    ''' </summary>
    Private _resolvedApplicationPageProfile As DRAVOLIOApplicationPageLayoutProfile = Nothing
    Private _verticalScrollEnabled As Boolean = False
    ''' <summary>
    ''' Stays empty until EnableVerticalScrollInternal runs; while it is empty, the property getter
    ''' substitutes the workspace key.
    ''' </summary>
    Private _verticalScrollKey As String = String.Empty

    '---------------------------------------------------------
    Public Function ApplicationPage(kind As DRAVOLIOApplicationPageLayoutKind,
                                    shell As DRAVOLIOApplicationWindowShell) As DRAVOLIOApplicationLayoutPageBuilder

        ' Resolves the profile at this call rather than at build time; the manual spacing, padding
        ' and max width stay stored but go unused while the profile is set.
        _resolvedApplicationPageProfile = DRAVOLIOApplicationLayoutPolicy.ResolvePage(kind, shell)
        Return Me

    End Function

    Private Sub ClearResolvedApplicationPageProfile()

        _resolvedApplicationPageProfile = Nothing

    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Spacing(value As Single) As DRAVOLIOApplicationLayoutPageBuilder

        ' Clearing first lets a manual value replace an earlier ApplicationPage result, and
        ' SafeNonNegative turns NaN, infinity and negatives into 0.
        ClearResolvedApplicationPageProfile()
        _spacing = SafeNonNegative(value)
        Return Me

    End Function

    Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutPageBuilder

        ClearResolvedApplicationPageProfile()
        _spacing = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me

    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(all As Single) As DRAVOLIOApplicationLayoutPageBuilder

        ClearResolvedApplicationPageProfile()
        _padding = New DRAVOLIOLayoutInset(all)
        Return Me

    End Function

    Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutPageBuilder

        ClearResolvedApplicationPageProfile()
        _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
        Return Me

    End Function

    ''' <summary>
    ''' Takes a ready-made inset unchanged and, like the other padding setters, drops any resolved
    ''' page profile.
    ''' </summary>
    Friend Function Padding(value As DRAVOLIOLayoutInset) As DRAVOLIOApplicationLayoutPageBuilder

        ClearResolvedApplicationPageProfile()
        _padding = value
        Return Me

    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOApplicationLayoutPageBuilder

        ClearResolvedApplicationPageProfile()
        _padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
        Return Me

    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function MaxContentWidth(value As Single) As DRAVOLIOApplicationLayoutPageBuilder

        ClearResolvedApplicationPageProfile()
        ' Stored unscaled; BuildNode later scales it with ScaleWidth.
        _maxContentWidth = SafeNonNegative(value)
        Return Me

    End Function

    Friend Function EnableVerticalScrollInternal(scrollKey As String) As DRAVOLIOApplicationLayoutPageBuilder

        ' The scroll settings are separate from the page profile, so ApplicationPage and the
        ' manual setters leave them alone. A null or blank key such as "  " trims to empty and is
        ' replaced by the workspace key, so the stored key is never empty once scrolling is
        ' enabled.
        _verticalScrollEnabled = True
        _verticalScrollKey = (If(scrollKey, String.Empty)).Trim()
        If _verticalScrollKey.Length = 0 Then
            _verticalScrollKey = "DRAVOLIOApplicationWindow.Pages.Workspace"
        End If
        Return Me

    End Function

    Friend ReadOnly Property IsVerticalScrollEnabledInternal As Boolean
        Get
            Return _verticalScrollEnabled
        End Get
    End Property

    Friend ReadOnly Property VerticalScrollKeyInternal As String
        Get
            ' The fallback is reached only while the stored key is empty, which means scrolling
            ' was never enabled; after that the stored key is returned as it is.
            Return If(_verticalScrollKey.Length = 0, "DRAVOLIOApplicationWindow.Pages.Workspace", _verticalScrollKey)
        End Get
    End Property

    Public Function Section(ParamArray controls() As DRAVOLIOControlBase) As DRAVOLIOApplicationLayoutPageBuilder

        ' Null controls are skipped, and if none remain no section is added, so Section() and
        ' Section(Nothing) leave the page unchanged.
        Dim sectionControls As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
        If controls IsNot Nothing Then
            For Each control As DRAVOLIOControlBase In controls
                If control IsNot Nothing Then
                    sectionControls.Add(New DRAVOLIOApplicationLayoutControlEntry(control, Nothing, DRAVOLIOLayoutCrossAlignment.Stretch))
                End If
            Next
        End If

        If sectionControls.Count > 0 Then
            ' Sections use a fixed gap of 6 and no padding, and each of their control entries is
            ' stretched and carries no size intent.
            _entries.Add(New DRAVOLIOApplicationLayoutSectionEntry(sectionControls, 6.0F, DRAVOLIOLayoutInset.Empty))
        End If

        Return Me

    End Function

    Public Function FullWidth(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationLayoutPageBuilder

        If control IsNot Nothing Then
            ' With no intent given, the control gets FillWidth. A given intent is kept as it is,
            ' and in both cases the alignment stays Stretch.
            _entries.Add(New DRAVOLIOApplicationLayoutControlEntry(control, If(sizeIntent, DRAVOLIOSize.FillWidth), DRAVOLIOLayoutCrossAlignment.Stretch))
        End If
        Return Me

    End Function

    Friend Function FullWidthUsingControlSize(control As DRAVOLIOControlBase) As DRAVOLIOApplicationLayoutPageBuilder

        If control IsNot Nothing Then
            ' Differs from FullWidth only by passing no size intent instead of defaulting to
            ' FillWidth.
            _entries.Add(New DRAVOLIOApplicationLayoutControlEntry(control, Nothing, DRAVOLIOLayoutCrossAlignment.Stretch))
        End If
        Return Me

    End Function

    Public Function Add(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationLayoutPageBuilder

        If control IsNot Nothing Then
            ' Plain Add aligns the control at Start instead of stretching it, and keeps the size
            ' intent as given, which may be Nothing.
            _entries.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Start))
        End If
        Return Me

    End Function

    Public Function Grid(columns As Integer) As DRAVOLIOApplicationLayoutGridBuilder

        ' The builder is stored before the caller configures it. The list holds the same object,
        ' so later calls on the returned builder still affect this page.
        Dim builder As New DRAVOLIOApplicationLayoutGridBuilder(columns)
        _entries.Add(builder)
        Return builder

    End Function

    Public Function Flow() As DRAVOLIOApplicationLayoutFlowBuilder

        Dim builder As New DRAVOLIOApplicationLayoutFlowBuilder()
        _entries.Add(builder)
        Return builder

    End Function

    Public Function StackVertical() As DRAVOLIOApplicationLayoutStackBuilder

        ' Both stack methods share one builder type; the orientation is fixed here and cannot
        ' change afterwards.
        Dim builder As New DRAVOLIOApplicationLayoutStackBuilder(DRAVOLIOLayoutOrientation.Vertical)
        _entries.Add(builder)
        Return builder

    End Function

    Public Function StackHorizontal() As DRAVOLIOApplicationLayoutStackBuilder

        Dim builder As New DRAVOLIOApplicationLayoutStackBuilder(DRAVOLIOLayoutOrientation.Horizontal)
        _entries.Add(builder)
        Return builder

    End Function

    Public Function ActionGroup() As DRAVOLIOApplicationActionGroupLayoutBuilder

        Dim builder As New DRAVOLIOApplicationActionGroupLayoutBuilder()
        _entries.Add(builder)
        Return builder

    End Function

    Public Function ActionGroup(buildAction As Action(Of DRAVOLIOApplicationActionGroupLayoutBuilder)) As DRAVOLIOApplicationLayoutPageBuilder

        ' The check runs before ActionGroup() does, so a null delegate throws without leaving an
        ' empty group in the list.
        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim builder As DRAVOLIOApplicationActionGroupLayoutBuilder = ActionGroup()
        ' The callback configures a group that is already in the list, and returning Me keeps the
        ' chain on the page rather than on the group.
        buildAction.Invoke(builder)
        Return Me

    End Function

    Public Function FilterBar() As DRAVOLIOApplicationFilterBarLayoutBuilder

        Dim builder As New DRAVOLIOApplicationFilterBarLayoutBuilder()
        _entries.Add(builder)
        Return builder

    End Function

    Public Function FilterBar(buildAction As Action(Of DRAVOLIOApplicationFilterBarLayoutBuilder)) As DRAVOLIOApplicationLayoutPageBuilder

        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim builder As DRAVOLIOApplicationFilterBarLayoutBuilder = FilterBar()
        buildAction.Invoke(builder)
        Return Me

    End Function

    Public Function FormRow() As DRAVOLIOApplicationFormRowLayoutBuilder

        Dim builder As New DRAVOLIOApplicationFormRowLayoutBuilder()
        _entries.Add(builder)
        Return builder

    End Function

    Public Function FormRow(buildAction As Action(Of DRAVOLIOApplicationFormRowLayoutBuilder)) As DRAVOLIOApplicationLayoutPageBuilder

        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim builder As DRAVOLIOApplicationFormRowLayoutBuilder = FormRow()
        buildAction.Invoke(builder)
        Return Me

    End Function

    Public Function Gallery() As DRAVOLIOApplicationGalleryLayoutBuilder

        Dim builder As New DRAVOLIOApplicationGalleryLayoutBuilder()
        _entries.Add(builder)
        Return builder

    End Function

    Public Function Gallery(buildAction As Action(Of DRAVOLIOApplicationGalleryLayoutBuilder)) As DRAVOLIOApplicationLayoutPageBuilder

        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim builder As DRAVOLIOApplicationGalleryLayoutBuilder = Gallery()
        buildAction.Invoke(builder)
        Return Me

    End Function

    Public Function SplitPane() As DRAVOLIOApplicationSplitPaneLayoutBuilder

        Dim builder As New DRAVOLIOApplicationSplitPaneLayoutBuilder()
        _entries.Add(builder)
        Return builder

    End Function

    Public Function SplitPane(buildAction As Action(Of DRAVOLIOApplicationSplitPaneLayoutBuilder)) As DRAVOLIOApplicationLayoutPageBuilder

        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim builder As DRAVOLIOApplicationSplitPaneLayoutBuilder = SplitPane()
        buildAction.Invoke(builder)
        Return Me

    End Function

    Friend Function IncludePage(page As DRAVOLIOApplicationLayoutPageBuilder) As DRAVOLIOApplicationLayoutPageBuilder

        ' Rejects Nothing and the page itself. The included page is stored by reference, so
        ' changes made to it after inclusion show up when this page is built.
        If page IsNot Nothing AndAlso Not ReferenceEquals(page, Me) Then
            _entries.Add(page)
        End If
        Return Me

    End Function

    Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode

        ' The normalized profile is passed to every nested builder, so the whole tree scales with
        ' one profile.
        Dim normalizedSizeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim children As New List(Of DRAVOLIOLayoutNode)()
        For Each entry As Object In _entries
            Dim node As DRAVOLIOLayoutNode = BuildEntryNode(entry, normalizedSizeProfile)
            ' An entry that BuildEntryNode does not recognise yields Nothing and is skipped rather
            ' than added as an empty child.
            If node IsNot Nothing Then
                children.Add(node)
            End If
        Next

        ' A resolved page profile supplies spacing and padding without applying the size profile,
        ' and a profile without a max width yields 0.
        If _resolvedApplicationPageProfile IsNot Nothing Then
            Return DRAVOLIOLayoutBuilder.Page(
                children,
                _resolvedApplicationPageProfile.Spacing,
                _resolvedApplicationPageProfile.Padding,
                If(_resolvedApplicationPageProfile.HasMaxContentWidth, _resolvedApplicationPageProfile.MaxContentWidth, 0.0F))
        End If

        ' On the manual path, spacing, padding and max width are all scaled by the same normalized
        ' profile. For example, when no setter was called, the defaults 14, the token page padding
        ' and 0 are the values that get scaled.
        Return DRAVOLIOLayoutBuilder.Page(
            children,
            DRAVOLIOLayoutSpacingResolver.ScaleLength(_spacing, normalizedSizeProfile),
            DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, normalizedSizeProfile),
            DRAVOLIOLayoutSpacingResolver.ScaleWidth(_maxContentWidth, normalizedSizeProfile))

    End Function

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))

        ' A null target is ignored.
        If target Is Nothing Then
            Return
        End If

        For Each entry As Object In _entries
            CollectEntryControls(entry, target)
        Next

    End Sub

    ''' <summary>
    ''' Control entries are built without a profile, while every other type receives it. The page
    ''' case recurses into an included page with the same profile, so nested pages share the outer
    ''' scaling.
    ''' </summary>
    Private Shared Function BuildEntryNode(entry As Object,
                                           profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutNode

        If TypeOf entry Is DRAVOLIOApplicationLayoutControlEntry Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutControlEntry).BuildNode()
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutSectionEntry Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutSectionEntry).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutGridBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutGridBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutFlowBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutFlowBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutStackBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutStackBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationSplitPaneLayoutBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationSplitPaneLayoutBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationActionGroupLayoutBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationActionGroupLayoutBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationFilterBarLayoutBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationFilterBarLayoutBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationFormRowLayoutBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationFormRowLayoutBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationGalleryLayoutBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationGalleryLayoutBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutPageBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutPageBuilder).BuildNode(profile)
        End If

        ' Reached only by an entry whose type is not listed above, and the caller drops the
        ' Nothing.
        Return Nothing

    End Function

    ''' <summary>
    ''' Checks the same types as BuildEntryNode, so the collected controls follow the same entry
    ''' order as the built nodes.
    ''' </summary>
    Private Shared Sub CollectEntryControls(entry As Object,
                                            target As IList(Of DRAVOLIOControlBase))

        If TypeOf entry Is DRAVOLIOApplicationLayoutControlEntry Then
            DirectCast(entry, DRAVOLIOApplicationLayoutControlEntry).CollectControls(target)
            Return
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutSectionEntry Then
            DirectCast(entry, DRAVOLIOApplicationLayoutSectionEntry).CollectControls(target)
            Return
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutGridBuilder Then
            DirectCast(entry, DRAVOLIOApplicationLayoutGridBuilder).CollectControls(target)
            Return
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutFlowBuilder Then
            DirectCast(entry, DRAVOLIOApplicationLayoutFlowBuilder).CollectControls(target)
            Return
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutStackBuilder Then
            DirectCast(entry, DRAVOLIOApplicationLayoutStackBuilder).CollectControls(target)
            Return
        End If

        If TypeOf entry Is DRAVOLIOApplicationSplitPaneLayoutBuilder Then
            DirectCast(entry, DRAVOLIOApplicationSplitPaneLayoutBuilder).CollectControls(target)
            Return
        End If

        If TypeOf entry Is DRAVOLIOApplicationActionGroupLayoutBuilder Then
            DirectCast(entry, DRAVOLIOApplicationActionGroupLayoutBuilder).CollectControls(target)
            Return
        End If

        If TypeOf entry Is DRAVOLIOApplicationFilterBarLayoutBuilder Then
            DirectCast(entry, DRAVOLIOApplicationFilterBarLayoutBuilder).CollectControls(target)
            Return
        End If

        If TypeOf entry Is DRAVOLIOApplicationFormRowLayoutBuilder Then
            DirectCast(entry, DRAVOLIOApplicationFormRowLayoutBuilder).CollectControls(target)
            Return
        End If

        If TypeOf entry Is DRAVOLIOApplicationGalleryLayoutBuilder Then
            DirectCast(entry, DRAVOLIOApplicationGalleryLayoutBuilder).CollectControls(target)
            Return
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutPageBuilder Then
            DirectCast(entry, DRAVOLIOApplicationLayoutPageBuilder).CollectControls(target)
        End If

    End Sub

    ''' <summary>
    ''' Used by the application layout builders to clean numeric setter values. NaN, positive or
    ''' negative infinity and negatives such as -2.5 return 0, while 0 and 16 come back unchanged.
    ''' </summary>
    Friend Shared Function SafeNonNegative(value As Single) As Single

        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If
        Return value

    End Function

End Class

End Namespace
