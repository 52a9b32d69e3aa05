' Holds one context-menu region in logical units together with the callback that fills the menu,
' and tests points against that region. Its key is fixed at construction, with null stored as an
' empty string. WithRegion and WithMenu change the instance in place and return it for chaining.
Imports SkiaSharp
Imports Privarex.UI.Components.DropDownMenu

Namespace Components.ContextMenu
    ''' <summary>
    ''' Pure context-menu scope model consumed by <see cref="DRAVOLIOContextMenuCoordinator"/>.
    ''' A scope defines the logical-space region where a right-click should resolve a context menu.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOContextMenuScope

        Friend Sub New(key As String,
                       regionLogical As SKRect,
                       buildMenu As Action(Of DRAVOLIODropDownMenuBuilder))
            Me.Key = If(key, String.Empty)
            Me.RegionLogical = regionLogical
            Me.BuildMenu = buildMenu
        End Sub

        Friend ReadOnly Property Key As String

        Friend Property RegionLogical As SKRect

        Friend Property BuildMenu As Action(Of DRAVOLIODropDownMenuBuilder)

        ''' <summary>
        ''' The point must already be in logical units; regions 1 unit or narrower in either
        ''' direction never match, so a 200×1 strip rejects every point, and SKRect.Contains
        ''' includes the left and top edges but not the right and bottom ones.
        ''' </summary>
        Friend Function Contains(clientPt As SKPoint) As Boolean
            If RegionLogical.IsEmpty Then Return False
            If RegionLogical.Width <= 1.0F OrElse RegionLogical.Height <= 1.0F Then Return False
            Return RegionLogical.Contains(clientPt.X, clientPt.Y)
        End Function

        Friend Shared Function Create(key As String,
                                      regionLogical As SKRect,
                                      buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOContextMenuScope
            Return New DRAVOLIOContextMenuScope(key, regionLogical, buildMenu)
        End Function

        ''' <summary>
        ''' Mutates this instance; a copy the collection already holds is a separate object and
        ''' keeps its old region.
        ''' </summary>
        Friend Function WithRegion(regionLogical As SKRect) As DRAVOLIOContextMenuScope
            Me.RegionLogical = regionLogical
            Return Me
        End Function

        Friend Function WithMenu(buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOContextMenuScope
            Me.BuildMenu = buildMenu
            Return Me
        End Function

    End Class

End Namespace
