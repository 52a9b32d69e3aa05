' Keeps a back/forward navigation history in two stacks. RecordNavigation pushes the item being
' left onto the back stack and drops the forward stack. TryMoveBack and TryMoveForward each save
' the current item on the opposite stack and pop the target from their own stack. A predicate set
' in the constructor decides which items count as empty; empty items are never stored, and a
' predicate that throws marks its item as empty.
Imports Privarex.UI.Diagnostics

Namespace General
Friend NotInheritable Class DRAVOLIONavigationHistory(Of T)

    Private ReadOnly _backStack As New Stack(Of T)()
    Private ReadOnly _forwardStack As New Stack(Of T)()
    Private ReadOnly _isEmpty As Func(Of T, Boolean)

    Friend Sub New(Optional ByVal isEmpty As Func(Of T, Boolean) = Nothing)
        If isEmpty IsNot Nothing Then
            _isEmpty = isEmpty
        Else
            ' With no predicate given, only Nothing counts as empty.
            _isEmpty = Function(value As T) value Is Nothing
        End If
    End Sub

    Friend Sub Clear()
        _backStack.Clear()
        _forwardStack.Clear()
    End Sub

    Friend ReadOnly Property CanGoBack As Boolean
        Get
            Return _backStack.Count > 0
        End Get
    End Property

    Friend ReadOnly Property CanGoForward As Boolean
        Get
            Return _forwardStack.Count > 0
        End Get
    End Property

    Friend Sub RecordNavigation(ByVal previousItem As T)
        If IsEmptyValue(previousItem) Then Return

        _backStack.Push(previousItem)
        ' A new navigation ends the forward branch, so TryMoveForward returns False until a
        ' TryMoveBack refills it.
        _forwardStack.Clear()
    End Sub

    Friend Function TryMoveBack(ByVal currentItem As T, ByRef target As T) As Boolean
        target = Nothing
        If _backStack.Count <= 0 Then Return False

        ' An empty current item is not saved, so moving back from it leaves nothing to return
        ' forward to.
        If Not IsEmptyValue(currentItem) Then
            _forwardStack.Push(currentItem)
        End If

        target = _backStack.Pop()
        ' The popped entry is removed even when the result is False because the target tests as
        ' empty.
        Return Not IsEmptyValue(target)
    End Function

    Friend Function TryMoveForward(ByVal currentItem As T, ByRef target As T) As Boolean
        target = Nothing
        If _forwardStack.Count <= 0 Then Return False

        If Not IsEmptyValue(currentItem) Then
            _backStack.Push(currentItem)
        End If

        target = _forwardStack.Pop()
        Return Not IsEmptyValue(target)
    End Function

    Private Function IsEmptyValue(ByVal value As T) As Boolean
        Try
            Return _isEmpty.Invoke(value)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            ' An item whose predicate throws is treated as empty, so it is neither recorded nor
            ' returned as a target.
            Return True
        End Try
    End Function
End Class
End Namespace
