' Turns fluent builder calls into layout-node trees for application pages, and reports which
' controls those trees host. The split-pane builder keeps two ordered lists, narrative and
' surface, holding control entries and grid builders. BuildNode turns each list into a vertical
' stack and joins the stacks in a split pane, and CollectControls walks the same lists in the same
' order. Control entries wrap one control with its size intent, section entries stack several
' entries, and the regions builder pairs page builders with sanitized logical rectangles. Spacing
' is stored in unscaled logical units and scaled by the size profile only when nodes are built, so
' one builder can be built under different profiles.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace Application
    Public NotInheritable Class DRAVOLIOApplicationSplitPaneLayoutBuilder
        ''' <summary>
        ''' Typed as Object because a pane holds both DRAVOLIOApplicationLayoutControlEntry and
        ''' DRAVOLIOApplicationLayoutGridBuilder. Any other type is ignored by both
        ''' BuildPaneChildNode and CollectPaneControls.
        ''' </summary>
        Private ReadOnly _narrative As New List(Of Object)()
        Private ReadOnly _surface As New List(Of Object)()
        ''' <summary>
        ''' Unscaled logical lengths. Only _gap has setters, so the two in-pane spacings stay at 10
        ''' before profile scaling.
        ''' </summary>
        Private _gap As Single = 14.0F
        Private _narrativeSpacing As Single = 10.0F
        Private _surfaceSpacing As Single = 10.0F

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Gap(ByVal value As Single) As DRAVOLIOApplicationSplitPaneLayoutBuilder
            ' Raw-length overload: the value passes through SafeNonNegative. The public overload
            ' below resolves a spacing token to its base length instead.
            _gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
            Return Me
        End Function

        Public Function Gap(ByVal value As Privarex.UI.Layout.DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSplitPaneLayoutBuilder
            _gap = Privarex.UI.Layout.DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        ''' <summary>
        ''' Alias for Gap. It sets the distance between the two panes, not the spacing inside either
        ''' pane.
        ''' </summary>
        Public Function Spacing(ByVal value As Privarex.UI.Layout.DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSplitPaneLayoutBuilder
            Return Gap(value)
        End Function

        Public Function AddNarrative(
        ByVal control As Privarex.UI.Controls.DRAVOLIOControlBase,
        Optional ByVal sizeIntent As Privarex.UI.Layout.DRAVOLIOSize = Nothing) _
        As DRAVOLIOApplicationSplitPaneLayoutBuilder

            ' A Nothing control is skipped rather than rejected, so the fluent chain still returns
            ' the builder.
            If control IsNot Nothing Then
                _narrative.Add(New DRAVOLIOApplicationLayoutControlEntry(
                               control,
                               sizeIntent,
                               Privarex.UI.Layout.DRAVOLIOLayoutCrossAlignment.Stretch))
            End If

            Return Me
        End Function

        Public Function AddSurface(
        ByVal control As Privarex.UI.Controls.DRAVOLIOControlBase,
        Optional ByVal sizeIntent As Privarex.UI.Layout.DRAVOLIOSize = Nothing) _
        As DRAVOLIOApplicationSplitPaneLayoutBuilder

            If control IsNot Nothing Then
                _surface.Add(New DRAVOLIOApplicationLayoutControlEntry(
                               control,
                               sizeIntent,
                               Privarex.UI.Layout.DRAVOLIOLayoutCrossAlignment.Stretch))
            End If

            Return Me
        End Function

        ''' <summary>
        ''' A column count below 1 becomes 1, so 0 or -3 gives a single column. Every control in the
        ''' grid shares the one size intent resolved from kind. The grid is appended even when
        ''' controls is Nothing or contains only Nothing entries.
        ''' </summary>
        Friend Function AddSurfaceGrid(
        ByVal columns As Integer,
        ByVal kind As DRAVOLIOApplicationControlSurfaceSizeKind,
        ByVal ParamArray controls As Privarex.UI.Controls.DRAVOLIOControlBase()) _
        As DRAVOLIOApplicationSplitPaneLayoutBuilder

            Dim grid As New DRAVOLIOApplicationLayoutGridBuilder(Math.Max(1, columns))
            grid.Gap(Privarex.UI.Layout.DRAVOLIOLayoutSpacing.Medium)

            If controls IsNot Nothing Then
                Dim sizeIntent As Privarex.UI.Layout.DRAVOLIOSize =
                    DRAVOLIOApplicationLayoutPolicy.ResolveControlSurfaceSize(kind)

                For Each control As Privarex.UI.Controls.DRAVOLIOControlBase In controls
                    If control IsNot Nothing Then
                        grid.Add(control, sizeIntent)
                    End If
                Next
            End If

            _surface.Add(grid)

            Return Me
        End Function

        ''' <summary>
        ''' Returns Nothing when neither pane yields a node. When only one pane does, that pane's
        ''' stack is returned alone without a split, so the gap and the two lengths below are not
        ''' used. For example, a builder with only surface controls returns the surface stack as its
        ''' root.
        ''' </summary>
        Friend Function BuildNode(Optional ByVal sizeProfile As Privarex.UI.Layout.DRAVOLIOSizeProfile = Nothing) As Privarex.UI.Layout.DRAVOLIOLayoutNode
            Dim profile As Privarex.UI.Layout.DRAVOLIOSizeProfile =
                Privarex.UI.Layout.DRAVOLIOSizeProfile.Normalize(sizeProfile)

            Dim nodes As New List(Of Privarex.UI.Layout.DRAVOLIOLayoutNode)()

            Dim narrativeNode As Privarex.UI.Layout.DRAVOLIOLayoutNode =
                BuildPaneNode(_narrative, _narrativeSpacing, profile)

            If narrativeNode IsNot Nothing Then
                nodes.Add(narrativeNode)
            End If

            Dim surfaceNode As Privarex.UI.Layout.DRAVOLIOLayoutNode =
                BuildPaneNode(_surface, _surfaceSpacing, profile)

            If surfaceNode IsNot Nothing Then
                nodes.Add(surfaceNode)
            End If

            If nodes.Count = 0 Then
                Return Nothing
            End If

            If nodes.Count = 1 Then
                Return nodes(0)
            End If

            ' The gap is scaled by the profile here. 340 and 760 are passed as the final two
            ' SplitPane arguments, whose meaning SplitPane defines.
            Return Privarex.UI.Layout.DRAVOLIOLayoutBuilder.SplitPane(
                narrativeNode,
                surfaceNode,
                Privarex.UI.Layout.DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, profile),
                Privarex.UI.Layout.DRAVOLIOLayoutInset.Empty,
                340.0F,
                760.0F)
        End Function

        Friend Sub CollectControls(ByVal target As IList(Of Privarex.UI.Controls.DRAVOLIOControlBase))
            If target Is Nothing Then
                Return
            End If

            ' Narrative controls are collected before surface controls, mirroring the order
            ' BuildNode uses.
            CollectPaneControls(_narrative, target)
            CollectPaneControls(_surface, target)
        End Sub

        ''' <summary>
        ''' Children that build to Nothing are dropped, and a pane with no remaining nodes returns
        ''' Nothing so BuildNode can leave it out.
        ''' </summary>
        Private Shared Function BuildPaneNode(
        ByVal children As IEnumerable(Of Object),
        ByVal paneSpacing As Single,
        ByVal profile As Privarex.UI.Layout.DRAVOLIOSizeProfile) As Privarex.UI.Layout.DRAVOLIOLayoutNode

            Dim nodes As New List(Of Privarex.UI.Layout.DRAVOLIOLayoutNode)()

            If children IsNot Nothing Then
                For Each child As Object In children
                    Dim node As Privarex.UI.Layout.DRAVOLIOLayoutNode = BuildPaneChildNode(child, profile)

                    If node IsNot Nothing Then
                        nodes.Add(node)
                    End If
                Next
            End If

            If nodes.Count = 0 Then
                Return Nothing
            End If

            ' Children are stacked top to bottom at their intrinsic size, stretched across the
            ' pane width, and packed from the start.
            Return Privarex.UI.Layout.DRAVOLIOLayoutBuilder.StackVertical(
                nodes,
                Privarex.UI.Layout.DRAVOLIOLayoutSpacingResolver.ScaleLength(paneSpacing, profile),
                Privarex.UI.Layout.DRAVOLIOLayoutInset.Empty,
                Privarex.UI.Layout.DRAVOLIOLayoutCrossAlignment.Stretch,
                Privarex.UI.Layout.DRAVOLIOLayoutGroupSizingMode.Intrinsic,
                Privarex.UI.Layout.DRAVOLIOLayoutMainAlignment.Start)
        End Function

        Private Shared Function BuildPaneChildNode(
        ByVal child As Object,
        ByVal profile As Privarex.UI.Layout.DRAVOLIOSizeProfile) As Privarex.UI.Layout.DRAVOLIOLayoutNode

            ' Only these two child types produce nodes, and anything else yields Nothing, which
            ' the caller filters out.
            If TypeOf child Is DRAVOLIOApplicationLayoutControlEntry Then
                Return DirectCast(child, DRAVOLIOApplicationLayoutControlEntry).BuildNode()
            End If

            If TypeOf child Is DRAVOLIOApplicationLayoutGridBuilder Then
                Return DirectCast(child, DRAVOLIOApplicationLayoutGridBuilder).BuildNode(profile)
            End If

            Return Nothing
        End Function

        Private Shared Sub CollectPaneControls(
        ByVal children As IEnumerable(Of Object),
        ByVal target As IList(Of Privarex.UI.Controls.DRAVOLIOControlBase))

            If children Is Nothing OrElse target Is Nothing Then
                Return
            End If

            For Each child As Object In children
                If TypeOf child Is DRAVOLIOApplicationLayoutControlEntry Then
                    DirectCast(child, DRAVOLIOApplicationLayoutControlEntry).CollectControls(target)
                ElseIf TypeOf child Is DRAVOLIOApplicationLayoutGridBuilder Then
                    DirectCast(child, DRAVOLIOApplicationLayoutGridBuilder).CollectControls(target)
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Wraps one control with its size intent and cross alignment. A menu-bar control is accepted
    ''' but stored as no control.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationLayoutControlEntry
        Private ReadOnly _control As Privarex.UI.Controls.DRAVOLIOControlBase
        Private ReadOnly _sizeIntent As Privarex.UI.Layout.DRAVOLIOSize
        Private ReadOnly _alignment As Privarex.UI.Layout.DRAVOLIOLayoutCrossAlignment

        Friend Sub New(
        ByVal control As Privarex.UI.Controls.DRAVOLIOControlBase,
        ByVal sizeIntent As Privarex.UI.Layout.DRAVOLIOSize,
        ByVal alignment As Privarex.UI.Layout.DRAVOLIOLayoutCrossAlignment)

            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If

            ' For a menu bar, both the control and the size intent are discarded. BuildNode then
            ' returns Nothing and CollectControls adds nothing, so the menu bar is neither
            ' arranged nor reported as hosted by this entry.
            If TypeOf control Is Privarex.UI.Components.DRAVOLIOMenuBar Then
                _control = Nothing
                _sizeIntent = Nothing
                _alignment = alignment
            Else
                _control = control
                _sizeIntent = sizeIntent
                _alignment = alignment
            End If
        End Sub

        Friend Function BuildNode() As Privarex.UI.Layout.DRAVOLIOLayoutNode
            If _control Is Nothing Then
                Return Nothing
            End If

            Return Privarex.UI.Layout.DRAVOLIOLayoutBuilder.Item(
                _control,
                _sizeIntent,
                Privarex.UI.Layout.DRAVOLIOLayoutInset.Empty,
                _alignment)
        End Function

        Friend Sub CollectControls(ByVal target As IList(Of Privarex.UI.Controls.DRAVOLIOControlBase))
            ' The Contains check stops a control that sits in two entries from being listed twice,
            ' so its first position in the walk is the one kept.
            If target Is Nothing OrElse
               _control Is Nothing OrElse
               target.Contains(_control) Then
                Return
            End If

            target.Add(_control)
        End Sub

    End Class

    ''' <summary>
    ''' Groups control entries into a single section node with its own spacing and padding, both
    ''' scaled at build time.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationLayoutSectionEntry
        Private ReadOnly _children As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
        Private ReadOnly _spacing As Single
        Private ReadOnly _padding As Privarex.UI.Layout.DRAVOLIOLayoutInset

        Friend Sub New(
        ByVal children As IEnumerable(Of DRAVOLIOApplicationLayoutControlEntry),
        ByVal spacing As Single,
        ByVal padding As Privarex.UI.Layout.DRAVOLIOLayoutInset)

            If children IsNot Nothing Then
                _children.AddRange(children)
            End If

            ' Spacing is sanitized once here. Padding is stored as given and scaled by the profile
            ' in BuildNode.
            _spacing = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(spacing)
            _padding = padding
        End Sub

        Friend Function BuildNode(Optional ByVal sizeProfile As Privarex.UI.Layout.DRAVOLIOSizeProfile = Nothing) As Privarex.UI.Layout.DRAVOLIOLayoutNode
            Dim profile As Privarex.UI.Layout.DRAVOLIOSizeProfile =
                Privarex.UI.Layout.DRAVOLIOSizeProfile.Normalize(sizeProfile)

            Dim nodes As New List(Of Privarex.UI.Layout.DRAVOLIOLayoutNode)()

            ' Unlike BuildPaneNode, this loop does not filter out Nothing, so a menu-bar entry
            ' contributes Nothing to the list passed to Section.
            For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
                nodes.Add(child.BuildNode())
            Next

            Return Privarex.UI.Layout.DRAVOLIOLayoutBuilder.Section(
                nodes,
                Privarex.UI.Layout.DRAVOLIOLayoutSpacingResolver.ScaleLength(_spacing, profile),
                Privarex.UI.Layout.DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, profile))
        End Function

        Friend Sub CollectControls(ByVal target As IList(Of Privarex.UI.Controls.DRAVOLIOControlBase))
            If target Is Nothing Then
                Return
            End If

            For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
                child.CollectControls(target)
            Next
        End Sub

    End Class

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationLayoutRegionsBuilder
        Private ReadOnly _regions As New List(Of DRAVOLIOApplicationLayoutRegionEntry)()

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Region(
        ByVal boundsLogical As SkiaSharp.SKRect,
        ByVal buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) _
        As DRAVOLIOApplicationLayoutRegionsBuilder

            ' The build action is required, and it runs once, immediately inside this call, rather
            ' than during a later layout pass.
            If buildAction Is Nothing Then
                Throw New ArgumentNullException(NameOf(buildAction))
            End If

            Dim sanitizedBounds As SkiaSharp.SKRect =
                SanitizeRegionBounds(boundsLogical)

            ' A degenerate or non-finite rectangle is skipped silently: the build action is not
            ' invoked and no region is recorded.
            If sanitizedBounds.IsEmpty OrElse
           sanitizedBounds.Width <= 0.0F OrElse
           sanitizedBounds.Height <= 0.0F Then
                Return Me
            End If

            Dim page As New DRAVOLIOApplicationLayoutPageBuilder()
            buildAction.Invoke(page)

            _regions.Add(New DRAVOLIOApplicationLayoutRegionEntry(
                sanitizedBounds,
                page))

            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Region(
        ByVal x As Single,
        ByVal y As Single,
        ByVal width As Single,
        ByVal height As Single,
        ByVal buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) _
        As DRAVOLIOApplicationLayoutRegionsBuilder

            ' Converts a width and height into right and bottom edges. A negative size, such as x
            ' 100 with width -40, gives left 100 and right 60, and SanitizeRegionBounds swaps that
            ' into 60 to 100.
            Return Region(
            New SkiaSharp.SKRect(
                x,
                y,
                x + width,
                y + height),
            buildAction)
        End Function

        ''' <summary>
        ''' Exposes the backing list itself behind a read-only interface, so it reflects regions
        ''' added later.
        ''' </summary>
        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOApplicationLayoutRegionEntry)
            Get
                Return _regions
            End Get
        End Property

        Friend Sub CollectControls(ByVal target As IList(Of Privarex.UI.Controls.DRAVOLIOControlBase))
            If target Is Nothing Then
                Return
            End If

            For Each entry As DRAVOLIOApplicationLayoutRegionEntry In _regions
                If entry IsNot Nothing Then
                    entry.CollectControls(target)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns Empty for an empty rectangle or for any NaN or infinite edge. Otherwise it
        ''' orders the edges and rejects a rectangle with zero width or height.
        ''' </summary>
        Private Shared Function SanitizeRegionBounds(
        ByVal bounds As SkiaSharp.SKRect) As SkiaSharp.SKRect

            If bounds.IsEmpty Then
                Return SkiaSharp.SKRect.Empty
            End If

            If Single.IsNaN(bounds.Left) OrElse
               Single.IsNaN(bounds.Top) OrElse
               Single.IsNaN(bounds.Right) OrElse
               Single.IsNaN(bounds.Bottom) Then
                Return SkiaSharp.SKRect.Empty
            End If

            If Single.IsInfinity(bounds.Left) OrElse
               Single.IsInfinity(bounds.Top) OrElse
               Single.IsInfinity(bounds.Right) OrElse
               Single.IsInfinity(bounds.Bottom) Then
                Return SkiaSharp.SKRect.Empty
            End If

            ' Orders the edges so inverted input still describes the same area. For example, top
            ' 80 and bottom 20 become top 20 and bottom 80.
            Dim left As Single = Math.Min(bounds.Left, bounds.Right)
            Dim top As Single = Math.Min(bounds.Top, bounds.Bottom)
            Dim right As Single = Math.Max(bounds.Left, bounds.Right)
            Dim bottom As Single = Math.Max(bounds.Top, bounds.Bottom)

            ' A collapsed edge pair, such as left and right both 50, yields Empty, which Region
            ' then skips.
            If right <= left OrElse bottom <= top Then
                Return SkiaSharp.SKRect.Empty
            End If

            Return New SkiaSharp.SKRect(left, top, right, bottom)
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOApplicationLayoutRegionEntry
        Friend ReadOnly Property BoundsLogical As SkiaSharp.SKRect

        Private ReadOnly _page As DRAVOLIOApplicationLayoutPageBuilder

        Friend Sub New(ByVal regionBounds As SkiaSharp.SKRect,
        ByVal page As DRAVOLIOApplicationLayoutPageBuilder)
            BoundsLogical = regionBounds
            ' A Nothing page is replaced with an empty builder, so BuildNode and CollectControls
            ' can call _page without a check.
            _page = If(page, New DRAVOLIOApplicationLayoutPageBuilder())
        End Sub

        Friend ReadOnly Property IsVerticalScrollEnabled As Boolean
            Get
                Return _page IsNot Nothing AndAlso _page.IsVerticalScrollEnabledInternal
            End Get
        End Property

        Friend ReadOnly Property VerticalScrollKey As String
            Get
                ' Supplies a fixed workspace key whenever the entry has no page; otherwise the
                ' page's own key is used.
                Return If(_page Is Nothing,
                      "DRAVOLIOApplicationWindow.Pages.Workspace",
                      _page.VerticalScrollKeyInternal)
            End Get
        End Property

        Friend Function BuildNode(Optional ByVal sizeProfile As Privarex.UI.Layout.DRAVOLIOSizeProfile = Nothing) As Privarex.UI.Layout.DRAVOLIOLayoutNode
            Return _page.BuildNode(sizeProfile)
        End Function

        Friend Sub CollectControls(ByVal target As IList(Of Privarex.UI.Controls.DRAVOLIOControlBase))
            If target Is Nothing Then
                Return
            End If

            _page.CollectControls(target)
        End Sub

    End Class
End Namespace
