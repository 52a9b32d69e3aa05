' Stacks a list of DRAVOLIOExpander sections vertically, sizes each section from its own intrinsic
' measurement, and writes the resulting rectangles into each section's local layout bounds.
' Structural changes and expansion changes all run the same sequence: enforce the single-expanded
' rule when it applies, start a disclosure motion, request a size-affecting refresh, re-run
' ApplySectionLayout and invalidate. Section ExpandedChanged events flow into
' OnSectionExpandedChanged, which re-enters that sequence and then raises ExpandedSectionChanged.
' The _synchronizingSections flag lets the accordion collapse other sections without each collapse
' re-entering that handler. Measurement for the parent layout uses the same per-section measure as
' the arrange pass, with 240 as the minimum width.
Imports System.Windows.Forms
Imports Privarex.UI.Composition
Imports Privarex.UI.Layout
Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Motion
Imports Privarex.UI.Architecture

Namespace Controls

    ''' <summary>
    ''' Accordion is a composite container responsible for coordinating multiple DRAVOLIOExpander
    ''' sections into a single vertically stacked disclosure layout. It does not implement
    ''' expansion or hit testing directly; instead, it orchestrates section
    ''' ownership, single/multiple expanded policy, and layout distribution. Geometry is
    ''' derived from measured section sizes and applied into each expander's local bounds.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOAccordion
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once per type in a shared initializer. If resolution throws, the first use of
        ''' DRAVOLIOAccordion fails with a TypeInitializationException.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOAccordion))

        ''' <summary>
        ''' Owned sections in display order; the list index is the public section index used by
        ''' GetSection, ExpandedIndex and the single-expanded policy. Only AddSection adds entries,
        ''' and it attaches the ExpandedChanged handler at the same time, so every removal path must
        ''' detach it again.
        ''' </summary>
        Private ReadOnly _sections As New List(Of DRAVOLIOExpander)()

        ''' <summary>
        ''' Plan from the most recent ApplySectionLayout pass that reached the stacking step; reset
        ''' to Nothing when the bounds are too small to lay out.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIOAccordionLayoutPlan = Nothing

        ''' <summary>
        ''' Stored already normalized by the section policy; when False, expanding a section runs
        ''' EnforceSingleExpandedPolicy against the others.
        ''' </summary>
        Private _allowMultipleExpanded As Boolean = False
        ''' <summary>
        ''' True only while EnforceSingleExpandedPolicy is collapsing sections;
        ''' OnSectionExpandedChanged returns at once while it is set, so those collapses cause no
        ''' nested motion, layout or event.
        ''' </summary>
        Private _synchronizingSections As Boolean = False
        ''' <summary>
        ''' Set by the first Dispose call; it turns later Dispose calls into no-ops and stops
        ''' StartSectionDisclosureMotion from creating runners after disposal.
        ''' </summary>
        Private _disposedLocal As Boolean = False

        ''' <summary>Raised when the effective expanded section changes.</summary>
        Public Event ExpandedSectionChanged As EventHandler

        ''' <summary>
        ''' Runner of the current disclosure motion, or Nothing when idle or when the plan chose not
        ''' to animate; StopSectionDisclosureMotion disposes it before a new one is created.
        ''' </summary>
        Private _sectionDisclosureMotionRunner As DRAVOLIOMotionTimelineRunner = Nothing
        ''' <summary>
        ''' Clamped 0..1 progress of the disclosure motion: 0 at motion start, 1 when idle or
        ''' complete.
        ''' </summary>
        Private _sectionDisclosureProgress As Single = 1.0F
        ''' <summary>
        ''' True from motion start until completion or stop.
        ''' </summary>
        Private _hasSectionDisclosureMotion As Boolean = False

        ''' <summary>
        ''' The flag is written straight into the field, bypassing the property setter, so
        ''' construction runs no policy enforcement or layout; there are no sections yet to act on.
        ''' </summary>
        Public Shared Function Create(Optional ByVal allowMultipleExpanded As Boolean = False) As DRAVOLIOAccordion
            Return New DRAVOLIOAccordion() With {
            ._allowMultipleExpanded = DRAVOLIOAccordionSectionPolicy.NormalizeAllowMultiple(allowMultipleExpanded)
        }
        End Function

        ''' <summary>
        ''' Produces an accordion with the default single-expanded policy.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOAccordion
            Return Create()
        End Function

        ''' <summary>Gets or sets whether multiple sections can be expanded.</summary>
        Public Property AllowMultipleExpanded As Boolean
            Get
                Return _allowMultipleExpanded
            End Get
            Set(value As Boolean)
                ' Change detection compares the normalized value, so an input that normalizes to
                ' the current setting returns without doing any work.
                Dim resolvedValue As Boolean =
                DRAVOLIOAccordionSectionPolicy.NormalizeAllowMultiple(value)

                If _allowMultipleExpanded = resolvedValue Then Return

                _allowMultipleExpanded = resolvedValue

                ' Passes no preferred section, so only the first currently expanded index is
                ' offered to ResolveKeepExpandedIndex.
                If Not value Then EnforceSingleExpandedPolicy(Nothing)
                ' A policy change can change the total height, so the parent is asked to
                ' re-measure before the local arrange.
                RequestSizeLayoutRefreshForSizeAffectingChange(
                "DRAVOLIOAccordion.AllowMultipleExpanded")
                ApplySectionLayout()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>Number of sections owned by the accordion.</summary>
        Public ReadOnly Property SectionCount As Integer
            Get
                Return _sections.Count
            End Get
        End Property

        ''' <summary>Index of the current effective expanded section, or -1 when all sections are collapsed.</summary>
        Public ReadOnly Property ExpandedIndex As Integer
            Get
                ' Returns the first expanded section even when several are expanded in multiple
                ' mode; for example, with sections 1 and 3 expanded it returns 1.
                Dim count As Integer = DRAVOLIOAccordionSectionPolicy.NormalizeSectionCount(
                                            _sections.Count)

                For i = 0 To count - 1
                    If _sections(i) IsNot Nothing AndAlso _sections(i).IsExpanded Then Return i
                Next

                Return -1
            End Get
        End Property

        ''' <summary>Creates, configures, attaches, and returns a new section.</summary>
        Public Function AddSection(ByVal title As String,
                                   Optional ByVal expanded As Boolean = True,
                                   Optional ByVal configure As Action(Of DRAVOLIOExpander) = Nothing) As DRAVOLIOExpander

            ' The title is normalized by the section policy before the expander is created.
            Dim resolvedTitle As String = DRAVOLIOAccordionSectionPolicy.NormalizeSectionTitle(title)
            Dim section As DRAVOLIOExpander = DRAVOLIOExpander.Create(resolvedTitle, expanded)

            ' configure runs before the handler is attached, so expansion changes made inside it
            ' never reach OnSectionExpandedChanged; IsExpanded is read afterwards, so the
            ' section's final state is what counts.
            If configure IsNot Nothing Then configure(section)

            ' The section is listed before enforcement so that IndexOf in
            ' EnforceSingleExpandedPolicy finds it as the preferred section.
            _sections.Add(section)
            AddHandler section.ExpandedChanged, AddressOf OnSectionExpandedChanged
            ChildLayerInternal.Add(section)
            ' Uses the opening motion token when the new section ends up expanded and the closing
            ' one otherwise.
            StartSectionDisclosureMotion(section.IsExpanded)

            ' A new expanded section is passed as the preferred section, so
            ' ResolveKeepExpandedIndex can keep it over sections that were already expanded.
            If section.IsExpanded AndAlso Not _allowMultipleExpanded Then EnforceSingleExpandedPolicy(section)

            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAccordion.AddSection")
            ApplySectionLayout()
            InvalidateVisual()

            Return section
        End Function

        ''' <summary>Returns one section by zero-based index.</summary>
        Public Function GetSection(ByVal index As Integer) As DRAVOLIOExpander
            ' Bounds are checked against the raw list count; ExpandSection, CollapseSection and
            ' ToggleSection all go through here and share this exception.
            If index < 0 OrElse index >= _sections.Count Then Throw New ArgumentOutOfRangeException("index")

            Return _sections(index)
        End Function

        ''' <summary>Expands one owned section by zero-based index.</summary>
        Public Sub ExpandSection(ByVal index As Integer)
            GetSection(index).Expand()
        End Sub

        ''' <summary>Collapses one owned section by zero-based index.</summary>
        Public Sub CollapseSection(ByVal index As Integer)
            GetSection(index).Collapse()
        End Sub

        ''' <summary>Toggles one owned section by zero-based index.</summary>
        Public Sub ToggleSection(ByVal index As Integer)
            GetSection(index).Toggle()
        End Sub

        ''' <summary>Detaches one section without disposing it.</summary>
        Public Function RemoveSection(ByVal section As DRAVOLIOExpander) As DRAVOLIOAccordion
            ' A null section, or one this accordion does not own, is ignored, and the call still
            ' returns Me for chaining.
            If section Is Nothing Then Return Me
            If _sections.Remove(section) Then
                ' The handler is detached first so the removed section can no longer drive this
                ' accordion's layout or events.
                RemoveHandler section.ExpandedChanged, AddressOf OnSectionExpandedChanged

                If HasChildLayerInternal() Then ChildLayerInternal.Remove(section)

                ' Removal always runs the closing motion, whatever the removed section's state
                ' was; no single-expanded enforcement follows.
                StartSectionDisclosureMotion(False)

                RequestSizeLayoutRefreshForSizeAffectingChange(
                "DRAVOLIOAccordion.RemoveSection")
                ApplySectionLayout()
                InvalidateVisual()
            End If

            Return Me
        End Function

        ''' <summary>Detaches and disposes all owned sections.</summary>
        Public Function ClearSections() As DRAVOLIOAccordion
            If _sections.Count = 0 Then Return Me

            ' Iterates a snapshot of the list and detaches the handler from every non-null section
            ' before the list is cleared.
            For Each section As DRAVOLIOExpander In _sections.ToArray()
                If section IsNot Nothing Then
                    RemoveHandler section.ExpandedChanged, AddressOf OnSectionExpandedChanged
                End If
            Next

            _sections.Clear()

            ' Children leave the child layer only after the list is already empty.
            If HasChildLayerInternal() Then ChildLayerInternal.Clear()

            StartSectionDisclosureMotion(False)

            RequestSizeLayoutRefreshForSizeAffectingChange(
            "DRAVOLIOAccordion.ClearSections")
            ApplySectionLayout()
            InvalidateVisual()

            Return Me
        End Function

        ''' <summary>Configures allow multiple through fluent syntax.</summary>
        Public Function WithAllowMultipleExpanded(ByVal value As Boolean) As DRAVOLIOAccordion
            ' Routes through the property so that normalization, policy enforcement and layout all
            ' apply.
            AllowMultipleExpanded = value

            Return Me
        End Function

#Region "Layout Measure Method"

        ''' <summary>Configures size intent through fluent syntax.</summary>
        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOAccordion
            ' Sets the size intent through the base class and returns Me for chaining.
            SetSize(sizeIntent)

            Return Me
        End Function

        ''' <summary>
        ''' Runs a full intrinsic measurement and keeps only the desired size; GetMinLayoutSize
        ''' repeats the same measurement to get the minimum.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(
                        ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' The interface implementations are private and forward to the Friend methods, so callers
        ''' inside the assembly and layout engines share one code path.
        ''' </summary>
        Private Function GetPreferredLayoutSize_Default(
                         ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize _
                         Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(
                        ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize

            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function GetMinLayoutSize_Default(
                         ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize _
                         Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        Friend Function MeasureIntrinsicSize(
                        ByVal context As DRAVOLIOSizeContext,
                        ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult

            ' EnsureContext supplies a usable context when the caller passed none.
            Dim resolvedContext As DRAVOLIOSizeContext =
                    DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(
                        context)

            ' The plan supplies the header height and section gap for the given available size and
            ' intent.
            Dim plan As DRAVOLIOAccordionLayoutPlan =
                    DRAVOLIOAccordionLayoutPlan.CreateForLogical(
                        resolvedContext.AvailableSize,
                        intent)

            Dim desiredSize As SKSize = MeasureSections(resolvedContext, plan)

            ' The minimum height is 42 when there are no sections and one header height otherwise;
            ' the minimum width is fixed at 240.
            Dim fallbackHeight As Single =
                    If(_sections.Count = 0, 42.0F, plan.HeaderHeightDip)

            Dim minimumSize As SKSize =
                    New SKSize(240.0F, fallbackHeight)

            ' The maximum size is unbounded in both directions; the resolver combines the
            ' measured, minimum and maximum sizes with the normalized intent.
            Return DRAVOLIOSizeResolver.FromMeasured(
                    desiredSize,
                    minimumSize,
                    New SKSize(
                        Single.PositiveInfinity,
                        Single.PositiveInfinity),
                    DRAVOLIOSize.Normalize(intent),
                    resolvedContext,
                    True,
                    True,
                    DRAVOLIOLayoutInset.Empty,
                    DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                    DRAVOLIOLayoutInset.Empty,
                    False)
        End Function

        Private Function MeasureIntrinsicSize_Default(
                         ByVal context As DRAVOLIOSizeContext,
                         ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
                         Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        ''' <summary>
        ''' A missing layout context falls back to EnsureContext(Nothing) instead of throwing.
        ''' </summary>
        Private Shared Function CreateSizeContext(
                                 ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Width is the widest section and never below 240; height sums the section heights plus
        ''' one plan gap between each pair of consecutive indexes. Example: measured heights 40 and
        ''' 200 with a gap of 8 give 40 + 8 + 200 = 248.
        ''' </summary>
        Private Function MeasureSections(
                         ByVal context As DRAVOLIOSizeContext,
                         ByVal plan As DRAVOLIOAccordionLayoutPlan) As SKSize

            Dim availableWidth As Single =
                    ResolveFiniteAvailableWidth(context)

            Dim maximumWidth As Single = 240.0F

            Dim totalHeight As Single = 0.0F

            ' An empty accordion reports 240 by 42, matching the empty-case minimum in
            ' MeasureIntrinsicSize.
            If _sections.Count = 0 Then Return New SKSize(maximumWidth, 42.0F)

            For index As Integer = 0 To _sections.Count - 1
                Dim section As DRAVOLIOExpander = _sections(index)
                If section Is Nothing Then Continue For

                Dim sectionSize As SKSize =
                        MeasureSection(section,
                                       context,
                                       availableWidth,
                                       plan)

                maximumWidth =
                    Math.Max(maximumWidth,
                             sectionSize.Width)

                ' The gap depends on the index, not on how many sections were actually measured,
                ' so a null entry at index 0 still adds a gap before index 1.
                If index > 0 Then totalHeight += plan.SectionGapDip

                totalHeight += sectionSize.Height
            Next

            ' Height is floored at 42 even when every entry is null.
            Return New SKSize(maximumWidth,
                              Math.Max(totalHeight, 42.0F))
        End Function

        ''' <summary>
        ''' Asks the section for its own intrinsic size under a context with unbounded height and a
        ''' width of at least 240; only when that yields no usable desired size does it fall back to
        ''' plan-based sizes.
        ''' </summary>
        Private Shared Function MeasureSection(
                                 ByVal section As DRAVOLIOExpander,
                                 ByVal context As DRAVOLIOSizeContext,
                                 ByVal availableWidth As Single,
                                 ByVal plan As DRAVOLIOAccordionLayoutPlan) As SKSize

            If section Is Nothing Then Return SKSize.Empty

            Dim sectionAvailableWidth As Single =
                    Math.Max(240.0F, availableWidth)

            Dim sectionContext As DRAVOLIOSizeContext = context
            If sectionContext Is Nothing Then
                sectionContext =
                    DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            ' Height is left unbounded so the section can report its full height rather than one
            ' clipped to the accordion.
            Dim childContext As New DRAVOLIOSizeContext(
                    New SKSize(sectionAvailableWidth,
                               Single.PositiveInfinity),
                    sectionContext.IntegrationContext,
                    Nothing)

            Dim sizeContract As IMASIntrinsicSizeContract = section

            If sizeContract IsNot Nothing Then
                Dim measuredSize As DRAVOLIOSizeResult =
                        sizeContract.MeasureIntrinsicSize(childContext,
                                                          section.SizeIntent)

                If measuredSize IsNot Nothing AndAlso
                   measuredSize.HasUsableDesiredSize Then

                    Return measuredSize.DesiredSize
                End If
            End If

            ' Fallback sizes: an expanded section takes the larger of the header height and 180,
            ' and a collapsed one takes just the header height. Example: a header of 40 gives 180
            ' expanded and 40 collapsed.
            Dim fallbackHeight As Single =
                    Math.Max(plan.HeaderHeightDip,
                             180.0F)

            Return New SKSize(
                sectionAvailableWidth,
                If(section.IsExpanded,
                   fallbackHeight,
                   plan.HeaderHeightDip))
        End Function

        ''' <summary>
        ''' Turns any unusable width into 240 and raises smaller widths to 240. For example, NaN,
        ''' infinity or 0 give 240, 180 gives 240, and 500 stays 500.
        ''' </summary>
        Private Shared Function ResolveFiniteAvailableWidth(
                                    ByVal context As DRAVOLIOSizeContext) As Single

            If context Is Nothing Then Return 240.0F

            Dim width As Single = context.AvailableSize.Width

            If Single.IsNaN(width) OrElse
               Single.IsInfinity(width) OrElse
               width <= 0.0F Then

                Return 240.0F
            End If

            Return Math.Max(width, 240.0F)
        End Function

#End Region

        ''' <summary>
        ''' Every bounds change re-arranges the sections after the base handling.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()

            MyBase.OnBoundsChanged()

            ApplySectionLayout()
        End Sub

        ''' <summary>
        ''' Arranges sections top-down inside BoundsLogical; each spans the full width and is as
        ''' tall as its measured height, but never shorter than the header. Sections are not limited
        ''' to the client height, so the stack can extend past the bottom. Example: top 0, gap 8 and
        ''' heights 40 and 200 give rectangles from 0 to 40 and from 48 to 248.
        ''' </summary>
        Private Sub ApplySectionLayout()

            ' With no sections nothing is reset, including _lastLayoutPlan.
            If _sections.Count = 0 Then Return

            Dim clientBounds As SKRect = BoundsLogical

            ' Bounds of one logical unit or less count as not laid out, and every section gets an
            ' empty rectangle.
            If clientBounds.Width <= 1.0F OrElse
               clientBounds.Height <= 1.0F Then

                ClearSectionBounds()
                Return
            End If

            Dim plan As DRAVOLIOAccordionLayoutPlan =
                    DRAVOLIOAccordionLayoutPlan.CreateForLogical(
                        New SKSize(clientBounds.Width,
                                   clientBounds.Height),
                        SizeIntent)

            _lastLayoutPlan = plan

            Dim currentY As Single = clientBounds.Top

            ' Measures with a fresh context built from default density and the value 1.0, not from
            ' any parent measure context.
            Dim context As New DRAVOLIOSizeContext(
                    New SKSize(clientBounds.Width,
                               Single.PositiveInfinity),
                    DRAVOLIOControlDensity.Default,
                    1.0F,
                    Nothing)

            For index As Integer = 0 To _sections.Count - 1
                Dim section As DRAVOLIOExpander = _sections(index)
                If section Is Nothing Then Continue For

                If index > 0 Then currentY += plan.SectionGapDip

                ' MeasureSection raises the width to at least 240 for measuring, but the rectangle
                ' below still uses the actual client width.
                Dim sectionSize As SKSize =
                        MeasureSection(section,
                                       context,
                                       clientBounds.Width,
                                       plan)

                Dim sectionHeight As Single =
                        Math.Max(sectionSize.Height,
                                 plan.HeaderHeightDip)

                Dim sectionBounds As New SKRect(
                        clientBounds.Left,
                        currentY,
                        clientBounds.Right,
                        currentY + sectionHeight)

                section.SetLocalLayoutBoundsInternal(sectionBounds)

                currentY += sectionHeight
            Next
        End Sub

        Private Sub ClearSectionBounds()

            _lastLayoutPlan = Nothing

            For Each section As DRAVOLIOExpander In _sections
                If section Is Nothing Then Continue For
                section.SetLocalLayoutBoundsInternal(SKRect.Empty)
            Next
        End Sub

        ''' <summary>
        ''' Returns early without a canvas or theme context; otherwise it only asserts that the
        ''' resolved contract is consumable and draws nothing of its own.
        ''' </summary>
        Protected Overrides Sub Render(ByVal canvas As SKCanvas,
                                       ByVal ctx As DRAVOLIOThemeContext,
                                       ByVal pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            _contract.AssertConsumable()

        End Sub

        ''' <summary>
        ''' Central reaction to any owned section's expansion change. It runs policy, motion,
        ''' refresh, layout, redraw and then the public event, in that order, so subscribers see the
        ''' final collapsed states and layout.
        ''' </summary>
        Private Sub OnSectionExpandedChanged(ByVal sender As Object,
                                              ByVal e As EventArgs)
            ' Ignores changes caused by the accordion's own collapsing.
            If _synchronizingSections Then Return

            Dim changedSection As DRAVOLIOExpander = TryCast(sender, DRAVOLIOExpander)
            ' Only an expansion in single mode triggers enforcement; a collapse never does.
            If changedSection IsNot Nothing AndAlso changedSection.IsExpanded AndAlso Not _allowMultipleExpanded Then
                EnforceSingleExpandedPolicy(changedSection)

            End If

            ' A sender that is not an expander is treated as closing.
            StartSectionDisclosureMotion(
            changedSection IsNot Nothing AndAlso
            changedSection.IsExpanded)

            RequestSizeLayoutRefreshForSizeAffectingChange(
            "DRAVOLIOAccordion.SectionExpandedChanged")
            ApplySectionLayout()
            InvalidateVisual()
            ' Raised for every change that is not the accordion's own collapsing, including plain
            ' collapses, even when ExpandedIndex stays the same.
            RaiseExpandedSectionChangedSafe()
        End Sub

        ''' <summary>
        ''' Finds the preferred section's index and the first expanded index, asks
        ''' ResolveKeepExpandedIndex which one to keep, and collapses every other expanded section;
        ''' a negative result leaves all sections untouched. A preferred section that is not in the
        ''' list gives -1, the same as Nothing.
        ''' </summary>
        Private Sub EnforceSingleExpandedPolicy(ByVal preferredSection As DRAVOLIOExpander)
            If _allowMultipleExpanded OrElse _sections.Count = 0 Then Return

            Dim preferredIndex As Integer =
                    If(preferredSection Is Nothing,
                       -1,
                       _sections.IndexOf(preferredSection))

            Dim currentExpandedIndex As Integer = -1

            For i As Integer = 0 To _sections.Count - 1
                Dim section As DRAVOLIOExpander = _sections(i)
                If section IsNot Nothing AndAlso section.IsExpanded Then
                    currentExpandedIndex = i
                    Exit For
                End If
            Next

            Dim keepExpandedIndex As Integer =
                    DRAVOLIOAccordionSectionPolicy.ResolveKeepExpandedIndex(preferredIndex,
                                                                       currentExpandedIndex,
                                                                       _sections.Count)
            If keepExpandedIndex < 0 Then Return

            ' The flag is set around the collapses and cleared in Finally, so an exception from
            ' Collapse cannot leave the handler permanently muted.
            _synchronizingSections = True
            Try
                For i As Integer = 0 To _sections.Count - 1
                    Dim section As DRAVOLIOExpander = _sections(i)
                    If section IsNot Nothing AndAlso i <> keepExpandedIndex AndAlso section.IsExpanded Then
                        section.Collapse()
                    End If
                Next
            Finally
                _synchronizingSections = False
            End Try
        End Sub

        ''' <summary>
        ''' Returns the current shared manifest; no state of this instance goes into it.
        ''' </summary>
        Friend Function CreateAccordionReadinessManifest() As DRAVOLIOAccordionReadinessManifest
            Return DRAVOLIOAccordionReadinessManifest.CreateCurrent()
        End Function

        ''' <summary>
        ''' Exceptions from subscribers are swallowed as diagnostics, so a failing handler cannot
        ''' break the expansion path that raised the event. As with any multicast delegate, a throw
        ''' stops the remaining subscribers for that raise.
        ''' </summary>
        Private Sub RaiseExpandedSectionChangedSafe()
            Try
                RaiseEvent ExpandedSectionChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOAccordion.ExpandedSectionChanged",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(RaiseExpandedSectionChangedSafe),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Container\Accordion\DRAVOLIOAccordion.vb",
                    389)
            End Try
        End Sub

        ''' <summary>
        ''' Only the first call does any work. With disposing True it stops the motion runner and
        ''' detaches every section handler, wrapping each detach so one failure does not stop the
        ''' rest; the base class is disposed in both cases.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not _disposedLocal Then
                _disposedLocal = True
                If disposing Then
                    StopSectionDisclosureMotion()
                    For Each section As DRAVOLIOExpander In _sections
                        If section IsNot Nothing Then
                            Try
                                RemoveHandler section.ExpandedChanged, AddressOf OnSectionExpandedChanged
                            Catch ex As Exception
                                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                                    ex,
                                    Nothing,
                                    NameOf(Dispose),
                                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Container\Accordion\DRAVOLIOAccordion.vb",
                                    408)
                            End Try

                        End If
                    Next
                End If

                MyBase.Dispose(disposing)
            End If
        End Sub

#Region "Runtime Motion Pattern "

        ''' <summary>
        ''' Replaces any running disclosure motion with a new 0-to-1 transition using the open or
        ''' close token. If the motion system says not to animate, completion runs at once, which
        ''' resets progress to 1 and re-lays out. Otherwise the runner drives the Request, Apply and
        ''' Complete callbacks below.
        ''' </summary>
        Private Sub StartSectionDisclosureMotion(ByVal opening As Boolean)
            If _disposedLocal Then Return

            ' Stopping first disposes the previous runner, so rapid changes never leave two
            ' runners active.
            StopSectionDisclosureMotion()

            _sectionDisclosureProgress = 0.0F
            _hasSectionDisclosureMotion = True

            Dim plan As DRAVOLIOMotionTransitionPlan =
        DRAVOLIOMotionSystem.CreateTransitionPlan(
            If(opening,
               DRAVOLIOMotionTokenId.DisclosureOpen,
               DRAVOLIOMotionTokenId.DisclosureClose),
            0.0F,
            1.0F)

            If Not plan.ShouldAnimate Then
                CompleteSectionDisclosureMotionFrame(Nothing)
                Return
            End If

            _sectionDisclosureMotionRunner =
                DRAVOLIOMotionSystem.CreateTimelineRunner(
                    Me,
                    "DRAVOLIOAccordion.SectionDisclosure",
                    plan,
                    AddressOf RequestSectionDisclosureMotionFrame,
                    AddressOf ApplySectionDisclosureMotionFrame,
                    AddressOf CompleteSectionDisclosureMotionFrame,
                    Nothing)

            _sectionDisclosureMotionRunner.Start()
        End Sub

        ''' <summary>
        ''' Every frame re-runs the arrange pass and invalidates.
        ''' </summary>
        Private Sub RequestSectionDisclosureMotionFrame()
            ApplySectionLayout()
            InvalidateVisual()
        End Sub

        Private Sub ApplySectionDisclosureMotionFrame(
                        ByVal frame As DRAVOLIOMotionFrame)
            ' Null frames are ignored.
            If frame Is Nothing Then Return

            ' Frame values are clamped by the motion system before being stored.
            _sectionDisclosureProgress =
                DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasSectionDisclosureMotion = True

            RequestSectionDisclosureMotionFrame()
        End Sub

        ''' <summary>
        ''' Restores the idle state (progress 1, no runner) and runs one last layout and redraw; the
        ''' non-animating path calls it directly with Nothing.
        ''' </summary>
        Private Sub CompleteSectionDisclosureMotionFrame(
                        ByVal frame As DRAVOLIOMotionFrame)
            _sectionDisclosureProgress = 1.0F
            _hasSectionDisclosureMotion = False
            _sectionDisclosureMotionRunner = Nothing

            RequestSectionDisclosureMotionFrame()
        End Sub

        ''' <summary>
        ''' Disposes any runner and returns progress to the idle value 1, without a final layout
        ''' pass.
        ''' </summary>
        Private Sub StopSectionDisclosureMotion()
            If _sectionDisclosureMotionRunner IsNot Nothing Then
                _sectionDisclosureMotionRunner.Dispose()
                _sectionDisclosureMotionRunner = Nothing
            End If

            _sectionDisclosureProgress = 1.0F
            _hasSectionDisclosureMotion = False
        End Sub

#End Region

    End Class

End Namespace
