' Collects page builders for up to six named application regions (command bar, sidebar, sidebar
' footer, content, inspector, footer). For a given logical viewport and size profile, it turns
' them into a layout model of region rectangles plus optional background panels. The fluent
' setters only record gaps, padding, size presets, placements and background options in fields;
' all measurement happens when BuildLayoutModel runs, so for any one field the last setter call
' wins. BuildLayoutModel trims the viewport by the reserved shell top and the outer padding, cuts
' full-width command and footer bands, then passes the rest to AddBodyRegions. AddBodyRegions lays
' out the sidebar, content and inspector columns from left to right, and can instead place the
' command bar or footer above or below the columns right of the sidebar. Base sizes are logical
' values multiplied at build time by the profile's GapScale, WidthScale or HeightScale.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming

Namespace Application

    ''' <summary>
    ''' Public semantic application-surface layout builder.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationSurfaceLayoutBuilder

        ''' <summary>
        ''' Registry that supplies the card visual styles for command and region backgrounds; the
        ''' constructor replaces Nothing with a new registry, so the style resolvers read it without
        ''' checks.
        ''' </summary>
        Private ReadOnly _backgroundRegistry As DRAVOLIOApplicationSurfaceBackgroundRegistry
        ''' <summary>
        ''' Page builders for each region; Nothing means the region was never set and yields no
        ''' region entry. Each region setter replaces the stored builder with a newly built one.
        ''' </summary>
        Private _commandBarPage As DRAVOLIOApplicationLayoutPageBuilder
        Private _sidebarPage As DRAVOLIOApplicationLayoutPageBuilder
        Private _sidebarFooterPage As DRAVOLIOApplicationLayoutPageBuilder
        Private _contentPage As DRAVOLIOApplicationLayoutPageBuilder
        Private _inspectorPage As DRAVOLIOApplicationLayoutPageBuilder
        Private _footerPage As DRAVOLIOApplicationLayoutPageBuilder

        ''' <summary>
        ''' Both background flags start off, so by default no background entries are emitted and
        ''' each page gets its full region bounds with no background padding.
        ''' </summary>
        Private _showCommandBackground As Boolean = False
        Private _showRegionBackgrounds As Boolean = False

        ''' <summary>
        ''' Material keys passed along with each background entry; the setters store them through
        ''' the material key normalizer, while these initial values are used unchanged.
        ''' </summary>
        Private _commandBackgroundSurfaceMaterialKey As String = "auto"
        Private _regionBackgroundSurfaceMaterialKey As String = "auto"

        ''' <summary>Application window shell whose standard top space is reserved above the surface content.</summary>
        Private _standardChromeShell As DRAVOLIOApplicationWindowShell

        ''' <summary>
        ''' Base insets between a background panel and the page inside it; ScaleInset scales them by
        ''' the size profile at build time, and they apply only while the matching background is
        ''' visible.
        ''' </summary>
        Private _commandBackgroundPadding As DRAVOLIOLayoutInset = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceCommandBackgroundPaddingInset()
        Private _regionBackgroundPadding As DRAVOLIOLayoutInset = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceRegionBackgroundPaddingInset()

        ''' <summary>
        ''' Auto lets ShouldPlaceCommandBarInMainArea pick the main area whenever a sidebar or
        ''' sidebar footer page exists.
        ''' </summary>
        Private _commandBarPlacement As DRAVOLIOApplicationSurfaceCommandBarPlacement =
            DRAVOLIOApplicationSurfaceCommandBarPlacement.Auto
        ''' <summary>
        ''' By default the footer spans the full surface bottom, below every column.
        ''' </summary>
        Private _footerPlacement As DRAVOLIOApplicationSurfaceFooterPlacement =
            DRAVOLIOApplicationSurfaceFooterPlacement.FullApplicationSurfaceBottom

        ''' <summary>
        ''' Base gaps in logical units before GapScale; the individual setters, Gap and Rhythm all
        ''' write these fields, so whichever call runs last wins.
        ''' </summary>
        Private _commandBodyGap As Single = 16F
        Private _bodyFooterGap As Single = 16F
        Private _columnGap As Single = 16F
        Private _sidebarFooterGap As Single = 16F

        ''' <summary>
        ''' Outer padding around the whole surface; ResolveOuterPadding scales it by GapScale and
        ''' sets its top side to zero when a shell top bar is reserved.
        ''' </summary>
        Private _outerPadding As DRAVOLIOLayoutInset = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceOuterPaddingInset()

        ''' <summary>
        ''' Size presets that ResolveSidebarWidth, ResolveBarHeight and ResolveFooterHeight turn
        ''' into sizes; the setters map undefined enum values back to Default.
        ''' </summary>
        Private _sidebarSize As DRAVOLIOApplicationSurfaceSideSize = DRAVOLIOApplicationSurfaceSideSize.Default
        Private _inspectorSize As DRAVOLIOApplicationSurfaceSideSize = DRAVOLIOApplicationSurfaceSideSize.Default
        Private _commandBarSize As DRAVOLIOApplicationSurfaceBarSize = DRAVOLIOApplicationSurfaceBarSize.Default
        Private _footerSize As DRAVOLIOApplicationSurfaceBarSize = DRAVOLIOApplicationSurfaceBarSize.Default
        Private _sidebarFooterSize As DRAVOLIOApplicationSurfaceBarSize = DRAVOLIOApplicationSurfaceBarSize.Default

        ''' <summary>
        ''' Width kept for the content column, scaled by WidthScale, before the side columns get any
        ''' space; it is ignored when no content page is set.
        ''' </summary>
        Private _minimumContentWidth As Single = 160F

        ''' <summary>
        ''' Passes Nothing so that the other constructor creates a private background registry.
        ''' </summary>
        Friend Sub New()
            Me.New(Nothing)
        End Sub

        ''' <summary>
        ''' A registry passed in is used as given; Nothing is replaced by a new instance so the
        ''' field is never empty.
        ''' </summary>
        Friend Sub New(backgroundRegistry As DRAVOLIOApplicationSurfaceBackgroundRegistry)
            _backgroundRegistry = If(backgroundRegistry, New DRAVOLIOApplicationSurfaceBackgroundRegistry())
        End Sub

#Region "Header Setup"

        ''' <summary>
        ''' The surface facade is gap-driven; Gap applies one scalable base gap to all generated regions.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function [Gap](value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' SafeNonNegative turns NaN, infinities and negatives into 0 before all four gaps are
            ' set; outer padding is left untouched, unlike Rhythm.
            ApplyAllRegionGaps(SafeNonNegative(value))
            Return Me
        End Function

        Public Function [Gap](value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' The spacing token is resolved to its base value and written to all four gaps;
            ' ApplyAllRegionGaps clamps it once more.
            ApplyAllRegionGaps(DRAVOLIOLayoutSpacingResolver.ResolveBase(value))
            Return Me
        End Function

        ''' <summary>Applies the shared layout rhythm to padding and region gaps.</summary>
        Public Function Rhythm(value As DRAVOLIOApplicationSurfaceRhythm) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Undefined rhythm values become Comfortable, which lands in Case Else. Every branch
            ' overwrites the outer padding and all four gaps, so an earlier Gap, Padding or
            ' single-gap call is discarded.
            Select Case NormalizeRhythm(value)
                ' ApplyRhythm argument order is outer padding, command-body gap, body-footer gap,
                ' column gap, then sidebar-footer gap.
                Case DRAVOLIOApplicationSurfaceRhythm.Compact
                    ApplyRhythm(
                        DRAVOLIOLayoutSpacing.Small,
                        DRAVOLIOLayoutSpacing.Small,
                        DRAVOLIOLayoutSpacing.Small,
                        DRAVOLIOLayoutSpacing.Small,
                        DRAVOLIOLayoutSpacing.Small)

                ' Spacious raises only the outer padding and the command-body gap to Spacious; the
                ' other three gaps stay Large.
                Case DRAVOLIOApplicationSurfaceRhythm.Spacious
                    ApplyRhythm(
                        DRAVOLIOLayoutSpacing.Spacious,
                        DRAVOLIOLayoutSpacing.Spacious,
                        DRAVOLIOLayoutSpacing.Large,
                        DRAVOLIOLayoutSpacing.Large,
                        DRAVOLIOLayoutSpacing.Large)

                ' Comfortable, and anything NormalizeRhythm maps to it, uses Large for the padding
                ' and all gaps.
                Case Else
                    ApplyRhythm(
                        DRAVOLIOLayoutSpacing.Large,
                        DRAVOLIOLayoutSpacing.Large,
                        DRAVOLIOLayoutSpacing.Large,
                        DRAVOLIOLayoutSpacing.Large,
                        DRAVOLIOLayoutSpacing.Large)
            End Select

            Return Me
        End Function

        Public Function CompactRhythm() As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Rhythm(DRAVOLIOApplicationSurfaceRhythm.Compact)
        End Function

        Public Function ComfortableRhythm() As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Rhythm(DRAVOLIOApplicationSurfaceRhythm.Comfortable)
        End Function

        Public Function SpaciousRhythm() As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Rhythm(DRAVOLIOApplicationSurfaceRhythm.Spacious)
        End Function

        ''' <summary>Sets the vertical gap between the command bar band and the body area.</summary>
        Public Function CommandBodyGap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Stored as a base value; ResolveCommandBodyGap multiplies it by GapScale at build
            ' time. The same gap follows the command bar in both the full-top and main-area
            ' placements.
            _commandBodyGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function CommandBodyGap(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' The raw logical number is clamped to be non-negative and fills the same field as the
            ' token overload.
            _commandBodyGap = SafeNonNegative(value)
            Return Me
        End Function

        ''' <summary>Sets the vertical gap between the body area and the footer band.</summary>
        Public Function BodyFooterGap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Used above the footer in both footer placements, after the footer height is taken
            ' from the bottom.
            _bodyFooterGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function BodyFooterGap(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Same field as the token overload; NaN, infinities and negatives become 0.
            _bodyFooterGap = SafeNonNegative(value)
            Return Me
        End Function

        ''' <summary>Sets the horizontal gap between sidebar, content, and inspector regions.</summary>
        Public Function ColumnGap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Charged once between each pair of adjacent visible columns, so with all three
            ' columns it counts twice in the width budget.
            _columnGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function ColumnGap(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
            _columnGap = SafeNonNegative(value)
            Return Me
        End Function

        ''' <summary>Sets the gap between the optional sidebar body and sidebar footer.</summary>
        Public Function SidebarFooterGap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Applies only when a sidebar footer page exists, between the sidebar body and the
            ' footer inside the sidebar's content rectangle.
            _sidebarFooterGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function SidebarFooterGap(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
            _sidebarFooterGap = SafeNonNegative(value)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Padding(all As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Stored as given and scaled by GapScale later; the top side still drops to zero when
            ' a shell top bar is reserved.
            _outerPadding = New DRAVOLIOLayoutInset(all)
            Return Me
        End Function

        Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' The token resolves to a base inset, which ResolveOuterPadding scales at build time.
            _outerPadding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Padding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Per-side values are kept as given; each side is multiplied by GapScale at build
            ' time.
            _outerPadding = New DRAVOLIOLayoutInset(left, top, right, bottom)
            Return Me
        End Function

        ''' <summary>Sets the width preset for the left sidebar column.</summary>
        Public Function SidebarSize(size As DRAVOLIOApplicationSurfaceSideSize) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Undefined enum values fall back to Default, which ResolveSidebarWidth maps to 280
            ' logical units before WidthScale.
            _sidebarSize = NormalizeSidebarSize(size)
            Return Me
        End Function

        ''' <summary>Sets the width preset for the right inspector column.</summary>
        Public Function InspectorSize(size As DRAVOLIOApplicationSurfaceSideSize) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Uses the same width presets as the sidebar and is shrunk by the same proportional
            ' factor when space is short.
            _inspectorSize = NormalizeSidebarSize(size)
            Return Me
        End Function

        ''' <summary>Sets the preset height for the command bar band.</summary>
        Public Function CommandBarSize(size As DRAVOLIOApplicationSurfaceBarSize) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Applies to both command bar placements; ResolveCommandBarHeight turns the preset
            ' into a height.
            _commandBarSize = NormalizeBarSize(size)
            Return Me
        End Function

        ''' <summary>Sets the preset height for the footer band.</summary>
        Public Function FooterSize(size As DRAVOLIOApplicationSurfaceBarSize) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Footer presets are read from their own height table in ResolveFooterHeight, not the
            ' generic bar table.
            _footerSize = NormalizeBarSize(size)
            Return Me
        End Function

        ''' <summary>Sets the preset height for the sidebar footer region.</summary>
        Public Function SidebarFooterSize(size As DRAVOLIOApplicationSurfaceBarSize) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' The sidebar footer uses the generic bar height table in ResolveBarHeight, like the
            ' command bar.
            _sidebarFooterSize = NormalizeBarSize(size)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function MinimumContentWidth(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Multiplied by WidthScale in AddBodyRegions; raising it shrinks the side columns
            ' sooner on narrow surfaces.
            _minimumContentWidth = SafeNonNegative(value)
            Return Me
        End Function

        ''' <summary>Shows or hides the command bar background tone.</summary>
        Public Function ShowCommandBackground(visible As Boolean) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Has an effect only when a command bar page exists; it adds a background entry and
            ' places the command page in padded, vertically centered bounds.
            _showCommandBackground = visible
            Return Me
        End Function

        ''' <summary>
        ''' Shows or hides the region background tones.
        ''' Backgrounds are emitted as application-surface background entries of the layout model.
        ''' </summary>
        Public Function ShowRegionBackgrounds(visible As Boolean) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Also makes each region page use padded inner bounds, because
            ' ResolveRegionContentBounds checks this same flag.
            _showRegionBackgrounds = visible
            Return Me
        End Function

        ''' <summary>Selects a token/theme-resolved surface material key for the command bar background panel.</summary>
        Public Function WithCommandBackgroundSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' The normalized key is stored and passed unchanged to each command background entry.
            _commandBackgroundSurfaceMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
            Return Me
        End Function

        ''' <summary>Selects a token/theme-resolved surface material key for visible sidebar/content/inspector/footer background panels.</summary>
        Public Function WithRegionBackgroundSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' The normalized key is given to every region background entry: sidebar, content,
            ' inspector and footer alike.
            _regionBackgroundSurfaceMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
            Return Me
        End Function

        ''' <summary>
        ''' Windowed-application chrome hook. The surface reserves the shell's logical top space
        ''' (shell.StandardContentTopLogical) above the CommandBar and drops the outer top padding.
        ''' </summary>
        Public Function ReserveStandardTopBar(shell As DRAVOLIOApplicationWindowShell) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' The shell is read only during layout, through StandardContentTopLogical; while it is
            ' set, the outer top padding is also dropped.
            If shell Is Nothing Then Throw New ArgumentNullException("shell")
            _standardChromeShell = shell
            Return Me
        End Function

        Public Function ApplicationChrome(shell As DRAVOLIOApplicationWindowShell) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Alias of ReserveStandardTopBar with the same null check.
            Return ReserveStandardTopBar(shell)
        End Function

        ''' <summary>Sets where a CommandBar page is composed: Auto, full application top, or main-area top.</summary>
        Public Function CommandBarPlacement(placement As DRAVOLIOApplicationSurfaceCommandBarPlacement) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Undefined placement values are normalized to Auto.
            _commandBarPlacement = NormalizeCommandBarPlacement(placement)
            Return Me
        End Function

        Public Function CommandBarFullApplicationSurfaceTop() As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return CommandBarPlacement(DRAVOLIOApplicationSurfaceCommandBarPlacement.FullApplicationSurfaceTop)
        End Function

        Public Function CommandBarMainAreaTop() As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return CommandBarPlacement(DRAVOLIOApplicationSurfaceCommandBarPlacement.MainAreaTop)
        End Function

        ''' <summary>Sets where a footer page is composed: full application bottom or main-area bottom.</summary>
        Public Function FooterPlacement(placement As DRAVOLIOApplicationSurfaceFooterPlacement) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Undefined placement values fall back to the full surface bottom.
            _footerPlacement = NormalizeFooterPlacement(placement)
            Return Me
        End Function

        Public Function FooterFullApplicationSurfaceBottom() As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return FooterPlacement(DRAVOLIOApplicationSurfaceFooterPlacement.FullApplicationSurfaceBottom)
        End Function

        Public Function FooterMainAreaBottom() As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return FooterPlacement(DRAVOLIOApplicationSurfaceFooterPlacement.MainAreaBottom)
        End Function

#End Region

#Region "Surface Pages"

        Public Function CommandBar(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Replaces any earlier command bar page; a null action throws inside CreateRegionPage
            ' before the field is assigned.
            _commandBarPage = CreateRegionPage(buildAction)
            Return Me
        End Function

        ''' <summary>Sets the main navigation/page-control region. The logical semantic axis can be Sidebar, LeftSide, or Navigation.</summary>
        Public Function Sidebar(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' The sidebar column exists when either this page or a sidebar footer page is set.
            _sidebarPage = CreateRegionPage(buildAction)
            Return Me
        End Function

        Public Function Sidebar(size As DRAVOLIOApplicationSurfaceSideSize, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Sets the normalized width preset and the page together, as SidebarSize followed by
            ' Sidebar would.
            _sidebarSize = NormalizeSidebarSize(size)
            _sidebarPage = CreateRegionPage(buildAction)
            Return Me
        End Function

        ''' <summary>
        ''' Navigation, LeftSide and Sidebar all write the same sidebar fields; the last call wins.
        ''' </summary>
        Public Function Navigation(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Sidebar(buildAction)
        End Function

        Public Function Navigation(size As DRAVOLIOApplicationSurfaceSideSize, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Sidebar(size, buildAction)
        End Function

        Public Function LeftSide(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Sidebar(buildAction)
        End Function

        Public Function LeftSide(size As DRAVOLIOApplicationSurfaceSideSize, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Sidebar(size, buildAction)
        End Function

        Public Function SidebarFooter(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' A sidebar footer on its own still creates the sidebar column, and it still sends an
            ' Auto command bar into the main area.
            _sidebarFooterPage = CreateRegionPage(buildAction)
            Return Me
        End Function

        Public Function Content(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Content is the only column that keeps MinimumContentWidth and takes whatever width
            ' the side columns leave.
            _contentPage = CreateRegionPage(buildAction)
            Return Me
        End Function

        ''' <summary>
        ''' Workspace and MainContent are aliases that write the same content page field.
        ''' </summary>
        Public Function Workspace(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Content(buildAction)
        End Function

        Public Function MainContent(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Content(buildAction)
        End Function

        Public Function Inspector(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' The inspector is anchored to the right edge of the main area at its scaled preset
            ' width.
            _inspectorPage = CreateRegionPage(buildAction)
            Return Me
        End Function

        Public Function Inspector(size As DRAVOLIOApplicationSurfaceSideSize, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            _inspectorSize = NormalizeSidebarSize(size)
            _inspectorPage = CreateRegionPage(buildAction)
            Return Me
        End Function

        ''' <summary>
        ''' Alias of Inspector; both write the same page and size fields.
        ''' </summary>
        Public Function RightSide(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Inspector(buildAction)
        End Function

        Public Function RightSide(size As DRAVOLIOApplicationSurfaceSideSize, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            Return Inspector(size, buildAction)
        End Function

        Public Function Footer(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
            ' Placement and height are read from FooterPlacement and FooterSize only at build
            ' time.
            _footerPage = CreateRegionPage(buildAction)
            Return Me
        End Function

#End Region

#Region "Surface Composition"

        Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
            ' Pages are visited in a fixed order (command bar, sidebar, sidebar footer, content,
            ' inspector, footer), and unset pages are skipped.
            If target Is Nothing Then Return

            CollectPageControls(_commandBarPage, target)
            CollectPageControls(_sidebarPage, target)
            CollectPageControls(_sidebarFooterPage, target)
            CollectPageControls(_contentPage, target)
            CollectPageControls(_inspectorPage, target)
            CollectPageControls(_footerPage, target)
        End Sub

        Friend Function BuildRegionEntries(
                viewportLogical As SKRect,
                sizeProfile As DRAVOLIOSizeProfile) _
            As IReadOnlyList(Of DRAVOLIOApplicationLayoutRegionEntry)

            ' Builds the full model and returns only its region entries, dropping the background
            ' entries.
            Return BuildLayoutModel(viewportLogical, sizeProfile).RegionEntries
        End Function

        Friend Function BuildLayoutModel(
                viewportLogical As SKRect,
                sizeProfile As DRAVOLIOSizeProfile) _
            As DRAVOLIOApplicationSurfaceLayoutModel

            Dim entries As New List(Of DRAVOLIOApplicationLayoutRegionEntry)()
            Dim backgroundEntries As New List(Of DRAVOLIOApplicationSurfaceBackgroundEntry)()

            ' A viewport of 1 unit or less in either direction yields an empty model rather than
            ' degenerate rectangles.
            If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 1F OrElse viewportLogical.Height <= 1F Then
                Return New DRAVOLIOApplicationSurfaceLayoutModel(entries, backgroundEntries)
            End If

            ' The profile is normalized once, and the gaps are scaled here so the top-level bands
            ' and AddBodyRegions share the same values.
            Dim profile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            Dim commandBodyGap = ResolveCommandBodyGap(profile)
            Dim bodyFooterGap = ResolveBodyFooterGap(profile)
            Dim columnGap = ResolveColumnGap(profile)
            Dim sidebarFooterGap = ResolveSidebarFooterGap(profile)

            ' The shell top is reserved first, then the outer padding is applied. Example:
            ' viewport 0,0,1200,800 with 40 reserved and padding 24 on the left, right and bottom
            ' gives content from 24,40 to 1176,776.
            Dim contentViewport = ResolveApplicationSurfaceContentViewport(viewportLogical)
            Dim content = DRAVOLIOLayoutInset.ApplyInside(contentViewport, ResolveOuterPadding(profile))
            If content.IsEmpty OrElse content.Width <= 1F OrElse content.Height <= 1F Then
                Return New DRAVOLIOApplicationSurfaceLayoutModel(entries, backgroundEntries)
            End If

            Dim bodyBounds = content
            ' Placements are decided before any cutting, so the full-width bands are skipped when
            ' their pages belong in the main area.
            Dim commandInMainArea = ShouldPlaceCommandBarInMainArea()
            Dim footerInMainArea = ShouldPlaceFooterInMainArea()

            ' Full-width command band: its height is capped at the remaining height, then the body
            ' moves down by that height plus the command-body gap, and MoveTop stops it at the
            ' bottom.
            If _commandBarPage IsNot Nothing AndAlso Not commandInMainArea Then
                Dim commandHeight = Math.Min(ResolveCommandBarHeight(_commandBarSize, profile), bodyBounds.Height)
                If commandHeight > 0F Then
                    Dim commandRect As New SKRect(
                        bodyBounds.Left,
                        bodyBounds.Top,
                        bodyBounds.Right,
                        bodyBounds.Top + commandHeight)
                    AddCommandRegion(entries, backgroundEntries, commandRect, profile)

                    bodyBounds = MoveTop(bodyBounds, commandHeight + commandBodyGap)
                End If
            End If

            ' The footer is cut after the command band, so when space is short the command bar
            ' takes its height first and the footer gets at most what is left.
            If _footerPage IsNot Nothing AndAlso Not footerInMainArea AndAlso bodyBounds.Height > 0F Then
                Dim footerHeight = Math.Min(ResolveFooterHeight(_footerSize, profile), bodyBounds.Height)
                If footerHeight > 0F Then
                    Dim footerRect As New SKRect(
                        bodyBounds.Left,
                        bodyBounds.Bottom - footerHeight,
                        bodyBounds.Right,
                        bodyBounds.Bottom)
                    AddSurfaceRegion(entries, backgroundEntries, footerRect, _footerPage, profile)

                    ' Example: body from 56 to 776 with footer height 84 and gap 16 leaves a body
                    ' from 56 to 676.
                    bodyBounds = MoveBottom(bodyBounds, footerHeight + bodyFooterGap)
                End If
            End If

            ' The body must still exceed 1 unit each way; otherwise the model holds only the bands
            ' already added.
            If bodyBounds.IsEmpty OrElse bodyBounds.Width <= 1F OrElse bodyBounds.Height <= 1F Then
                Return New DRAVOLIOApplicationSurfaceLayoutModel(entries, backgroundEntries)
            End If

            AddBodyRegions(
                entries,
                backgroundEntries,
                bodyBounds,
                profile,
                commandInMainArea,
                commandBodyGap,
                bodyFooterGap,
                columnGap,
                sidebarFooterGap,
                footerInMainArea)

            Return New DRAVOLIOApplicationSurfaceLayoutModel(entries, backgroundEntries)
        End Function

        Private Sub AddBodyRegions(
                entries As IList(Of DRAVOLIOApplicationLayoutRegionEntry),
                backgroundEntries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry),
                bodyBounds As SKRect,
                profile As DRAVOLIOSizeProfile,
                commandInMainArea As Boolean,
                commandBodyGap As Single,
                bodyFooterGap As Single,
                columnGap As Single,
                sidebarFooterGap As Single,
                footerInMainArea As Boolean)

            ' The sidebar column counts when either sidebar page is set; visibleColumnCount
            ' decides how many column gaps are charged.
            Dim hasSidebar = _sidebarPage IsNot Nothing OrElse _sidebarFooterPage IsNot Nothing
            Dim hasContent = _contentPage IsNot Nothing
            Dim hasInspector = _inspectorPage IsNot Nothing
            Dim visibleColumnCount = If(hasSidebar, 1, 0) +
                                     If(hasContent, 1, 0) +
                                     If(hasInspector, 1, 0)

            ' With no columns, a main-area command bar takes the whole body rectangle, and a
            ' main-area footer gets no region.
            If visibleColumnCount <= 0 Then
                If commandInMainArea AndAlso _commandBarPage IsNot Nothing Then
                    AddCommandRegion(entries, backgroundEntries, bodyBounds, profile)
                End If
                Return
            End If

            ' Width budget example: body 600 wide, three columns, gap 16, WidthScale 1, Default
            ' sides. Gaps take 32 and the content minimum 160, so 408 is available against 560
            ' requested. sideScale is then about 0.729, each side is about 204 wide, and content
            ' gets exactly 160.
            Dim totalColumnGap = columnGap * Math.Max(0, visibleColumnCount - 1)
            Dim minimumContentWidth = If(hasContent, _minimumContentWidth * profile.WidthScale, 0F)
            Dim desiredSidebarWidth = If(hasSidebar, ResolveSidebarWidth(_sidebarSize, profile), 0F)
            Dim desiredInspectorWidth = If(hasInspector, ResolveSidebarWidth(_inspectorSize, profile), 0F)
            Dim availableSideWidth = Math.Max(0F, bodyBounds.Width - totalColumnGap - minimumContentWidth)
            Dim requestedSideWidth = desiredSidebarWidth + desiredInspectorWidth
            Dim sideScale As Single = 1F

            ' The sides shrink proportionally only when they don't fit, and the content minimum is
            ' honored first; if gaps plus the minimum exceed the body width, sideScale is 0 and
            ' both side columns disappear.
            If requestedSideWidth > availableSideWidth AndAlso requestedSideWidth > 0F Then
                sideScale = Math.Max(0F, availableSideWidth / requestedSideWidth)
            End If

            Dim sidebarWidth = desiredSidebarWidth * sideScale
            Dim inspectorWidth = desiredInspectorWidth * sideScale
            ' The cursor walks from left to right; after the sidebar it skips one column gap.
            Dim cursor = bodyBounds.Left

            If hasSidebar AndAlso sidebarWidth > 0F Then
                Dim sidebarRect As New SKRect(
                    cursor,
                    bodyBounds.Top,
                    cursor + sidebarWidth,
                    bodyBounds.Bottom)
                AddSidebarRegions(entries, backgroundEntries, sidebarRect, profile, sidebarFooterGap)
                cursor = sidebarRect.Right + columnGap
            End If

            ' Everything right of the sidebar is the main area, which holds the main-area command
            ' and footer bands and the content and inspector columns.
            Dim remainingBounds As New SKRect(
                cursor,
                bodyBounds.Top,
                bodyBounds.Right,
                bodyBounds.Bottom)

            If remainingBounds.IsEmpty OrElse remainingBounds.Width <= 0F OrElse remainingBounds.Height <= 0F Then
                Return
            End If

            Dim contentBounds = remainingBounds

            ' A main-area command bar spans only the main area, so the sidebar keeps its full
            ' height beside it.
            If commandInMainArea AndAlso _commandBarPage IsNot Nothing Then
                Dim commandHeight = Math.Min(ResolveCommandBarHeight(_commandBarSize, profile), remainingBounds.Height)
                If commandHeight > 0F Then
                    Dim commandRect As New SKRect(
                        remainingBounds.Left,
                        remainingBounds.Top,
                        remainingBounds.Right,
                        remainingBounds.Top + commandHeight)
                    AddCommandRegion(entries, backgroundEntries, commandRect, profile)
                    contentBounds = MoveTop(remainingBounds, commandHeight + commandBodyGap)
                End If
            End If

            If contentBounds.IsEmpty OrElse contentBounds.Width <= 0F OrElse contentBounds.Height <= 0F Then
                Return
            End If

            ' A main-area footer is taken from the bottom of what the command bar left, spanning
            ' both content and inspector.
            If footerInMainArea AndAlso _footerPage IsNot Nothing AndAlso contentBounds.Height > 0F Then
                Dim footerHeight = Math.Min(ResolveFooterHeight(_footerSize, profile), contentBounds.Height)
                If footerHeight > 0F Then
                    Dim footerRect As New SKRect(
                        contentBounds.Left,
                        contentBounds.Bottom - footerHeight,
                        contentBounds.Right,
                        contentBounds.Bottom)
                    AddSurfaceRegion(entries, backgroundEntries, footerRect, _footerPage, profile)

                    contentBounds = MoveBottom(contentBounds, footerHeight + bodyFooterGap)
                End If
            End If

            If contentBounds.IsEmpty OrElse contentBounds.Width <= 0F OrElse contentBounds.Height <= 0F Then
                Return
            End If

            ' The inspector rect is computed first so the content column can end one gap before
            ' it.
            Dim inspectorRect = SKRect.Empty
            If hasInspector AndAlso inspectorWidth > 0F Then
                inspectorRect = New SKRect(
                    contentBounds.Right - inspectorWidth,
                    contentBounds.Top,
                    contentBounds.Right,
                    contentBounds.Bottom)
            End If

            If hasContent Then
                ' Content runs from the main-area left edge to one column gap before the
                ' inspector. Max keeps the rectangle from turning inside out when the inspector
                ' takes all the space, and AddSurfaceRegion then drops the zero-width content.
                Dim contentRight = If(hasInspector AndAlso inspectorWidth > 0F, inspectorRect.Left - columnGap, contentBounds.Right)
                Dim contentRect As New SKRect(
                    contentBounds.Left,
                    contentBounds.Top,
                    Math.Max(contentBounds.Left, contentRight),
                    contentBounds.Bottom)
                AddSurfaceRegion(entries, backgroundEntries, contentRect, _contentPage, profile)
            End If

            ' The inspector is added after content, so its entries follow the content entries in
            ' both lists.
            If hasInspector AndAlso inspectorWidth > 0F Then
                AddSurfaceRegion(entries, backgroundEntries, inspectorRect, _inspectorPage, profile)
            End If
        End Sub

        Private Sub AddCommandRegion(
                entries As IList(Of DRAVOLIOApplicationLayoutRegionEntry),
                backgroundEntries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry),
                commandBounds As SKRect,
                profile As DRAVOLIOSizeProfile)

            ' Zero-size command bounds add nothing, not even a background.
            If commandBounds.IsEmpty OrElse commandBounds.Width <= 0F OrElse commandBounds.Height <= 0F Then
                Return
            End If

            Dim contentBounds = commandBounds

            ' With the background visible, the panel covers the whole band and the page gets the
            ' padded, centered inner rect; otherwise the page gets the whole band.
            If IsCommandBackgroundVisible() Then
                Dim visualStyle = ResolveCommandBackgroundVisualStyle()
                AddBackground(backgroundEntries, commandBounds, visualStyle, _commandBackgroundSurfaceMaterialKey)
                contentBounds = ResolveCommandRegionContentBounds(commandBounds, profile, _commandBarPage)
            End If

            AddRegion(entries, contentBounds, _commandBarPage)
        End Sub

        Private Sub AddSidebarRegions(
                entries As IList(Of DRAVOLIOApplicationLayoutRegionEntry),
                backgroundEntries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry),
                sidebarRect As SKRect,
                profile As DRAVOLIOSizeProfile,
                sidebarFooterGap As Single)

            If sidebarRect.IsEmpty OrElse sidebarRect.Width <= 0F OrElse sidebarRect.Height <= 0F Then
                Return
            End If

            ' The background covers the whole sidebar column, footer area included; the content
            ' rect is inset only when region backgrounds are on.
            AddApplicationSurfaceRegionBackground(backgroundEntries, sidebarRect)

            Dim contentRect = ResolveRegionContentBounds(sidebarRect, profile)

            ' Without a footer page, the sidebar page fills the whole content rect.
            If _sidebarFooterPage Is Nothing Then
                AddRegion(entries, contentRect, _sidebarPage)
                Return
            End If

            ' The footer height is capped at the content height; for example, the Default size at
            ' HeightScale 1 gives a 65.1-unit band at the bottom.
            Dim footerHeight = Math.Min(ResolveBarHeight(_sidebarFooterSize, profile), contentRect.Height)
            Dim footerRect As New SKRect(
                contentRect.Left,
                contentRect.Bottom - footerHeight,
                contentRect.Right,
                contentRect.Bottom)

            ' The body ends one gap above the footer, clamped at the content top; when the footer
            ' fills the rect, the body has zero height and AddRegion skips it.
            Dim bodyBottom = Math.Max(contentRect.Top, footerRect.Top - sidebarFooterGap)
            If _sidebarPage IsNot Nothing Then
                AddRegion(
                    entries,
                    New SKRect(contentRect.Left, contentRect.Top, contentRect.Right, bodyBottom),
                    _sidebarPage)
            End If

            AddRegion(entries, footerRect, _sidebarFooterPage)
        End Sub

        Private Function IsCommandBackgroundVisible() As Boolean
            ' Needs a command bar page as well as the flag, so ResolveCommandBarHeight and
            ' AddCommandRegion ignore the flag when no command bar exists.
            Return _showCommandBackground AndAlso _commandBarPage IsNot Nothing
        End Function

        Private Function IsRegionBackgroundVisible() As Boolean
            ' Unlike the command check, this does not look at which pages exist; each region
            ' caller already has its page.
            Return _showRegionBackgrounds
        End Function

        Private Function ResolveApplicationSurfaceContentViewport(viewportLogical As SKRect) As SKRect
            ' Tiny or empty viewports are returned unchanged, since BuildLayoutModel rejects them
            ' anyway.
            If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 1F OrElse viewportLogical.Height <= 1F Then Return viewportLogical

            Dim reservedTop = ResolveReservedApplicationChromeInset()
            If reservedTop <= 0F Then Return viewportLogical

            ' Reserved space larger than the viewport stops at the bottom, giving a zero-height
            ' rect that makes BuildLayoutModel return an empty model.
            Dim content = Math.Min(viewportLogical.Bottom, viewportLogical.Top + reservedTop)
            Return New SKRect(viewportLogical.Left, content, viewportLogical.Right, viewportLogical.Bottom)
        End Function

        Private Function ResolveReservedApplicationChromeInset() As Single
            ' Without a shell, no top space is reserved.
            If _standardChromeShell Is Nothing Then Return 0F

            Try
                ' An exception while reading the shell value is reported to the silencer as
                ' diagnostic-only and treated as no reserved space, so layout continues; NaN,
                ' infinite or negative values become 0.
                Return SafeNonNegative(_standardChromeShell.StandardContentTopLogical)
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "Application.Controls.LayoutApplicationSurface.ResolveStandardApplicationChrome", Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "ResolveReservedApplicationChromeInset", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationSurfaceLayoutBuilder.Backgrounds.vb", 41)
                Return 0F
            End Try
        End Function

        Private Function ResolveCommandBackgroundVisualStyle() As DRAVOLIOCardVisualStyle
            ' Read on every build, so a style change in the registry shows up in the next model.
            Return _backgroundRegistry.CommandBackgroundVisualStyle
        End Function

        Private Function ResolveRegionBackgroundVisualStyle() As DRAVOLIOCardVisualStyle
            Return _backgroundRegistry.RegionBackgroundVisualStyle
        End Function

        Private Sub AddApplicationSurfaceRegionBackground(
                entries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry),
                bounds As SKRect)

            If Not IsRegionBackgroundVisible() Then Return

            ' Region background entries carry the region style from the registry and the region
            ' material key.
            AddBackground(entries, bounds, ResolveRegionBackgroundVisualStyle(), _regionBackgroundSurfaceMaterialKey)
        End Sub

        Private Sub AddSurfaceRegion(
                entries As IList(Of DRAVOLIOApplicationLayoutRegionEntry),
                backgroundEntries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry),
                bounds As SKRect,
                page As DRAVOLIOApplicationLayoutPageBuilder,
                profile As DRAVOLIOSizeProfile)

            ' Zero-size bounds add neither a background nor a region.
            If bounds.IsEmpty OrElse bounds.Width <= 0F OrElse bounds.Height <= 0F Then Return

            ' The background is added first on the full bounds; the page then gets bounds inset by
            ' the region background padding when backgrounds are on.
            AddApplicationSurfaceRegionBackground(backgroundEntries, bounds)
            AddRegion(entries, ResolveRegionContentBounds(bounds, profile), page)
        End Sub

        Private Function ResolveCommandRegionContentBounds(
                commandBounds As SKRect,
                profile As DRAVOLIOSizeProfile,
                commandPage As DRAVOLIOApplicationLayoutPageBuilder) As SKRect

            ' The padding is scaled by the profile, then the page's desired height is measured and
            ' centered. Example: an inner rect 40 high with a desired height of 24 gives top equal
            ' to inner.Top plus 8 and a rect 24 high.
            Dim inset = DRAVOLIOLayoutSpacingResolver.ScaleInset(_commandBackgroundPadding, profile)
            Dim inner = DRAVOLIOLayoutInset.ApplyInside(commandBounds, inset)
            ' If the padding uses up the band, the page falls back to the unpadded band.
            If inner.IsEmpty OrElse inner.Width <= 1F OrElse inner.Height <= 1F Then
                Return commandBounds
            End If

            Dim desiredContentHeight = MeasureCommandPageDesiredHeight(commandPage, inner, profile)
            ' A failed measurement (0), or a page at least as tall as the inner rect, uses the
            ' whole inner rect.
            If desiredContentHeight <= 0F OrElse desiredContentHeight >= inner.Height Then
                Return inner
            End If

            Dim top = inner.Top + ((inner.Height - desiredContentHeight) / 2F)
            Return New SKRect(inner.Left, top, inner.Right, top + desiredContentHeight)
        End Function

        Private Shared Function MeasureCommandPageDesiredHeight(
                commandPage As DRAVOLIOApplicationLayoutPageBuilder,
                contentBounds As SKRect,
                profile As DRAVOLIOSizeProfile) As Single

            ' Returns 0 as the no-preference signal, which the caller turns into the full inner
            ' rect.
            If commandPage Is Nothing Then Return 0F
            If contentBounds.IsEmpty OrElse contentBounds.Width <= 1F OrElse contentBounds.Height <= 1F Then
                Return 0F
            End If

            ' A new node and layout engine are built on every call, so this measurement repeats on
            ' each model build while the command background is visible.
            Dim node = commandPage.BuildNode(profile)
            If node Is Nothing Then Return 0F

            Dim normalizedProfile = DRAVOLIOSizeProfile.Normalize(profile)
            ' The context is created from the normalized profile with a scale of 1; the remaining
            ' arguments are passed as Nothing.
            Dim layoutContext = DRAVOLIOSizeLayoutIntegrationGateway.Create(
                Nothing,
                normalizedProfile,
                1F,
                Nothing)

            Dim layoutSystemContext As New DRAVOLIOLayoutContext(
                contentBounds,
                layoutContext,
                Nothing)

            Dim engine As New DRAVOLIOLayoutEngine()
            Dim desired = engine.Measure(node, layoutSystemContext)
            Dim height = desired.Height
            ' Non-finite or non-positive measurements are treated as no preference.
            If Single.IsNaN(height) OrElse Single.IsInfinity(height) OrElse height <= 0F Then Return 0F

            ' Capped so the centered rect never goes past the available height.
            Return Math.Min(height, contentBounds.Height)
        End Function

        Private Function ResolveRegionContentBounds(
                regionBounds As SKRect,
                profile As DRAVOLIOSizeProfile) As SKRect

            ' Without region backgrounds, pages use their full region bounds, so the region
            ' background padding has no effect.
            If Not IsRegionBackgroundVisible() Then Return regionBounds

            Dim inset = DRAVOLIOLayoutSpacingResolver.ScaleInset(_regionBackgroundPadding, profile)
            Dim inner = DRAVOLIOLayoutInset.ApplyInside(regionBounds, inset)
            ' If the padding leaves 1 unit or less, the unpadded bounds are used instead of a
            ' sliver.
            If inner.IsEmpty OrElse inner.Width <= 1F OrElse inner.Height <= 1F Then Return regionBounds
            Return inner
        End Function

        Private Shared Sub AddBackground(
                entries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry),
                bounds As SKRect,
                visualStyle As DRAVOLIOCardVisualStyle,
                Optional surfaceMaterialKey As String = Nothing)

            If entries Is Nothing Then Return
            ' Zero-size bounds are dropped so the background list only ever holds visible panels.
            If bounds.IsEmpty OrElse bounds.Width <= 0F OrElse bounds.Height <= 0F Then Return

            entries.Add(New DRAVOLIOApplicationSurfaceBackgroundEntry(bounds, visualStyle, surfaceMaterialKey))
        End Sub

        Private Shared Sub AddRegion(
                entries As IList(Of DRAVOLIOApplicationLayoutRegionEntry),
                bounds As SKRect,
                page As DRAVOLIOApplicationLayoutPageBuilder)

            ' A missing page or zero-size bounds add nothing, so callers can pass optional pages
            ' and clamped rects without checking them first.
            If entries Is Nothing OrElse page Is Nothing Then Return
            If bounds.IsEmpty OrElse bounds.Width <= 0F OrElse bounds.Height <= 0F Then Return

            entries.Add(New DRAVOLIOApplicationLayoutRegionEntry(bounds, page))
        End Sub

        Private Shared Function CreateRegionPage(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationLayoutPageBuilder
            ' A null action throws before any builder field is touched.
            If buildAction Is Nothing Then Throw New ArgumentNullException(NameOf(buildAction))

            Dim page As New DRAVOLIOApplicationLayoutPageBuilder()
            ' The defaults (no padding, small spacing) are applied before the action runs, so the
            ' action can override them.
            page.Padding(DRAVOLIOLayoutSpacing.None).Spacing(DRAVOLIOLayoutSpacing.Small)
            buildAction(page)
            Return page
        End Function

        Private Shared Sub CollectPageControls(page As DRAVOLIOApplicationLayoutPageBuilder, target As IList(Of DRAVOLIOControlBase))
            ' Unset pages are skipped; each page appends its own controls to the shared target
            ' list.
            If page Is Nothing OrElse target Is Nothing Then Return
            page.CollectControls(target)
        End Sub

#End Region

#Region "Layout Metrics"

        Private Function ResolveCommandBodyGap(profile As DRAVOLIOSizeProfile) As Single
            Return ScaleGap(_commandBodyGap, profile)
        End Function

        Private Function ResolveBodyFooterGap(profile As DRAVOLIOSizeProfile) As Single
            Return ScaleGap(_bodyFooterGap, profile)
        End Function

        Private Function ResolveColumnGap(profile As DRAVOLIOSizeProfile) As Single
            Return ScaleGap(_columnGap, profile)
        End Function

        Private Function ResolveSidebarFooterGap(profile As DRAVOLIOSizeProfile) As Single
            Return ScaleGap(_sidebarFooterGap, profile)
        End Function

        Private Shared Function ScaleGap(value As Single, profile As DRAVOLIOSizeProfile) As Single
            ' The stored gap is clamped again, then multiplied by GapScale; for example, 16 with
            ' GapScale 1.5 gives 24.
            Return SafeNonNegative(value) * DRAVOLIOSizeProfile.Normalize(profile).GapScale
        End Function

        Private Sub ApplyAllRegionGaps(baseGap As Single)
            ' Sets all four gaps but not the outer padding.
            Dim normalizedGap = SafeNonNegative(baseGap)
            _commandBodyGap = normalizedGap
            _bodyFooterGap = normalizedGap
            _columnGap = normalizedGap
            _sidebarFooterGap = normalizedGap
        End Sub

        Private Sub ApplyRhythm(
                outerPadding As DRAVOLIOLayoutSpacing,
                commandBodyGap As DRAVOLIOLayoutSpacing,
                bodyFooterGap As DRAVOLIOLayoutSpacing,
                columnGap As DRAVOLIOLayoutSpacing,
                sidebarFooterGap As DRAVOLIOLayoutSpacing)

            ' The padding token resolves to a base inset and each gap token to a base scalar;
            ' profile scaling happens later at build time.
            _outerPadding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(outerPadding)
            _commandBodyGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(commandBodyGap)
            _bodyFooterGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(bodyFooterGap)
            _columnGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(columnGap)
            _sidebarFooterGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(sidebarFooterGap)
        End Sub

        Private Function ResolveOuterPadding(profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutInset
            Dim normalizedProfile = DRAVOLIOSizeProfile.Normalize(profile)
            ' Every side of the outer padding is scaled by GapScale, not WidthScale or
            ' HeightScale; the top is forced to 0 when a shell is set, so the reserved shell space
            ' is the only top offset.
            Dim topPadding = _outerPadding.Top * normalizedProfile.GapScale
            If _standardChromeShell IsNot Nothing Then topPadding = 0F
            Return New DRAVOLIOLayoutInset(
                _outerPadding.Left * normalizedProfile.GapScale,
                topPadding,
                _outerPadding.Right * normalizedProfile.GapScale,
                _outerPadding.Bottom * normalizedProfile.GapScale)
        End Function

        Private Shared Function ResolveSidebarWidth(
                size As DRAVOLIOApplicationSurfaceSideSize,
                profile As DRAVOLIOSizeProfile) As Single

            Dim baseWidth As Single

            ' Example: Wide at WidthScale 1.25 gives 360 times 1.25, which is 450.
            Select Case NormalizeSidebarSize(size)
                Case DRAVOLIOApplicationSurfaceSideSize.Compact
                    baseWidth = 224F
                Case DRAVOLIOApplicationSurfaceSideSize.Wide
                    baseWidth = 360F
                Case Else
                    baseWidth = 280F
            End Select

            Return baseWidth * DRAVOLIOSizeProfile.Normalize(profile).WidthScale
        End Function

        Private Shared Function ResolveBarHeight(
                size As DRAVOLIOApplicationSurfaceBarSize,
                profile As DRAVOLIOSizeProfile) As Single

            Dim baseHeight As Single

            ' Generic bar heights used for the command bar and the sidebar footer; for example,
            ' Default at HeightScale 2 gives 130.2.
            Select Case NormalizeBarSize(size)
                Case DRAVOLIOApplicationSurfaceBarSize.Compact
                    baseHeight = 52.89375F
                Case DRAVOLIOApplicationSurfaceBarSize.Large
                    baseHeight = 81.375F
                Case Else
                    baseHeight = 65.1F
            End Select

            Return baseHeight * DRAVOLIOSizeProfile.Normalize(profile).HeightScale
        End Function

        Private Shared Function ResolveFooterHeight(
                size As DRAVOLIOApplicationSurfaceBarSize,
                profile As DRAVOLIOSizeProfile) As Single

            Dim baseHeight As Single

            ' Footer heights come from their own table and are scaled by HeightScale; Large at
            ' HeightScale 1 gives 105.
            Select Case NormalizeBarSize(size)
                Case DRAVOLIOApplicationSurfaceBarSize.Compact
                    baseHeight = 68.25F
                Case DRAVOLIOApplicationSurfaceBarSize.Large
                    baseHeight = 105F
                Case Else
                    baseHeight = 84F
            End Select

            Return baseHeight * DRAVOLIOSizeProfile.Normalize(profile).HeightScale
        End Function

        Private Function ResolveCommandBarHeight(
                size As DRAVOLIOApplicationSurfaceBarSize,
                profile As DRAVOLIOSizeProfile) As Single

            Dim normalHeight = ResolveBarHeight(size, profile)

            ' Without a visible command background, the preset height is used as is.
            If Not IsCommandBackgroundVisible() Then Return normalHeight

            Dim backgroundMinHeight As Single
            Select Case NormalizeBarSize(size)
                Case DRAVOLIOApplicationSurfaceBarSize.Compact
                    backgroundMinHeight = 52.89375F
                Case DRAVOLIOApplicationSurfaceBarSize.Large
                    backgroundMinHeight = 81.375F
                Case Else
                    backgroundMinHeight = 65.1F
            End Select

            ' With the background on, the result is the larger of the preset height and the
            ' per-size background minimum, both scaled by HeightScale.
            Return Math.Max(normalHeight, backgroundMinHeight * DRAVOLIOSizeProfile.Normalize(profile).HeightScale)
        End Function

        Private Function ShouldPlaceCommandBarInMainArea() As Boolean
            ' Without a page, there is no main-area placement; the full-width branch in
            ' BuildLayoutModel also checks the page, so nothing is placed.
            If _commandBarPage Is Nothing Then Return False

            Select Case NormalizeCommandBarPlacement(_commandBarPlacement)
                Case DRAVOLIOApplicationSurfaceCommandBarPlacement.FullApplicationSurfaceTop
                    Return False

                Case DRAVOLIOApplicationSurfaceCommandBarPlacement.MainAreaTop
                    Return True

                ' Auto, and anything normalized to it, puts the bar in the main area only when a
                ' sidebar or sidebar footer page exists; otherwise the bar spans the full top.
                Case Else
                    Return _sidebarPage IsNot Nothing OrElse _sidebarFooterPage IsNot Nothing
            End Select
        End Function

        Private Function ShouldPlaceFooterInMainArea() As Boolean
            If _footerPage Is Nothing Then Return False

            ' Only an explicit MainAreaBottom moves the footer into the main area; unlike the
            ' command bar, there is no automatic rule.
            Return NormalizeFooterPlacement(_footerPlacement) = DRAVOLIOApplicationSurfaceFooterPlacement.MainAreaBottom
        End Function

        Private Shared Function MoveTop(bounds As SKRect, delta As Single) As SKRect
            ' Negative deltas are ignored and the top never passes the bottom; for example, top 0,
            ' bottom 100 and delta 130 give a zero-height rect at 100.
            Dim top = Math.Min(bounds.Bottom, bounds.Top + Math.Max(0F, delta))
            Return New SKRect(bounds.Left, top, bounds.Right, bounds.Bottom)
        End Function

        Private Shared Function MoveBottom(bounds As SKRect, delta As Single) As SKRect
            ' Mirror of MoveTop: the bottom moves up by a non-negative delta and never rises above
            ' the top.
            Dim bottom = Math.Max(bounds.Top, bounds.Bottom - Math.Max(0F, delta))
            Return New SKRect(bounds.Left, bounds.Top, bounds.Right, bottom)
        End Function

        Private Shared Function NormalizeRhythm(
                value As DRAVOLIOApplicationSurfaceRhythm) As DRAVOLIOApplicationSurfaceRhythm

            ' IsDefined rejects integers cast to the enum that match no member, and such values
            ' fall back to Comfortable.
            If [Enum].IsDefined(GetType(DRAVOLIOApplicationSurfaceRhythm), value) Then Return value
            Return DRAVOLIOApplicationSurfaceRhythm.Comfortable
        End Function

        Private Shared Function NormalizeCommandBarPlacement(
                value As DRAVOLIOApplicationSurfaceCommandBarPlacement) As DRAVOLIOApplicationSurfaceCommandBarPlacement

            If [Enum].IsDefined(GetType(DRAVOLIOApplicationSurfaceCommandBarPlacement), value) Then Return value
            Return DRAVOLIOApplicationSurfaceCommandBarPlacement.Auto
        End Function

        Private Shared Function NormalizeFooterPlacement(
                value As DRAVOLIOApplicationSurfaceFooterPlacement) As DRAVOLIOApplicationSurfaceFooterPlacement

            If [Enum].IsDefined(GetType(DRAVOLIOApplicationSurfaceFooterPlacement), value) Then Return value
            Return DRAVOLIOApplicationSurfaceFooterPlacement.FullApplicationSurfaceBottom
        End Function

        Private Shared Function NormalizeSidebarSize(
                size As DRAVOLIOApplicationSurfaceSideSize) As DRAVOLIOApplicationSurfaceSideSize

            If [Enum].IsDefined(GetType(DRAVOLIOApplicationSurfaceSideSize), size) Then Return size
            Return DRAVOLIOApplicationSurfaceSideSize.Default
        End Function

        Private Shared Function NormalizeBarSize(
                size As DRAVOLIOApplicationSurfaceBarSize) As DRAVOLIOApplicationSurfaceBarSize

            If [Enum].IsDefined(GetType(DRAVOLIOApplicationSurfaceBarSize), size) Then Return size
            Return DRAVOLIOApplicationSurfaceBarSize.Default
        End Function

        Friend Shared Function SafeNonNegative(value As Single) As Single
            ' NaN, either infinity and negatives return 0, and everything else passes unchanged,
            ' so -4 becomes 0 and 12.5 stays 12.5.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0F Then Return 0F
            Return value
        End Function

#End Region

    End Class

End Namespace
