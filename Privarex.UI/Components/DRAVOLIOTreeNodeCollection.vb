' Exposes the tree view's root nodes as a read-only list while sending every change through the
' owning view. Reads go straight to the list passed in. Add, Remove and Clear call the owner's
' internal methods, so the view, not this wrapper, carries out each change.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections
Imports System.Collections.Generic

Namespace Components
Public NotInheritable Class DRAVOLIOTreeNodeCollection
    Implements IReadOnlyList(Of DRAVOLIOTreeNode)

    ''' <summary>
    ''' The list reference is stored as given, so this wrapper shows whatever the view holds in that
    ''' list.
    ''' </summary>
    Friend Sub New(ByVal owner As DRAVOLIOTreeView, ByVal items As List(Of DRAVOLIOTreeNode))
        _owner = owner
        _items = items
    End Sub

    Private ReadOnly _owner As DRAVOLIOTreeView
    Private ReadOnly _items As List(Of DRAVOLIOTreeNode)

    Default Public ReadOnly Property Item(ByVal index As Integer) As DRAVOLIOTreeNode Implements IReadOnlyList(Of DRAVOLIOTreeNode).Item
        Get
            Return _items(index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements IReadOnlyCollection(Of DRAVOLIOTreeNode).Count
        Get
            Return _items.Count
        End Get
    End Property

    ''' <summary>
    ''' Builds a node from the text, adds it through the owner and returns it so the caller can
    ''' configure it further.
    ''' </summary>
    Public Function Add(ByVal text As String) As DRAVOLIOTreeNode
        Dim node As New DRAVOLIOTreeNode(text)
        Add(node)
        Return node
    End Function

    ''' <summary>
    ''' Nothing is ignored silently; any other node is handed to the owner as a new root.
    ''' </summary>
    Public Sub Add(ByVal node As DRAVOLIOTreeNode)
        If node Is Nothing Then
            Return
        End If

        _owner.AddRootInternal(node)
    End Sub

    ''' <summary>
    ''' Returns False for Nothing without calling the owner; otherwise returns the owner's result.
    ''' </summary>
    Public Function Remove(ByVal node As DRAVOLIOTreeNode) As Boolean
        If node Is Nothing Then
            Return False
        End If

        Return _owner.RemoveRootInternal(node)
    End Function

    Public Sub Clear()
        _owner.ClearNodesInternal()
    End Sub

    ''' <summary>
    ''' Only the root level is searched; nested nodes are not found here.
    ''' </summary>
    Public Function Contains(ByVal node As DRAVOLIOTreeNode) As Boolean
        Return _items.Contains(node)
    End Function

    Public Function IndexOf(ByVal node As DRAVOLIOTreeNode) As Integer
        Return _items.IndexOf(node)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of DRAVOLIOTreeNode) Implements IEnumerable(Of DRAVOLIOTreeNode).GetEnumerator
        Return _items.GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _items.GetEnumerator()
    End Function

End Class
End Namespace
