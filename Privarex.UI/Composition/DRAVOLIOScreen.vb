' Builds screen layout trees from controls or layout nodes by placing them at dock positions, and
' computes the background rectangle that sits behind a row of command actions. Regions,
' Application and ApplicationNodes turn each input into a DRAVOLIOScreenRegion and hand the
' resulting items to DRAVOLIOComposition.Dock. Each region's ToLayoutItem picks the dock side and
' default sizes from its role. The RegionLayout presets pass the same region list to a
' DRAVOLIOScreenRegionLayoutNode instead. Dock, DockNodes, AppShell and ContentShell skip regions
' and build dock items directly, with explicit sides and Auto or Fill policies, while command
' spacing and background padding come from the runtime size profile current at call time.
Option Explicit On
Option Strict On
Option Infer off

Imports System.ComponentModel
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Composition
    ''' <summary>
    ''' Factory helpers for screen layouts. Regions and the Application/ApplicationNodes presets
    ''' build a plain DRAVOLIOComposition.Dock. RegionLayout and the *RegionLayout presets build a
    ''' DRAVOLIOScreenRegionLayoutNode instead.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOScreen
        ''' <summary>
        ''' The constructor has no body and is private because every member is Shared, so no
        ''' instance is needed.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Passes straight through to DRAVOLIOComposition.Dock for callers that already hold
        ''' finished layout items; nothing is filtered or reordered here.
        ''' </summary>
        Friend Shared Function Dock(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                    Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return DRAVOLIOComposition.Dock(children, padding)
        End Function

        ''' <summary>
        ''' Converts each region into a dock item through its own ToLayoutItem, so the dock side and
        ''' default sizes come from the region's role. A Nothing collection or Nothing entries are
        ''' skipped rather than rejected, which can give a dock with zero items. Items keep the
        ''' enumeration order of the input.
        ''' </summary>
        Friend Shared Function Regions(screenRegions As IEnumerable(Of DRAVOLIOScreenRegion),
                                       Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            If screenRegions IsNot Nothing Then
                For Each region As DRAVOLIOScreenRegion In screenRegions
                    If region IsNot Nothing Then
                        items.Add(region.ToLayoutItem())
                    End If
                Next
            End If

            Return DRAVOLIOComposition.Dock(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Creates an internal DockLayout-backed screen region layout. Regions stay
        ''' loose underneath and only their resolved bounds drive control positions.
        ''' </summary>
        Friend Shared Function RegionLayout(screenRegions As IEnumerable(Of DRAVOLIOScreenRegion),
                                                   Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            ' The regions are handed over as given: unlike Regions, this level does not filter a
            ' Nothing collection or Nothing entries.
            Return New DRAVOLIOScreenRegionLayoutNode(screenRegions, padding)
        End Function

        ''' <summary>
        ''' Builds the row node for the command actions. The profile is read once here for the
        ''' spacing, and CommandBackgroundPadding reads DRAVOLIORuntimeSizeProfileService.Current
        ''' again separately, so both see the same profile unless it changes between the two reads.
        ''' </summary>
        Friend Shared Function CommandActions(actions As IEnumerable(Of DRAVOLIOControlBase)) As IMASLayoutNode
            Dim profile As DRAVOLIOSizeProfile = DRAVOLIORuntimeSizeProfileService.Current
            Return New DRAVOLIOCommandActionsLayoutNode(
                actions,
                DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionSpacing(profile),
                CommandBackgroundPadding())
        End Function

        ''' <summary>
        ''' Reads DRAVOLIORuntimeSizeProfileService.Current on every call; nothing is cached here.
        ''' </summary>
        Friend Shared Function CommandBackgroundPadding() As DRAVOLIOLayoutThickness
            Return DRAVOLIOScreenRegionLayoutTokens.ResolveCommandBackgroundPadding(DRAVOLIORuntimeSizeProfileService.Current)
        End Function

        ''' <summary>
        ''' Computes the background behind the command actions, optionally widened to a following
        ''' workspace and stretched down to it. Horizontally, the padded action bounds are joined
        ''' with the workspace's left and right edges. Vertically, the bottom is the padded action
        ''' bottom, or the workspace top minus the gap when that lies below the actions. Any
        ''' downward extension is then mirrored upward around the actions' vertical center.
        ''' </summary>
        Friend Shared Function CommandBackgroundBounds(commandActionBounds As SkiaSharp.SKRect,
                                                       followingWorkspaceBounds As SkiaSharp.SKRect,
                                                       Optional followingApplicationSurfaceGap As Single = 0.0F) As SkiaSharp.SKRect
            ' Empty action bounds give an empty rectangle even when a workspace is supplied, so a
            ' workspace alone produces no background.
            If commandActionBounds.IsEmpty Then
                Return SkiaSharp.SKRect.Empty
            End If

            Dim padding As DRAVOLIOLayoutThickness = CommandBackgroundPadding()
            ' An empty workspace rectangle counts as no following workspace, and both the
            ' horizontal widening and the bottom extension are skipped.
            Dim hasWorkspace As Boolean = Not followingWorkspaceBounds.IsEmpty
            Dim left As Single = commandActionBounds.Left - padding.Left
            Dim right As Single = commandActionBounds.Right + padding.Right
            If hasWorkspace Then
                left = Math.Min(left, followingWorkspaceBounds.Left)
                right = Math.Max(right, followingWorkspaceBounds.Right)
            End If

            Dim bottom As Single = commandActionBounds.Bottom + padding.Bottom
            If hasWorkspace Then
                ' A negative gap is clamped to zero, so the gap can only pull the bottom up from
                ' the workspace top and never pushes it into the workspace.
                Dim workspaceExtendedBottom As Single =
                    followingWorkspaceBounds.Top -
                    Math.Max(0.0F, followingApplicationSurfaceGap)
                ' The workspace value replaces the padded bottom whenever it lies below the
                ' actions' own bottom, even if it is above the padded bottom. Example: an action
                ' bottom of 60 with bottom padding 4 gives 64; a workspace top of 62 with gap 0
                ' gives 62, which is greater than 60, so the bottom becomes 62, not 64. A
                ' workspace top at or above 60 leaves 64.
                If workspaceExtendedBottom > commandActionBounds.Bottom Then
                    bottom = workspaceExtendedBottom
                End If
            End If

            Dim top As Single = commandActionBounds.Top - padding.Top

            ' Symmetric outset: when the background extends below the command actions,
            ' mirror the bottom extension around the actions' vertical center so the
            ' top side gets at least the same gap.
            Dim safeTop As Single = top
            If bottom > commandActionBounds.Bottom Then
                Dim centerY As Single = (commandActionBounds.Top + commandActionBounds.Bottom) / 2.0F
                Dim mirroredTop As Single = 2.0F * centerY - bottom
                ' Worked example: actions (10, 20, 110, 60), padding left/top/right/bottom
                ' 8/4/8/4, workspace (0, 100, 200, 400), gap 6. Left = min(2, 0) = 0, right =
                ' max(118, 200) = 200, bottom = 100 − 6 = 94, top = 16. centerY = 40 and
                ' mirroredTop = 80 − 94 = −14, so safeTop = −14 and the result is (0, −14, 200,
                ' 94). Without a workspace, bottom = 64, mirroredTop = 16, and the padded top
                ' stays.
                safeTop = Math.Min(top, mirroredTop)
            End If

            ' Zero-size or inverted results, for example from negative padding larger than the
            ' actions, collapse to an empty rectangle instead of an inverted SKRect.
            If right <= left OrElse
                bottom <= safeTop Then
                Return SkiaSharp.SKRect.Empty
            End If

            Return New SkiaSharp.SKRect(left, safeTop, right, bottom)
        End Function

        ''' <summary>
        ''' Wraps up to six controls as role-tagged regions and lays them out through Regions. The
        ''' list order is fixed by the calls below, not by argument order. Nothing controls are
        ''' dropped before FromControl, which would reject them, is reached.
        ''' </summary>
        Friend Shared Function Application(Optional header As DRAVOLIOControlBase = Nothing,
                                            Optional command As DRAVOLIOControlBase = Nothing,
                                            Optional navigation As DRAVOLIOControlBase = Nothing,
                                            Optional content As DRAVOLIOControlBase = Nothing,
                                            Optional inspector As DRAVOLIOControlBase = Nothing,
                                            Optional footer As DRAVOLIOControlBase = Nothing,
                                            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Dim items As New List(Of DRAVOLIOScreenRegion)()

            AddRegionControl(items, DRAVOLIOScreenRegionRole.Header, header)
            AddRegionControl(items, DRAVOLIOScreenRegionRole.Command, command)
            AddRegionControl(items, DRAVOLIOScreenRegionRole.Navigation, navigation)
            AddRegionControl(items, DRAVOLIOScreenRegionRole.Content, content)
            AddRegionControl(items, DRAVOLIOScreenRegionRole.Inspector, inspector)
            AddRegionControl(items, DRAVOLIOScreenRegionRole.Footer, footer)

            ' Regions converts each region again through ToLayoutItem: Header and Command both
            ' dock Top, Navigation docks Left, Inspector Right, Footer Bottom and Content Center.
            Return Regions(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Same region list as Application, but laid out by DRAVOLIOScreenRegionLayoutNode.
        ''' </summary>
        Friend Shared Function ApplicationRegionLayout(Optional header As DRAVOLIOControlBase = Nothing,
                                                       Optional command As DRAVOLIOControlBase = Nothing,
                                                       Optional navigation As DRAVOLIOControlBase = Nothing,
                                                       Optional content As DRAVOLIOControlBase = Nothing,
                                                       Optional inspector As DRAVOLIOControlBase = Nothing,
                                                       Optional footer As DRAVOLIOControlBase = Nothing,
                                                       Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Dim items As New List(Of DRAVOLIOScreenRegion)()

            AddRegionControl(items, DRAVOLIOScreenRegionRole.Header, header)
            AddRegionControl(items, DRAVOLIOScreenRegionRole.Command, command)
            AddRegionControl(items, DRAVOLIOScreenRegionRole.Navigation, navigation)
            AddRegionControl(items, DRAVOLIOScreenRegionRole.Content, content)
            AddRegionControl(items, DRAVOLIOScreenRegionRole.Inspector, inspector)
            AddRegionControl(items, DRAVOLIOScreenRegionRole.Footer, footer)

            ' AddRegionControl has already removed Nothing slots from this list, which a direct
            ' RegionLayout call does not do.
            Return RegionLayout(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Node counterpart of Application: each non-Nothing node becomes a region through
        ''' FromNode, in the same fixed role order, and then goes through Regions to
        ''' DRAVOLIOComposition.Dock.
        ''' </summary>
        Friend Shared Function ApplicationNodes(Optional header As IMASLayoutNode = Nothing,
                                                Optional command As IMASLayoutNode = Nothing,
                                                Optional navigation As IMASLayoutNode = Nothing,
                                                Optional content As IMASLayoutNode = Nothing,
                                                Optional inspector As IMASLayoutNode = Nothing,
                                                Optional footer As IMASLayoutNode = Nothing,
                                                Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Dim items As New List(Of DRAVOLIOScreenRegion)()

            AddRegionNode(items, DRAVOLIOScreenRegionRole.Header, header)
            AddRegionNode(items, DRAVOLIOScreenRegionRole.Command, command)
            AddRegionNode(items, DRAVOLIOScreenRegionRole.Navigation, navigation)
            AddRegionNode(items, DRAVOLIOScreenRegionRole.Content, content)
            AddRegionNode(items, DRAVOLIOScreenRegionRole.Inspector, inspector)
            AddRegionNode(items, DRAVOLIOScreenRegionRole.Footer, footer)

            Return Regions(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Node counterpart of ApplicationRegionLayout; the node-backed regions go to
        ''' DRAVOLIOScreenRegionLayoutNode instead of the plain dock.
        ''' </summary>
        Friend Shared Function ApplicationNodeRegionLayout(Optional header As IMASLayoutNode = Nothing,
                                                           Optional command As IMASLayoutNode = Nothing,
                                                           Optional navigation As IMASLayoutNode = Nothing,
                                                           Optional content As IMASLayoutNode = Nothing,
                                                           Optional inspector As IMASLayoutNode = Nothing,
                                                           Optional footer As IMASLayoutNode = Nothing,
                                                           Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Dim items As New List(Of DRAVOLIOScreenRegion)()

            AddRegionNode(items, DRAVOLIOScreenRegionRole.Header, header)
            AddRegionNode(items, DRAVOLIOScreenRegionRole.Command, command)
            AddRegionNode(items, DRAVOLIOScreenRegionRole.Navigation, navigation)
            AddRegionNode(items, DRAVOLIOScreenRegionRole.Content, content)
            AddRegionNode(items, DRAVOLIOScreenRegionRole.Inspector, inspector)
            AddRegionNode(items, DRAVOLIOScreenRegionRole.Footer, footer)

            Return RegionLayout(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Five-slot dock built without regions. Top and bottom receive only a height policy and
        ''' left and right only a width policy, each defaulting to Auto when Nothing; the other-axis
        ''' policy is passed as Nothing. Content gets Fill(1) in both directions and has no size
        ''' parameter. Items are added top, bottom, left, right, center, and Nothing controls are
        ''' skipped.
        ''' </summary>
        Friend Shared Function Dock(Optional top As DRAVOLIOControlBase = Nothing,
                                    Optional bottom As DRAVOLIOControlBase = Nothing,
                                    Optional left As DRAVOLIOControlBase = Nothing,
                                    Optional right As DRAVOLIOControlBase = Nothing,
                                    Optional content As DRAVOLIOControlBase = Nothing,
                                    Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                                    Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                                    Optional leftWidth As DRAVOLIOSizePolicy = Nothing,
                                    Optional rightWidth As DRAVOLIOSizePolicy = Nothing,
                                    Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            AddDockControl(items, top, DRAVOLIOLayoutDock.Top, Nothing, If(topHeight, DRAVOLIOSizePolicy.Auto()))
            AddDockControl(items, bottom, DRAVOLIOLayoutDock.Bottom, Nothing, If(bottomHeight, DRAVOLIOSizePolicy.Auto()))
            AddDockControl(items, left, DRAVOLIOLayoutDock.Left, If(leftWidth, DRAVOLIOSizePolicy.Auto()), Nothing)
            AddDockControl(items, right, DRAVOLIOLayoutDock.Right, If(rightWidth, DRAVOLIOSizePolicy.Auto()), Nothing)
            AddDockControl(
                items,
                content,
                DRAVOLIOLayoutDock.Center,
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Fill(1.0F))

            Return DRAVOLIOComposition.Dock(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Follows the same slot rules and order as the control Dock overload, but for layout
        ''' nodes, which go through DockNodeItem without an ownership argument.
        ''' </summary>
        Friend Shared Function DockNodes(Optional top As IMASLayoutNode = Nothing,
                                         Optional bottom As IMASLayoutNode = Nothing,
                                         Optional left As IMASLayoutNode = Nothing,
                                         Optional right As IMASLayoutNode = Nothing,
                                         Optional content As IMASLayoutNode = Nothing,
                                         Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                                         Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                                         Optional leftWidth As DRAVOLIOSizePolicy = Nothing,
                                         Optional rightWidth As DRAVOLIOSizePolicy = Nothing,
                                         Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            AddDockNode(items, top, DRAVOLIOLayoutDock.Top, Nothing, If(topHeight, DRAVOLIOSizePolicy.Auto()))
            AddDockNode(items, bottom, DRAVOLIOLayoutDock.Bottom, Nothing, If(bottomHeight, DRAVOLIOSizePolicy.Auto()))
            AddDockNode(items, left, DRAVOLIOLayoutDock.Left, If(leftWidth, DRAVOLIOSizePolicy.Auto()), Nothing)
            AddDockNode(items, right, DRAVOLIOLayoutDock.Right, If(rightWidth, DRAVOLIOSizePolicy.Auto()), Nothing)
            AddDockNode(
                items,
                content,
                DRAVOLIOLayoutDock.Center,
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Fill(1.0F))

            Return DRAVOLIOComposition.Dock(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Shortcut onto Dock that uses only the top, left and center slots, with bottom and right
        ''' left empty. The positional arguments follow Dock's order: top, bottom, left, right,
        ''' content, then the four policies.
        ''' </summary>
        Friend Shared Function AppShell(Optional topBar As DRAVOLIOControlBase = Nothing,
                                        Optional sidebar As DRAVOLIOControlBase = Nothing,
                                        Optional content As DRAVOLIOControlBase = Nothing,
                                        Optional topBarHeight As DRAVOLIOSizePolicy = Nothing,
                                        Optional sidebarWidth As DRAVOLIOSizePolicy = Nothing,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return Dock(
                topBar,
                Nothing,
                sidebar,
                Nothing,
                content,
                If(topBarHeight, DRAVOLIOSizePolicy.Auto()),
                Nothing,
                If(sidebarWidth, DRAVOLIOSizePolicy.Auto()),
                Nothing,
                padding)
        End Function

        ''' <summary>
        ''' Shortcut onto Dock that uses only the top, bottom and center slots, with left and right
        ''' left empty.
        ''' </summary>
        Friend Shared Function ContentShell(Optional top As DRAVOLIOControlBase = Nothing,
                                            Optional content As DRAVOLIOControlBase = Nothing,
                                            Optional bottom As DRAVOLIOControlBase = Nothing,
                                            Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                                            Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                                            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return Dock(
                top,
                bottom,
                Nothing,
                Nothing,
                content,
                If(topHeight, DRAVOLIOSizePolicy.Auto()),
                If(bottomHeight, DRAVOLIOSizePolicy.Auto()),
                Nothing,
                Nothing,
                padding)
        End Function

        ''' <summary>
        ''' Adds one control as a dock item with zero margin, an empty key and Borrowed ownership,
        ''' the same ownership DRAVOLIOScreenRegion.ToLayoutItem uses for control regions. A Nothing
        ''' list or control is ignored without error.
        ''' </summary>
        Private Shared Sub AddDockControl(items As List(Of DRAVOLIOLayoutItem),
                                          control As DRAVOLIOControlBase,
                                          dock As DRAVOLIOLayoutDock,
                                          width As DRAVOLIOSizePolicy,
                                          height As DRAVOLIOSizePolicy)
            If items Is Nothing OrElse control Is Nothing Then
                Return
            End If

            items.Add(
                DRAVOLIOComposition.DockItem(
                    control,
                    dock,
                    width,
                    height,
                    New DRAVOLIOLayoutThickness(),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
        End Sub

        ''' <summary>
        ''' Node variant of AddDockControl; DockNodeItem takes no ownership argument, so none is
        ''' set.
        ''' </summary>
        Private Shared Sub AddDockNode(items As List(Of DRAVOLIOLayoutItem),
                                       node As IMASLayoutNode,
                                       dock As DRAVOLIOLayoutDock,
                                       width As DRAVOLIOSizePolicy,
                                       height As DRAVOLIOSizePolicy)
            If items Is Nothing OrElse node Is Nothing Then
                Return
            End If

            items.Add(
                DRAVOLIOComposition.DockNodeItem(
                    node,
                    dock,
                    width,
                    height,
                    New DRAVOLIOLayoutThickness(),
                    ""))
        End Sub

        ''' <summary>
        ''' Size policies are left Nothing so that DRAVOLIOScreenRegion applies its per-role defaults.
        ''' </summary>
        Private Shared Sub AddRegionControl(items As List(Of DRAVOLIOScreenRegion),
                                            role As DRAVOLIOScreenRegionRole,
                                            control As DRAVOLIOControlBase)
            ' This check lets the Application presets accept omitted slots, because FromControl
            ' throws ArgumentNullException for a Nothing control.
            If items Is Nothing OrElse control Is Nothing Then
                Return
            End If

            items.Add(DRAVOLIOScreenRegion.FromControl(role, control, Nothing, Nothing, New DRAVOLIOLayoutThickness(), ""))
        End Sub

        ''' <summary>
        ''' Node variant of AddRegionControl. FromNode throws for a Nothing node, so the check here
        ''' keeps omitted slots from failing. Width and height are again left Nothing so the
        ''' per-role defaults apply.
        ''' </summary>
        Private Shared Sub AddRegionNode(items As List(Of DRAVOLIOScreenRegion),
                                         role As DRAVOLIOScreenRegionRole,
                                         node As IMASLayoutNode)
            If items Is Nothing OrElse node Is Nothing Then
                Return
            End If

            items.Add(DRAVOLIOScreenRegion.FromNode(role, node, Nothing, Nothing, New DRAVOLIOLayoutThickness(), ""))
        End Sub
    End Class

End Namespace
