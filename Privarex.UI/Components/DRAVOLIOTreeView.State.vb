' Maintains the root node list and keeps selection, interaction, the flattened projection and the
' row cache consistent as nodes change. Each structural change bumps the projection revision,
' normalizes selection and interaction against the current roots, stops selection motion, drops
' cached rows and then repaints. Visual-only changes just drop the row cache.
Imports System
Imports System.Collections.Generic
Imports SkiaSharp

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOTreeView

        ''' <summary>
        ''' Moves a node into this tree's roots. It is first detached from its parent or from
        ''' another tree's roots, then skipped if already present, so each root appears once.
        ''' </summary>
        Friend Sub AddRootInternal(node As DRAVOLIOTreeNode)
            If node Is Nothing Then Return

            If node.Parent IsNot Nothing Then
                node.Parent.RemoveChild(node)
            ElseIf node.OwnerTree IsNot Nothing AndAlso Not ReferenceEquals(node.OwnerTree, Me) Then
                node.OwnerTree.RemoveRootInternal(node)
            End If

            If _nodes.Contains(node) Then Return

            _nodes.Add(node)
            node.AttachTreeOwner(Me)
            IncrementTreeProjectionRevision()

            NormalizeTreeStateAfterNodesChanged()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Returns whether the node was a root. Only then is its owner cleared and selection
        ''' normalized, raising SelectedNodeChanged if the selection changed as a result.
        ''' </summary>
        Friend Function RemoveRootInternal(node As DRAVOLIOTreeNode) As Boolean
            If node Is Nothing Then Return False

            Dim removed = _nodes.Remove(node)
            If removed Then
                node.AttachTreeOwner(Nothing)
                IncrementTreeProjectionRevision()
                NormalizeTreeStateAfterNodesChanged(raiseSelectionChanged:=True)
                ResetClickMemory()
                InvalidateVisual()
            End If

            Return removed
        End Function

        ''' <summary>
        ''' SelectedNodeChanged is raised only if a node had been selected, and only after the tree
        ''' is fully reset and a repaint is requested.
        ''' </summary>
        Friend Sub ClearNodesInternal()
            Dim hadSelection As Boolean = _selection.SelectedNode IsNot Nothing

            For Each node In _nodes
                If node IsNot Nothing Then node.AttachTreeOwner(Nothing)
            Next

            _nodes.Clear()
            StopSelectionMotion()
            IncrementTreeProjectionRevision()
            _flattened.Clear()
            _lastRows.Clear()
            _selection.Clear()
            _interaction.ClearAll()
            ResetClickMemory()
            CancelScrollInteraction()

            InvalidateVisual()

            If hadSelection Then
                RaiseEvent SelectedNodeChanged(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Ignored for nodes not reachable from the roots. Only the row cache is cleared, so text
        ''' or icon changes are rebuilt at the next render while the projection is kept.
        ''' </summary>
        Friend Sub NotifyNodeVisualChanged(node As DRAVOLIOTreeNode)
            If node Is Nothing OrElse Not ContainsNodeInTree(node) Then Return

            _lastRows.Clear()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A structure change may remove the selected node, so the selection event is raised when
        ''' normalization replaces the selection.
        ''' </summary>
        Friend Sub NotifyNodeStructureChanged(node As DRAVOLIOTreeNode)
            If node Is Nothing OrElse Not ContainsNodeInTree(node) Then Return

            IncrementTreeProjectionRevision()
            NormalizeTreeStateAfterNodesChanged(raiseSelectionChanged:=True)
            ResetClickMemory()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Unlike structure changes, this does not raise SelectedNodeChanged even if normalization
        ''' alters the selection, but it always raises NodeExpandedChanged.
        ''' </summary>
        Friend Sub NotifyNodeExpansionChanged(node As DRAVOLIOTreeNode)
            If node Is Nothing OrElse Not ContainsNodeInTree(node) Then Return

            IncrementTreeProjectionRevision()
            NormalizeTreeStateAfterNodesChanged()
            ResetClickMemory()
            RaiseEvent NodeExpandedChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Normalization is delegated to the selection and interaction state. The selection is
        ''' compared by reference to decide whether to raise the event.
        ''' </summary>
        Private Sub NormalizeTreeStateAfterNodesChanged(Optional raiseSelectionChanged As Boolean = False)
            Dim previousSelected = _selection.SelectedNode
            _selection.NormalizeAfterNodesChanged(_nodes)
            _interaction.NormalizeAfterNodesChanged(_nodes)
            StopSelectionMotion()
            _flattened.Clear()
            _lastRows.Clear()

            If raiseSelectionChanged AndAlso Not ReferenceEquals(previousSelected, _selection.SelectedNode) Then
                RaiseEvent SelectedNodeChanged(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Searches recursively from every root, so cost grows with tree size. Every node
        ''' notification and the SelectedNode setter use it.
        ''' </summary>
        Private Function ContainsNodeInTree(node As DRAVOLIOTreeNode) As Boolean
            If node Is Nothing Then Return False

            For Each root In _nodes
                If ContainsNodeRecursive(root, node) Then Return True
            Next

            Return False
        End Function

        Private Shared Function ContainsNodeRecursive(current As DRAVOLIOTreeNode, target As DRAVOLIOTreeNode) As Boolean
            If current Is Nothing OrElse target Is Nothing Then Return False
            If ReferenceEquals(current, target) Then Return True

            For Each child In current.Children
                If ContainsNodeRecursive(child, target) Then Return True
            Next

            Return False
        End Function

    End Class

End Namespace
