Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace Components
''' <summary>
''' One node of a DRAVOLIOTreeView. Changes made through the public members are reported to the
''' tree that holds the node's root, so the view refreshes itself.
''' </summary>
Public NotInheritable Class DRAVOLIOTreeNode

    Private ReadOnly _children As New List(Of DRAVOLIOTreeNode)()
    Private _text As String
    Private _isExpanded As Boolean
    Private _parent As DRAVOLIOTreeNode
    ''' <summary>
    ''' Set only on root nodes, by the tree that lists them.
    ''' </summary>
    Private _ownerTree As DRAVOLIOTreeView

    Public Sub New(text As String)
        _text = If(text, String.Empty)
    End Sub

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            Dim newText As String = If(value, String.Empty)
            If String.Equals(_text, newText, StringComparison.Ordinal) Then Return
            _text = newText
            OwnerTree?.NotifyNodeVisualChanged(Me)
        End Set
    End Property

    Public Property Tag As Object

    Public ReadOnly Property Parent As DRAVOLIOTreeNode
        Get
            Return _parent
        End Get
    End Property

    Public ReadOnly Property Children As IReadOnlyList(Of DRAVOLIOTreeNode)
        Get
            Return _children
        End Get
    End Property

    Public ReadOnly Property HasChildren As Boolean
        Get
            Return _children.Count > 0
        End Get
    End Property

    Public Property IsExpanded As Boolean
        Get
            Return _isExpanded
        End Get
        Set(value As Boolean)
            If SetExpandedFromOwner(value) Then
                OwnerTree?.NotifyNodeExpansionChanged(Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The tree holding this node's root, or Nothing while the node is detached.
    ''' </summary>
    Friend ReadOnly Property OwnerTree As DRAVOLIOTreeView
        Get
            Dim root As DRAVOLIOTreeNode = Me
            While root._parent IsNot Nothing
                root = root._parent
            End While
            Return root._ownerTree
        End Get
    End Property

    Friend Sub AttachTreeOwner(tree As DRAVOLIOTreeView)
        _ownerTree = tree
    End Sub

    ''' <summary>
    ''' Sets the state without notifying the tree (the tree calls this and refreshes itself).
    ''' Returns True when the state changed.
    ''' </summary>
    Friend Function SetExpandedFromOwner(expanded As Boolean) As Boolean
        If _isExpanded = expanded Then Return False
        _isExpanded = expanded
        Return True
    End Function

    Public Function AddChild(text As String) As DRAVOLIOTreeNode
        Dim node As New DRAVOLIOTreeNode(text)
        AddChild(node)
        Return node
    End Function

    ''' <summary>
    ''' The node is first detached from its parent or tree. Nothing is ignored.
    ''' </summary>
    Public Sub AddChild(node As DRAVOLIOTreeNode)
        If node Is Nothing Then Return

        If node._parent IsNot Nothing Then
            node._parent.RemoveChild(node)
        ElseIf node._ownerTree IsNot Nothing Then
            node._ownerTree.RemoveRootInternal(node)
        End If

        _children.Add(node)
        node._parent = Me
        OwnerTree?.NotifyNodeStructureChanged(Me)
    End Sub

    Public Function RemoveChild(node As DRAVOLIOTreeNode) As Boolean
        If node Is Nothing OrElse Not _children.Remove(node) Then Return False

        node._parent = Nothing
        OwnerTree?.NotifyNodeStructureChanged(Me)
        Return True
    End Function

    Public Sub ClearChildren()
        If _children.Count = 0 Then Return

        For Each child As DRAVOLIOTreeNode In _children
            child._parent = Nothing
        Next
        _children.Clear()
        OwnerTree?.NotifyNodeStructureChanged(Me)
    End Sub

    Public Overrides Function ToString() As String
        Return _text
    End Function

End Class
End Namespace
