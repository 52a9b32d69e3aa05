Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Components.DropDownMenu

    ''' <summary>
    ''' Mutable state of one open cascading menu: model and anchor, the hovered and opened row per
    ''' level, the per-frame layout (panel rects, rows, content heights), per-level scroll offsets
    ''' and the row highlight animation.
    ''' </summary>
    Friend NotInheritable Class DropDownMenuState

        Private ReadOnly _scrollOffsetsPx As New List(Of Single)()

        Friend Property Model As DRAVOLIODropDownMenuModel
        Friend Property AnchorRectPx As SKRect = SKRect.Empty
        Friend Property IsOpen As Boolean
        Friend Property Enabled As Boolean = True

        ''' <summary>
        ''' One row index per level, -1 for none.
        ''' </summary>
        Friend ReadOnly Property HoverPath As New List(Of Integer)()
        Friend ReadOnly Property OpenPath As New List(Of Integer)()

        Friend ReadOnly Property PanelRects As New List(Of SKRect)()
        Friend ReadOnly Property LevelRows As New List(Of List(Of DRAVOLIODropDownMenuNode))()
        Friend ReadOnly Property LevelContentHeightsPx As New List(Of Single)()

        Friend Property HasContentMotion As Boolean
        Friend Property ContentMotionLevel As Integer = -1
        Friend Property ContentMotionRowIndex As Integer = -1
        Friend Property ContentMotionProgress As Single = 1.0F

        ''' <summary>
        ''' The rows a panel shows for a node: its children, or none for a missing node.
        ''' </summary>
        Friend Function GetRowsForNode(node As DRAVOLIODropDownMenuNode) As List(Of DRAVOLIODropDownMenuNode)
            If node Is Nothing Then Return New List(Of DRAVOLIODropDownMenuNode)()
            Return New List(Of DRAVOLIODropDownMenuNode)(node.Children)
        End Function

        Friend Sub EnsureScrollLevel(level As Integer)
            While _scrollOffsetsPx.Count <= level
                _scrollOffsetsPx.Add(0.0F)
            End While
        End Sub

        Friend Function GetScrollOffsetPx(level As Integer) As Single
            If level < 0 OrElse level >= _scrollOffsetsPx.Count Then Return 0.0F
            Return _scrollOffsetsPx(level)
        End Function

        ''' <summary>
        ''' Negative and non-finite offsets are stored as 0.
        ''' </summary>
        Friend Sub SetScrollOffsetPx(level As Integer, offsetPx As Single)
            If level < 0 Then Return
            EnsureScrollLevel(level)
            _scrollOffsetsPx(level) = If(Single.IsNaN(offsetPx) OrElse Single.IsInfinity(offsetPx), 0.0F, Math.Max(0.0F, offsetPx))
        End Sub

        ''' <summary>
        ''' Drops the scroll offsets of levels no longer laid out; the visible ones keep theirs.
        ''' </summary>
        Friend Sub TrimLayoutLevels(levelCount As Integer)
            Dim keep = Math.Max(0, levelCount)
            If _scrollOffsetsPx.Count > keep Then _scrollOffsetsPx.RemoveRange(keep, _scrollOffsetsPx.Count - keep)
        End Sub

        Friend Function HitTestAnyPanel(ptPx As SKPoint) As Boolean
            For Each rect In PanelRects
                If rect.Contains(ptPx.X, ptPx.Y) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Clears hover, open submenus and scrolling, as on a fresh open.
        ''' </summary>
        Friend Sub ResetInteractionState()
            HoverPath.Clear()
            OpenPath.Clear()
            _scrollOffsetsPx.Clear()
        End Sub

    End Class

End Namespace
