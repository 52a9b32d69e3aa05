' Gives pages a fluent builder that places controls on an application layout page. Each placement
' gets a size intent from DRAVOLIOPresentationPageMetrics according to its role: header, section
' intro, body, surface kind, narrative pane or footer. Begin first configures the page for a
' layout kind and window shell, while BeginPreconfigured wraps a page that is already set up; both
' then route every placement through the same wrapped page builder. Most methods ignore Nothing
' controls and return the same builder so calls chain. The narrative methods build split panes
' with a spacious gap, adding narrative panes before surfaces in call order.
Imports Privarex.UI.Layout

Namespace Presentation
    ''' <summary>
    ''' Shared entry points only; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPresentationPage
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Both page and shell are required and checked before the page is touched. ApplicationPage
        ''' runs before the builder is created, so every later placement lands on a page already set
        ''' to the requested kind.
        ''' </summary>
        Friend Shared Function Begin(page As Privarex.UI.Application.DRAVOLIOApplicationLayoutPageBuilder, kind As Privarex.UI.Application.DRAVOLIOApplicationPageLayoutKind, shell As Privarex.UI.Application.DRAVOLIOApplicationWindowShell) As DRAVOLIOPresentationPageBuilder
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))
            If shell Is Nothing Then Throw New ArgumentNullException(NameOf(shell))

            page.ApplicationPage(kind, shell)
            Return New DRAVOLIOPresentationPageBuilder(page)
        End Function

        ''' <summary>
        ''' Skips ApplicationPage, so the caller must have configured the page's kind and shell
        ''' beforehand.
        ''' </summary>
        Friend Shared Function BeginPreconfigured(page As Privarex.UI.Application.DRAVOLIOApplicationLayoutPageBuilder) As DRAVOLIOPresentationPageBuilder
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

            Return New DRAVOLIOPresentationPageBuilder(page)
        End Function

        ''' <summary>
        ''' Delegates to the readiness gate; nothing on the page builder feeds into the result.
        ''' </summary>
        Friend Shared Function EvaluateReadiness() As DRAVOLIOPresentationReadinessReport
            Return DRAVOLIOPresentationReadinessGate.Evaluate()
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOPresentationPageBuilder
        ''' <summary>
        ''' The single page that every placement in this builder writes to; it is set once and never
        ''' replaced.
        ''' </summary>
        Private ReadOnly _page As Privarex.UI.Application.DRAVOLIOApplicationLayoutPageBuilder

        Friend Sub New(page As Privarex.UI.Application.DRAVOLIOApplicationLayoutPageBuilder)
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))
            _page = page
        End Sub

        ''' <summary>
        ''' Title and description are each optional: a Nothing title still lets the description be
        ''' placed, and each one is added at its own header size.
        ''' </summary>
        Public Function Header(title As Privarex.UI.Controls.DRAVOLIOTitle, Optional description As Privarex.UI.Controls.DRAVOLIOLabel = Nothing) As DRAVOLIOPresentationPageBuilder
            If title IsNot Nothing Then
                _page.FullWidth(title, DRAVOLIOPresentationPageMetrics.HeaderTitleSize())
            End If

            If description IsNot Nothing Then
                _page.FullWidth(description, DRAVOLIOPresentationPageMetrics.HeaderDescriptionSize())
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Mirrors Header but uses the section heading and section description sizes, so section
        ''' text sits at a different scale from the page header.
        ''' </summary>
        Public Function SectionIntro(heading As Privarex.UI.Controls.DRAVOLIOLabel, Optional description As Privarex.UI.Controls.DRAVOLIOLabel = Nothing) As DRAVOLIOPresentationPageBuilder
            If heading IsNot Nothing Then
                _page.FullWidth(heading, DRAVOLIOPresentationPageMetrics.SectionHeadingSize())
            End If

            If description IsNot Nothing Then
                _page.FullWidth(description, DRAVOLIOPresentationPageMetrics.SectionDescriptionSize())
            End If

            Return Me
        End Function

        ''' <summary>
        ''' With no size intent the body full-width size is used; passing one overrides it for this
        ''' control only.
        ''' </summary>
        Public Function FullWidth(control As Privarex.UI.Controls.DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOPresentationPageBuilder
            If control IsNot Nothing Then
                _page.FullWidth(control, If(sizeIntent, DRAVOLIOPresentationPageMetrics.BodyFullWidthSize()))
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Unlike FullWidth, this supplies no size intent from the page metrics and leaves sizing
        ''' to the wrapped page's FullWidthUsingControlSize.
        ''' </summary>
        Friend Function FullWidthUsingControlSize(control As Privarex.UI.Controls.DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
            If control IsNot Nothing Then
                _page.FullWidthUsingControlSize(control)
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Places the control full width at the body surface size for the given kind; the five
        ''' wrappers below only fix the kind.
        ''' </summary>
        Public Function Surface(control As Privarex.UI.Controls.DRAVOLIOControlBase, kind As DRAVOLIOPresentationSurfaceKind) As DRAVOLIOPresentationPageBuilder
            If control IsNot Nothing Then
                _page.FullWidth(control, DRAVOLIOPresentationPageMetrics.BodySurfaceSize(kind))
            End If

            Return Me
        End Function

        Public Function SelectionListSurface(control As Privarex.UI.Controls.DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
            Return Surface(control, DRAVOLIOPresentationSurfaceKind.SelectionList)
        End Function

        Public Function CollectionPairSurface(control As Privarex.UI.Controls.DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
            Return Surface(control, DRAVOLIOPresentationSurfaceKind.CollectionPair)
        End Function

        Public Function TreeSurface(control As Privarex.UI.Controls.DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
            Return Surface(control, DRAVOLIOPresentationSurfaceKind.Tree)
        End Function

        Public Function TileGallerySurface(control As Privarex.UI.Controls.DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
            Return Surface(control, DRAVOLIOPresentationSurfaceKind.TileGallery)
        End Function

        Public Function DataGridSurface(control As Privarex.UI.Controls.DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
            Return Surface(control, DRAVOLIOPresentationSurfaceKind.DataGrid)
        End Function

        Public Function NarrativeSurface(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, surface As Privarex.UI.Controls.DRAVOLIOControlBase, kind As DRAVOLIOPresentationSurfaceKind) As DRAVOLIOPresentationPageBuilder
            Return NarrativeSurface(narrative, Nothing, surface, kind)
        End Function

        ''' <summary>
        ''' Chooses one of three layouts. With no narrative it places a plain surface; with no
        ''' surface it stacks the narratives full width at narrative pane size; otherwise a split
        ''' pane holds the narratives followed by the surface. If the narratives and the surface are
        ''' all Nothing, nothing is added.
        ''' </summary>
        Public Function NarrativeSurface(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, secondaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, surface As Privarex.UI.Controls.DRAVOLIOControlBase, kind As DRAVOLIOPresentationSurfaceKind) As DRAVOLIOPresentationPageBuilder
            If narrative Is Nothing AndAlso secondaryNarrative Is Nothing Then
                ' Me. is needed because the surface parameter hides the Surface method inside this
                ' function.
                Return Me.Surface(surface, kind)
            End If

            If surface Is Nothing Then
                If narrative IsNot Nothing Then
                    ' Goes through this builder's FullWidth, which skips Nothing controls and uses
                    ' the given narrative size instead of the body default.
                    FullWidth(narrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
                End If

                If secondaryNarrative IsNot Nothing Then
                    FullWidth(secondaryNarrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
                End If

                Return Me
            End If

            ' The split is built inline with the same gap and narrative sizing as
            ' CreateNarrativeSplit, but with only two narrative slots.
            Dim split As Privarex.UI.Application.DRAVOLIOApplicationSplitPaneLayoutBuilder = _page.SplitPane()
            split.Gap(DRAVOLIOLayoutSpacing.Spacious)

            If narrative IsNot Nothing Then
                split.AddNarrative(narrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
            End If

            If secondaryNarrative IsNot Nothing Then
                split.AddNarrative(secondaryNarrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
            End If

            ' The surface is added last, so within the split it comes after every narrative pane.
            split.AddSurface(surface, DRAVOLIOPresentationPageMetrics.BodySurfaceSize(kind))
            Return Me
        End Function

        Public Function NarrativeSelectionListSurface(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, secondaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, surface As Privarex.UI.Controls.DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
            Return NarrativeSurface(narrative, secondaryNarrative, surface, DRAVOLIOPresentationSurfaceKind.SelectionList)
        End Function

        Public Function NarrativeCollectionPairSurface(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, secondaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, surface As Privarex.UI.Controls.DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
            Return NarrativeSurface(narrative, secondaryNarrative, surface, DRAVOLIOPresentationSurfaceKind.CollectionPair)
        End Function

        ''' <summary>
        ''' Five-argument overload: places two surfaces in a two-column surface grid after a split
        ''' with up to three narratives, instead of a single collection-pair surface.
        ''' </summary>
        Public Function NarrativeCollectionPairSurface(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, secondaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, tertiaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, firstSurface As Privarex.UI.Controls.DRAVOLIOControlBase, secondSurface As Privarex.UI.Controls.DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
            Return NarrativeSurfaceGrid(narrative, secondaryNarrative, tertiaryNarrative, DRAVOLIOPresentationSurfaceKind.CollectionPair, 2, firstSurface, secondSurface)
        End Function

        ''' <summary>
        ''' surfaceHeader is added first at the surface header size and gridSurface after it at the
        ''' data grid body size, both after the narratives.
        ''' </summary>
        Public Function NarrativeDataGridSurface(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, secondaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, surfaceHeader As Privarex.UI.Controls.DRAVOLIOControlBase, gridSurface As Privarex.UI.Controls.DRAVOLIOControlBase) As DRAVOLIOPresentationPageBuilder
            Return NarrativeSurfaceStack(narrative, secondaryNarrative, DRAVOLIOPresentationSurfaceKind.DataGrid, surfaceHeader, gridSurface)
        End Function

        ''' <summary>
        ''' Unlike NarrativeSurface, this always creates a split, even when all three narratives are
        ''' Nothing; a Nothing controls array or Nothing entries simply add no surfaces.
        ''' </summary>
        Public Function NarrativeControlInspectionSurface(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, secondaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, tertiaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, ParamArray controls As Privarex.UI.Controls.DRAVOLIOControlBase()) As DRAVOLIOPresentationPageBuilder
            Dim builder As Privarex.UI.Application.DRAVOLIOApplicationSplitPaneLayoutBuilder = BeginNarrativeControlInspectionSplit(narrative, secondaryNarrative, tertiaryNarrative)

            If controls IsNot Nothing Then
                For Each control As Privarex.UI.Controls.DRAVOLIOControlBase In controls
                    If control IsNot Nothing Then
                        ' Control inspection panes are deliberately small workbench
                        ' controls. Use natural control sizing here; generic
                        ' full-width tokens create visually oversized function cards.
                        builder.AddSurface(control, DRAVOLIOSize.Default)
                    End If
                Next
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Returns the split after its narratives are added, so callers can append their own
        ''' surfaces at sizes of their choosing.
        ''' </summary>
        Friend Function BeginNarrativeControlInspectionSplit(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, secondaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, tertiaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase) As Privarex.UI.Application.DRAVOLIOApplicationSplitPaneLayoutBuilder
            Return CreateNarrativeSplit(narrative, secondaryNarrative, tertiaryNarrative)
        End Function

        ''' <summary>
        ''' A columns value below 1 is raised to 1, so 0 becomes a single column, and the
        ''' presentation kind is converted to the application size kind before the grid is added.
        ''' Surfaces are forwarded as given, including any Nothing entries.
        ''' </summary>
        Private Function NarrativeSurfaceGrid(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, secondaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, tertiaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, kind As DRAVOLIOPresentationSurfaceKind, columns As Integer, ParamArray surfaces As Privarex.UI.Controls.DRAVOLIOControlBase()) As DRAVOLIOPresentationPageBuilder
            CreateNarrativeSplit(narrative, secondaryNarrative, tertiaryNarrative).AddSurfaceGrid(Math.Max(1, columns), ToApplicationSurfaceKind(kind), surfaces)

            Return Me
        End Function

        Private Function NarrativeSurfaceStack(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, secondaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, kind As DRAVOLIOPresentationSurfaceKind, ParamArray surfaces As Privarex.UI.Controls.DRAVOLIOControlBase()) As DRAVOLIOPresentationPageBuilder
            Dim builder As Privarex.UI.Application.DRAVOLIOApplicationSplitPaneLayoutBuilder = CreateNarrativeSplit(narrative, secondaryNarrative, Nothing)

            If surfaces IsNot Nothing Then
                ' The body size is looked up once for the whole loop.
                Dim bodySize As DRAVOLIOSize = DRAVOLIOPresentationPageMetrics.BodySurfaceSize(kind)
                Dim index As Integer = 0
                ' Position, not content, picks the size: index advances even for Nothing entries,
                ' so for (Nothing, grid) no header is placed and grid gets the body size.
                For Each surfaceItem As Privarex.UI.Controls.DRAVOLIOControlBase In surfaces
                    If surfaceItem IsNot Nothing Then
                        If index = 0 Then
                            builder.AddSurface(surfaceItem, DRAVOLIOPresentationPageMetrics.SurfaceHeaderSize())
                        Else
                            builder.AddSurface(surfaceItem, bodySize)
                        End If
                    End If
                    index += 1
                Next
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Always creates a split pane with a spacious gap, then adds each non-Nothing narrative in
        ''' argument order at narrative pane size; a split with no narratives is still returned.
        ''' </summary>
        Private Function CreateNarrativeSplit(narrative As Privarex.UI.Controls.DRAVOLIOControlBase, secondaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase, tertiaryNarrative As Privarex.UI.Controls.DRAVOLIOControlBase) As Privarex.UI.Application.DRAVOLIOApplicationSplitPaneLayoutBuilder
            Dim builder As Privarex.UI.Application.DRAVOLIOApplicationSplitPaneLayoutBuilder = _page.SplitPane()
            builder.Gap(DRAVOLIOLayoutSpacing.Spacious)
            If narrative IsNot Nothing Then
                builder.AddNarrative(narrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
            End If

            If secondaryNarrative IsNot Nothing Then
                builder.AddNarrative(secondaryNarrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
            End If

            If tertiaryNarrative IsNot Nothing Then
                builder.AddNarrative(tertiaryNarrative, DRAVOLIOPresentationPageMetrics.NarrativePaneSize())
            End If

            Return builder
        End Function

        ''' <summary>
        ''' Maps each presentation surface kind to the application size kind of the same name,
        ''' except that Tree maps to TreeSurface; any other value falls back to Standard.
        ''' </summary>
        Private Shared Function ToApplicationSurfaceKind(kind As DRAVOLIOPresentationSurfaceKind) As Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind
            Select Case kind
                Case DRAVOLIOPresentationSurfaceKind.SelectionList
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.SelectionList
                Case DRAVOLIOPresentationSurfaceKind.CollectionPair
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.CollectionPair
                Case DRAVOLIOPresentationSurfaceKind.Tree
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.TreeSurface
                Case DRAVOLIOPresentationSurfaceKind.TileGallery
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.TileGallery
                Case DRAVOLIOPresentationSurfaceKind.DataGrid
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.DataGrid
                Case DRAVOLIOPresentationSurfaceKind.Document
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.Document
                Case DRAVOLIOPresentationSurfaceKind.Inspector
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.Inspector
                Case Else
                    Return Privarex.UI.Application.DRAVOLIOApplicationControlSurfaceSizeKind.Standard
            End Select
        End Function

        ''' <summary>
        ''' Returns the grid builder rather than this builder, so chaining continues on the grid;
        ''' the gap defaults to Large, unlike the Spacious gap used by narrative splits.
        ''' </summary>
        Public Function Grid(columns As Integer, Optional gap As DRAVOLIOLayoutSpacing = DRAVOLIOLayoutSpacing.Large) As Privarex.UI.Application.DRAVOLIOApplicationLayoutGridBuilder
            Dim layoutGrid As Privarex.UI.Application.DRAVOLIOApplicationLayoutGridBuilder = _page.Grid(columns)
            layoutGrid.Gap(gap)
            Return layoutGrid
        End Function

        ''' <summary>
        ''' Unlike the placement methods, a Nothing configure delegate throws instead of being
        ''' ignored.
        ''' </summary>
        Public Function Actions(configure As Action(Of Privarex.UI.Application.DRAVOLIOApplicationActionGroupLayoutBuilder)) As DRAVOLIOPresentationPageBuilder
            If configure Is Nothing Then Throw New ArgumentNullException(NameOf(configure))
            _page.ActionGroup(configure)
            Return Me
        End Function

        ''' <summary>
        ''' Same as FullWidth, but defaults to the footer action size when no size intent is given.
        ''' </summary>
        Public Function FooterAction(control As Privarex.UI.Controls.DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOPresentationPageBuilder
            If control IsNot Nothing Then
                _page.FullWidth(control, If(sizeIntent, DRAVOLIOPresentationPageMetrics.FooterActionSize()))
            End If

            Return Me
        End Function
    End Class
End Namespace
