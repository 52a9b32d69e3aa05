Option Strict On
Option Explicit On

Namespace Layout

    ''' <summary>
    ''' Factory vocabulary for DRAVOLIOLayout trees: one function per node kind.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutBuilder

        Private Sub New()
        End Sub

        ''' <summary>
        ''' One control. Nothing gives Nothing, which containers drop.
        ''' </summary>
        Friend Shared Function Item(control As Controls.DRAVOLIOControlBase, sizeIntent As DRAVOLIOSize, margin As DRAVOLIOLayoutInset, alignment As DRAVOLIOLayoutCrossAlignment) As DRAVOLIOLayoutNode
            If control Is Nothing Then Return Nothing
            Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Control, Nothing, padding:=margin, crossAlignment:=alignment, control:=control, sizeIntent:=sizeIntent)
        End Function

        ''' <summary>
        ''' Children top to bottom, stretched across the width; a positive maxContentWidth limits
        ''' the content column, which is then centred.
        ''' </summary>
        Friend Shared Function Page(children As IEnumerable(Of DRAVOLIOLayoutNode), spacing As Single, padding As DRAVOLIOLayoutInset, maxContentWidth As Single) As DRAVOLIOLayoutNode
            Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Page, children, DRAVOLIOLayoutOrientation.Vertical, spacing, padding, DRAVOLIOLayoutCrossAlignment.Stretch, maxContentWidth:=maxContentWidth)
        End Function

        Friend Shared Function Section(children As IEnumerable(Of DRAVOLIOLayoutNode), spacing As Single, padding As DRAVOLIOLayoutInset) As DRAVOLIOLayoutNode
            Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Section, children, DRAVOLIOLayoutOrientation.Vertical, spacing, padding, DRAVOLIOLayoutCrossAlignment.Stretch)
        End Function

        Friend Shared Function StackHorizontal(children As IEnumerable(Of DRAVOLIOLayoutNode), spacing As Single, padding As DRAVOLIOLayoutInset, crossAlignment As DRAVOLIOLayoutCrossAlignment, groupSizingMode As DRAVOLIOLayoutGroupSizingMode, mainAlignment As DRAVOLIOLayoutMainAlignment) As DRAVOLIOLayoutNode
            Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Stack, children, DRAVOLIOLayoutOrientation.Horizontal, spacing, padding, crossAlignment, mainAlignment, groupSizingMode)
        End Function

        Friend Shared Function StackVertical(children As IEnumerable(Of DRAVOLIOLayoutNode), spacing As Single, padding As DRAVOLIOLayoutInset, crossAlignment As DRAVOLIOLayoutCrossAlignment, groupSizingMode As DRAVOLIOLayoutGroupSizingMode, mainAlignment As DRAVOLIOLayoutMainAlignment) As DRAVOLIOLayoutNode
            Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Stack, children, DRAVOLIOLayoutOrientation.Vertical, spacing, padding, crossAlignment, mainAlignment, groupSizingMode)
        End Function

        ''' <summary>
        ''' Children left to right, wrapping to a new row when the width runs out.
        ''' </summary>
        Friend Shared Function Flow(children As IEnumerable(Of DRAVOLIOLayoutNode), gap As Single, padding As DRAVOLIOLayoutInset, crossAlignment As DRAVOLIOLayoutCrossAlignment, groupSizingMode As DRAVOLIOLayoutGroupSizingMode) As DRAVOLIOLayoutNode
            Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Flow, children, DRAVOLIOLayoutOrientation.Horizontal, gap, padding, crossAlignment, DRAVOLIOLayoutMainAlignment.Start, groupSizingMode)
        End Function

        ''' <summary>
        ''' Children in reading order over a fixed number of equal columns.
        ''' </summary>
        Friend Shared Function Grid(children As IEnumerable(Of DRAVOLIOLayoutNode), columns As Integer, gap As Single, padding As DRAVOLIOLayoutInset, crossAlignment As DRAVOLIOLayoutCrossAlignment, groupSizingMode As DRAVOLIOLayoutGroupSizingMode) As DRAVOLIOLayoutNode
            Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Grid, children, DRAVOLIOLayoutOrientation.Horizontal, gap, padding, crossAlignment, DRAVOLIOLayoutMainAlignment.Start, groupSizingMode, columns:=columns)
        End Function

        ''' <summary>
        ''' Tiles of one size in as many columns as fit, between minColumns and maxColumns (0 for no
        ''' maximum); each row is placed by mainAlignment.
        ''' </summary>
        Friend Shared Function TileGrid(children As IEnumerable(Of DRAVOLIOLayoutNode), minColumns As Integer, maxColumns As Integer, tileWidth As Single, tileHeight As Single, gap As Single, padding As DRAVOLIOLayoutInset, mainAlignment As DRAVOLIOLayoutMainAlignment, groupSizingMode As DRAVOLIOLayoutGroupSizingMode) As DRAVOLIOLayoutNode
            Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.TileGrid, children, DRAVOLIOLayoutOrientation.Horizontal, gap, padding, DRAVOLIOLayoutCrossAlignment.Stretch, mainAlignment, groupSizingMode, columns:=minColumns, maxColumns:=maxColumns, itemWidth:=tileWidth, itemHeight:=tileHeight)
        End Function

        ''' <summary>
        ''' Two panes side by side, the first between minPrimaryWidth and maxPrimaryWidth wide;
        ''' when the width cannot hold both at their minimum they stack vertically.
        ''' </summary>
        Friend Shared Function SplitPane(primary As DRAVOLIOLayoutNode, secondary As DRAVOLIOLayoutNode, gap As Single, padding As DRAVOLIOLayoutInset, minPrimaryWidth As Single, maxPrimaryWidth As Single) As DRAVOLIOLayoutNode
            Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.SplitPane, New DRAVOLIOLayoutNode() {primary, secondary}, DRAVOLIOLayoutOrientation.Horizontal, gap, padding, DRAVOLIOLayoutCrossAlignment.Stretch, minPrimaryLength:=minPrimaryWidth, maxPrimaryLength:=maxPrimaryWidth)
        End Function

    End Class

End Namespace
