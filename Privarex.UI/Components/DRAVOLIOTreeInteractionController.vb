' Tracks which tree node is under the pointer and which is pressed, compared by reference. Each
' setter and clear returns True only when the stored node actually changed, so the caller can
' redraw only then. After the node set changes, NormalizeAfterNodesChanged drops any tracked node
' no longer reachable from the roots, so a removed node is not left drawn as hovered or pressed.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace Components
Friend NotInheritable Class DRAVOLIOTreeInteractionController

    Public Sub New()
    End Sub

    Private _hoverNode As DRAVOLIOTreeNode = Nothing
    Private _pressedNode As DRAVOLIOTreeNode = Nothing

    Friend ReadOnly Property HoverNode() As DRAVOLIOTreeNode
        Get
            Return _hoverNode
        End Get
    End Property

    Friend ReadOnly Property PressedNode() As DRAVOLIOTreeNode
        Get
            Return _pressedNode
        End Get
    End Property

    ''' <summary>
    ''' Passing Nothing clears the hover and returns True if one was set; passing the same node
    ''' again returns False.
    ''' </summary>
    Friend Function SetHover(ByVal node As DRAVOLIOTreeNode) As Boolean
        If ReferenceEquals(_hoverNode, node) Then
            Return False
        End If

        _hoverNode = node
        Return True
    End Function

    Friend Function SetPressed(ByVal node As DRAVOLIOTreeNode) As Boolean
        If ReferenceEquals(_pressedNode, node) Then
            Return False
        End If

        _pressedNode = node
        Return True
    End Function

    Friend Function ClearHover() As Boolean
        If _hoverNode Is Nothing Then
            Return False
        End If

        _hoverNode = Nothing
        Return True
    End Function

    Friend Function ClearPressed() As Boolean
        If _pressedNode Is Nothing Then
            Return False
        End If

        _pressedNode = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Clears both in one call and reports True if either was set, so one redraw covers both.
    ''' </summary>
    Friend Function ClearAll() As Boolean
        Dim changed As Boolean = False

        If _hoverNode IsNot Nothing Then
            _hoverNode = Nothing
            changed = True
        End If

        If _pressedNode IsNot Nothing Then
            _pressedNode = Nothing
            changed = True
        End If

        Return changed
    End Function

    ''' <summary>
    ''' Each check walks the whole tree, so cost grows with node count; a Nothing root list clears
    ''' both tracked nodes because ContainsNode then returns False.
    ''' </summary>
    Friend Sub NormalizeAfterNodesChanged(ByVal rootNodes As IReadOnlyList(Of DRAVOLIOTreeNode))
        If _hoverNode IsNot Nothing AndAlso ContainsNode(rootNodes, _hoverNode) = False Then
            _hoverNode = Nothing
        End If

        If _pressedNode IsNot Nothing AndAlso ContainsNode(rootNodes, _pressedNode) = False Then
            _pressedNode = Nothing
        End If
    End Sub

    Private Shared Function ContainsNode(ByVal nodes As IReadOnlyList(Of DRAVOLIOTreeNode), ByVal target As DRAVOLIOTreeNode) As Boolean
        If nodes Is Nothing OrElse target Is Nothing Then
            Return False
        End If

        For Each node As DRAVOLIOTreeNode In nodes
            If ContainsNodeRecursive(node, target) Then
                Return True
            End If
        Next node

        Return False
    End Function

    ''' <summary>
    ''' Depth-first search by reference through Children regardless of expansion, so a node inside a
    ''' collapsed parent still counts as present.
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
        Next child

        Return False
    End Function

End Class
End Namespace
