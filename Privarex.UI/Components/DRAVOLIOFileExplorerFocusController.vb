' Tracks which of three explorer areas (command bar, tree or list) is the active keyboard area,
' and moves focus between them. The owner forwards its own focus gain and loss, its key presses
' and its child focus notifications here. All state lives in one field, which collapses to None
' whenever the owner lacks keyboard focus. Focus moves go through the requestFocus callback, and
' each change of the active area asks for a repaint through the invalidate callback, whose
' exceptions are swallowed.
Option Strict Off
Option Explicit On

Imports System
Imports System.Windows.Forms
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics

Namespace Components
Friend NotInheritable Class DRAVOLIOFileExplorerFocusController

    ''' <summary>
    ''' None means no area is active. This is the state after the owner loses focus, or when an area
    ''' is requested while the owner has no keyboard focus.
    ''' </summary>
    Private Enum ExplorerActiveArea
        None = 0
        CommandBar = 1
        Tree = 2
        List = 3
    End Enum

    Private ReadOnly _commandBar As DRAVOLIOFileExplorerNavigationBar
    Private ReadOnly _tree As DRAVOLIOTreeView
    Private ReadOnly _list As DRAVOLIOListView
    Private ReadOnly _hasKeyboardFocus As Func(Of Boolean)
    Private ReadOnly _requestFocus As Action(Of DRAVOLIOControlBase)
    Private ReadOnly _invalidate As Action

    Private _activeArea As ExplorerActiveArea = ExplorerActiveArea.None

    ''' <summary>
    ''' Every argument except invalidate is required. A missing invalidate becomes a no-op, so
    ''' RequestInvalidate can always call it.
    ''' </summary>
    Friend Sub New(ByVal commandBar As DRAVOLIOFileExplorerNavigationBar,
                   ByVal tree As DRAVOLIOTreeView,
                   ByVal list As DRAVOLIOListView,
                   ByVal hasKeyboardFocus As Func(Of Boolean),
                   ByVal requestFocus As Action(Of DRAVOLIOControlBase),
                   ByVal invalidate As Action)
        If commandBar Is Nothing Then
            Throw New ArgumentNullException(NameOf(commandBar))
        End If
        If tree Is Nothing Then
            Throw New ArgumentNullException(NameOf(tree))
        End If
        If list Is Nothing Then
            Throw New ArgumentNullException(NameOf(list))
        End If
        If hasKeyboardFocus Is Nothing Then
            Throw New ArgumentNullException(NameOf(hasKeyboardFocus))
        End If
        If requestFocus Is Nothing Then
            Throw New ArgumentNullException(NameOf(requestFocus))
        End If

        _commandBar = commandBar
        _tree = tree
        _list = list
        _hasKeyboardFocus = hasKeyboardFocus
        _requestFocus = requestFocus
        _invalidate = If(invalidate, New Action(Sub()
                                                End Sub))
    End Sub

    ''' <summary>
    ''' Makes the list the active area without moving focus. If the owner lacks keyboard focus, the
    ''' area becomes None instead.
    ''' </summary>
    Friend Sub Reset()
        SetActiveArea(ExplorerActiveArea.List, False)
    End Sub

    ''' <summary>
    ''' Picks the list only when no area is active, so an area chosen earlier, for example by a
    ''' child notification, is kept.
    ''' </summary>
    Friend Sub OnOwnerGotKeyboardFocus()
        If _activeArea = ExplorerActiveArea.None Then
            SetActiveArea(ExplorerActiveArea.List, True)
        End If
    End Sub

    ''' <summary>
    ''' Clears the area without a repaint request, so the next focus gain falls back to the list.
    ''' </summary>
    Friend Sub OnOwnerLostKeyboardFocus()
        _activeArea = ExplorerActiveArea.None
    End Sub

    ''' <summary>
    ''' Tab cycles between tree and list only, while F6 also passes through the command bar. The
    ''' result tells the caller whether the key was consumed; it is False for other keys and when
    ''' the owner lacks focus.
    ''' </summary>
    Friend Function HandleKeyDown(ByVal keyCode As Keys) As Boolean
        Select Case keyCode
            Case Keys.Tab
                Return CycleActiveArea(False)

            Case Keys.F6
                Return CycleActiveArea(True)

            Case Else
                Return False
        End Select
    End Function

    Friend Sub NotifyCommandBarGotFocus()
        SetActiveAreaFromChild(ExplorerActiveArea.CommandBar)
    End Sub

    Friend Sub NotifyTreeGotFocus()
        SetActiveAreaFromChild(ExplorerActiveArea.Tree)
    End Sub

    Friend Sub NotifyListGotFocus()
        SetActiveAreaFromChild(ExplorerActiveArea.List)
    End Sub

    ''' <summary>
    ''' Records the area a child reports without calling FocusArea, since that child already has
    ''' focus. Repeated reports of the same area do not repaint.
    ''' </summary>
    Private Sub SetActiveAreaFromChild(ByVal area As ExplorerActiveArea)
        If _activeArea = area Then
            Return
        End If

        _activeArea = area
        RequestInvalidate()
    End Sub

    ''' <summary>
    ''' When the area is unchanged but moveFocus is set, focus is still requested again without a
    ''' repaint, so a child that lost focus can regain it.
    ''' </summary>
    Private Sub SetActiveArea(ByVal area As ExplorerActiveArea,
                              ByVal moveFocus As Boolean)
        If area <> ExplorerActiveArea.None AndAlso Not _hasKeyboardFocus() Then
            area = ExplorerActiveArea.None
        End If

        If _activeArea = area Then
            If moveFocus Then
                FocusArea(area)
            End If
            Return
        End If

        _activeArea = area

        If moveFocus Then
            FocusArea(area)
        End If

        RequestInvalidate()
    End Sub

    Private Sub FocusArea(ByVal area As ExplorerActiveArea)
        Select Case area
            Case ExplorerActiveArea.CommandBar
                _requestFocus(_commandBar)

            Case ExplorerActiveArea.Tree
                _requestFocus(_tree)

            Case ExplorerActiveArea.List
                _requestFocus(_list)
        End Select
    End Sub

    ''' <summary>
    ''' Trace with F6 starting at the list: list goes to command bar, then to tree, then back to
    ''' list. With Tab the list goes to tree, the tree goes back to list, and the command bar also
    ''' goes to tree. From None, either key starts at the list.
    ''' </summary>
    Private Function CycleActiveArea(ByVal includeCommandBar As Boolean) As Boolean
        If Not _hasKeyboardFocus() Then
            Return False
        End If

        Select Case _activeArea
            Case ExplorerActiveArea.CommandBar
                SetActiveArea(ExplorerActiveArea.Tree, True)

            Case ExplorerActiveArea.Tree
                SetActiveArea(ExplorerActiveArea.List, True)

            Case ExplorerActiveArea.List
                If includeCommandBar Then
                    SetActiveArea(ExplorerActiveArea.CommandBar, True)
                Else
                    SetActiveArea(ExplorerActiveArea.Tree, True)
                End If

            Case Else
                SetActiveArea(ExplorerActiveArea.List, True)
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Repaint failures go to the silencer, so a failing redraw does not break focus handling.
    ''' </summary>
    Private Sub RequestInvalidate()
        Try
            _invalidate()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
        End Try
    End Sub

End Class
End Namespace
