' Holds the single selected tree node by reference. SetSingle and Clear return True only when the
' selection actually changed. After the node set changes, NormalizeAfterNodesChanged drops a
' selection that is no longer reachable from the roots.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace Components
Friend NotInheritable Class DRAVOLIOTreeSelectionState

    Public Sub New()
    End Sub

    Private _selectedNode As DRAVOLIOTreeNode = Nothing

    Friend ReadOnly Property SelectedNode() As DRAVOLIOTreeNode
        Get
            Return _selectedNode
        End Get
    End Property

    ''' <summary>
    ''' Nothing is never reported as selected, even when no node is selected.
    ''' </summary>
    Friend Function IsSelected(ByVal node As DRAVOLIOTreeNode) As Boolean
        Return node IsNot Nothing AndAlso ReferenceEquals(_selectedNode, node)
    End Function

    ''' <summary>
    ''' Passing Nothing clears the selection and returns True if a node was selected.
    ''' </summary>
    Friend Function SetSingle(ByVal node As DRAVOLIOTreeNode) As Boolean
        If ReferenceEquals(_selectedNode, node) Then
            Return False
        End If

        _selectedNode = node
        Return True
    End Function

    Friend Function Clear() As Boolean
        If _selectedNode Is Nothing Then
            Return False
        End If

        _selectedNode = Nothing
        Return True
    End Function

    ''' <summary>
    ''' A Nothing root list clears any selection, because the search then finds nothing.
    ''' </summary>
    Friend Sub NormalizeAfterNodesChanged(ByVal rootNodes As IReadOnlyList(Of DRAVOLIOTreeNode))
        If _selectedNode Is Nothing OrElse ContainsNode(rootNodes, _selectedNode) Then
            Return
        End If

        _selectedNode = Nothing
    End Sub

    Private Shared Function ContainsNode(ByVal nodes As IReadOnlyList(Of DRAVOLIOTreeNode), ByVal target As DRAVOLIOTreeNode) As Boolean
        If nodes Is Nothing OrElse target Is Nothing Then
            Return False
        End If

        For Each node As DRAVOLIOTreeNode In nodes
            If ContainsNodeRecursive(node, target) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Searches every child by reference regardless of expansion, so a selected node inside a
    ''' collapsed parent is kept.
    ''' </summary>
    Private Shared Function ContainsNodeRecursive(ByVal node As DRAVOLIOTreeNode, ByVal target As DRAVOLIOTreeNode) As Boolean
        If node Is Nothing OrElse target Is Nothing Then
            Return False
        End If

        If ReferenceEquals(node, target) Then
            Return True
        End If

        For Each child As DRAVOLIOTreeNode In node.Children
            If ContainsNodeRecursive(child, target) Then
                Return True
            End If
        Next

        Return False
    End Function

End Class
End Namespace
