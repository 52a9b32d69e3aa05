' Flattens the node tree into visible rows in display order, depth-first with each node before its
' children, and records each node's depth for indentation.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace Components
Friend NotInheritable Class DRAVOLIOTreeLayoutEngine

    Public Sub New()
    End Sub

    Friend Structure VisibleNodeEntry
        Friend Node As DRAVOLIOTreeNode
        Friend Depth As Integer
    End Structure

    Friend Function Flatten(ByVal rootNodes As IReadOnlyList(Of DRAVOLIOTreeNode)) As List(Of VisibleNodeEntry)
        Dim result As New List(Of VisibleNodeEntry)()
        If rootNodes Is Nothing Then
            Return result
        End If

        For Each node As DRAVOLIOTreeNode In rootNodes
            AppendVisible(result, node, 0)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Children are visited only when the node is expanded and has children, so a collapsed subtree
    ''' contributes just its own row. Nothing nodes are skipped together with anything below them.
    ''' </summary>
    Private Sub AppendVisible(ByVal result As List(Of VisibleNodeEntry), ByVal node As DRAVOLIOTreeNode, ByVal depth As Integer)
        If result Is Nothing OrElse node Is Nothing Then
            Return
        End If

        result.Add(New VisibleNodeEntry With {
            .Node = node,
            .Depth = depth
        })

        If node.IsExpanded AndAlso node.HasChildren Then
            For Each child As DRAVOLIOTreeNode In node.Children
                AppendVisible(result, child, depth + 1)
            Next
        End If
    End Sub

End Class
End Namespace
