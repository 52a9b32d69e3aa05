' Maps a key press to a new selection or an expand or collapse, using the flattened list of
' visible rows from the layout engine for ordering. It returns a result with the action and the
' node to select, and the caller applies the selection. Only Left and Right change node state
' directly, through SetExpandedFromOwner.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Privarex.UI.Components.ListPopup

Namespace Components
Friend NotInheritable Class DRAVOLIOTreeKeyboardNavigator

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The result starts as no action with the current selection, so any key that falls through
    ''' leaves both unchanged.
    ''' </summary>
    Friend Shared Function HandleKeyFromFlattened(ByVal visible As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry), ByVal currentSelectedNode As DRAVOLIOTreeNode, ByVal keyCode As Keys) As DRAVOLIOTreeKeyboardResult
        Dim result As New DRAVOLIOTreeKeyboardResult With {
            .Action = DRAVOLIOTreeKeyboardAction.None,
            .SelectedNode = currentSelectedNode
        }

        If visible Is Nothing OrElse visible.Count = 0 Then
            Return result
        End If

        ' A selection that is not in the visible list is treated as the first row, whether it is
        ' Nothing or sits inside a collapsed parent. Down then selects row 1 rather than row 0.
        Dim index As Integer = IndexOfNode(visible, currentSelectedNode)
        If index < 0 Then
            index = 0
        End If

        Select Case keyCode
            Case Keys.Up
                ' Clamped at the top: Up on row 0 reselects row 0 but still reports
                ' SelectionChanged; Down clamps the same way at the last row.
                index = Math.Max(0, index - 1)
                result.SelectedNode = visible(index).Node
                result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                Return result

            Case Keys.Down
                index = Math.Min(visible.Count - 1, index + 1)
                result.SelectedNode = visible(index).Node
                result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                Return result

            Case Keys.Left
                If currentSelectedNode Is Nothing Then
                    result.SelectedNode = visible(0).Node
                    result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                    Return result
                End If

                ' Left first collapses an expanded parent. If that is not possible, or
                ' SetExpandedFromOwner reports no change, it moves to the parent. A collapsed root
                ' gets no action.
                If currentSelectedNode.HasChildren AndAlso currentSelectedNode.IsExpanded AndAlso currentSelectedNode.SetExpandedFromOwner(False) Then
                    result.Action = DRAVOLIOTreeKeyboardAction.ExpansionChanged
                    Return result
                End If

                If currentSelectedNode.Parent IsNot Nothing Then
                    result.SelectedNode = currentSelectedNode.Parent
                    result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                    Return result
                End If
                Exit Select

            Case Keys.Right
                If currentSelectedNode Is Nothing Then
                    result.SelectedNode = visible(0).Node
                    result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                    Return result
                End If

                ' Right expands a collapsed parent first; once the parent is open, the next press
                ' moves to its first child. Nodes without children get no action.
                If currentSelectedNode.HasChildren Then
                    If currentSelectedNode.IsExpanded = False AndAlso currentSelectedNode.SetExpandedFromOwner(True) Then
                        result.Action = DRAVOLIOTreeKeyboardAction.ExpansionChanged
                        Return result
                    End If

                    If currentSelectedNode.Children.Count > 0 Then
                        result.SelectedNode = currentSelectedNode.Children(0)
                        result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                        Return result
                    End If
                End If
                Exit Select

            Case Keys.Home
                result.SelectedNode = visible(0).Node
                result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                Return result

            Case Keys.End
                result.SelectedNode = visible(visible.Count - 1).Node
                result.Action = DRAVOLIOTreeKeyboardAction.SelectionChanged
                Return result

            ' Enter reports activation of the current node without changing the selection; with no
            ' selection it does nothing.
            Case Keys.Enter
                If currentSelectedNode IsNot Nothing Then
                    result.Action = DRAVOLIOTreeKeyboardAction.Activated
                    Return result
                End If
                Exit Select

            ' Space, PageUp and PageDown return the unchanged result with no action.
            Case Keys.Space
                Return result

            Case Keys.PageUp
                Exit Select

            Case Keys.PageDown
                Exit Select
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Linear search by reference; returns -1 for Nothing or when the node is not among the visible
    ''' rows.
    ''' </summary>
    Private Shared Function IndexOfNode(ByVal items As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry), ByVal node As DRAVOLIOTreeNode) As Integer
        If items Is Nothing OrElse node Is Nothing Then
            Return -1
        End If

        For i As Integer = 0 To items.Count - 1
            If ReferenceEquals(items(i).Node, node) Then
                Return i
            End If
        Next

        Return -1
    End Function

End Class
End Namespace
