' Turns one flattened tree row into the rectangles used for drawing and pointer hit testing, and
' finds which row a pixel point falls in. BuildRowHitInfo takes a visible entry from the layout
' engine and the row metrics. From left to right it lays out an inset body, an expander box
' indented by depth, an optional icon and the text area, all scaled by the DPI factor. HitTestRow
' then searches a list of those results using only the body rectangle.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.General
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOTreeHitTestService

    Private Sub New()
    End Sub

    Friend Structure TreeRowHitInfo
        Friend Index As Integer
        Friend Node As DRAVOLIOTreeNode
        Friend Depth As Integer
        Friend IconRect As SKRect
        Friend BodyRect As SKRect
        Friend ExpanderRect As SKRect
        Friend TextRect As SKRect
        Friend HasExpander As Boolean
    End Structure

    ''' <summary>
    ''' With metrics body left at 0 and a DPI factor of 1, a depth-2 row gets body left 3, expander
    ''' from 43 to 59, and icon or text starting at 65. HasExpander follows HasChildren, so the
    ''' expander box is computed for every row but only matters for parents.
    ''' </summary>
    Friend Shared Function BuildRowHitInfo(ByVal entry As DRAVOLIOTreeLayoutEngine.VisibleNodeEntry, ByVal index As Integer, ByVal metrics As ListRowLayout.RowMetrics, ByVal dpi As Single, ByVal showNodeIcons As Boolean, ByVal nodeIconSizeDip As Single, ByVal iconSizeMode As DRAVOLIOListTreeIconSizeMode) As TreeRowHitInfo
        Dim d As Single = PixelSnap.SafeDpi(dpi)
        Dim bodyInset As Single = 3.0F * d
        Dim rightInset As Single = 1.5F * d
        Dim bodyRect As New SKRect(metrics.BodyRect.Left + bodyInset, metrics.BodyRect.Top, metrics.BodyRect.Right - rightInset, metrics.BodyRect.Bottom)
        ' Keeps the body at least one pixel wide when the row is narrower than the two insets, so
        ' the later rectangles stay ordered.
        If bodyRect.Right < bodyRect.Left + 1.0F Then
            bodyRect.Right = bodyRect.Left + 1.0F
        End If

        Dim leftPad As Single = 8.0F * d
        Dim expanderLeft As Single = bodyRect.Left + leftPad + (entry.Depth * 16.0F * d)
        Dim expanderSize As Single = 16.0F * d
        Dim expanderRect As New SKRect(expanderLeft, bodyRect.MidY - (expanderSize * 0.5F), expanderLeft + expanderSize, bodyRect.MidY + (expanderSize * 0.5F))

        Dim textLeft As Single = expanderRect.Right + (6.0F * d)
        ' Stays empty when icons are hidden, so the text then begins right after the expander gap.
        Dim iconRect As SKRect = SKRect.Empty
        If showNodeIcons Then
            Dim iconSize As Single = CollectionTokens.ClampIconSizeDip(nodeIconSizeDip, iconSizeMode) * d
            iconRect = New SKRect(textLeft, bodyRect.MidY - (iconSize * 0.5F), textLeft + iconSize, bodyRect.MidY + (iconSize * 0.5F))
            textLeft = iconRect.Right + (6.0F * d)
        End If

        Dim textRight As Single = bodyRect.Right - (8.0F * d)
        ' Math.Max stops the text rectangle from inverting when deep indentation pushes textLeft
        ' past the right padding; the rectangle then has zero width.
        Dim textRect As New SKRect(textLeft, bodyRect.Top, Math.Max(textLeft, textRight), bodyRect.Bottom)
        Return New TreeRowHitInfo() With {
            .Index = index,
            .Node = entry.Node,
            .Depth = entry.Depth,
            .BodyRect = bodyRect,
            .ExpanderRect = expanderRect,
            .IconRect = iconRect,
            .TextRect = textRect,
            .HasExpander = entry.Node.HasChildren
        }
    End Function

    ''' <summary>
    ''' Returns the first row whose body holds the point, or Nothing for a null or empty list or a
    ''' miss; expander and text rectangles are not tested here, so callers decide which part was
    ''' hit.
    ''' </summary>
    Friend Shared Function HitTestRow(ByVal rows As IReadOnlyList(Of TreeRowHitInfo), ByVal ptPx As SKPoint) As TreeRowHitInfo?
        If rows Is Nothing OrElse rows.Count = 0 Then
            Return Nothing
        End If

        For Each row As TreeRowHitInfo In rows
            If row.BodyRect.Contains(ptPx.X, ptPx.Y) Then
                Return row
            End If
        Next

        Return Nothing
    End Function

End Class
End Namespace
