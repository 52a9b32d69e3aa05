Option Strict On
Option Explicit On

Namespace Components.DropDownMenu

    ''' <summary>
    ''' A built menu: the root node whose children are the top-level rows.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODropDownMenuModel

        Friend ReadOnly Property Root As DRAVOLIODropDownMenuNode

        Friend Sub New(root As DRAVOLIODropDownMenuNode)
            Me.Root = root
        End Sub

        ''' <summary>
        ''' True when no row could be chosen: no actions and no submenus, only separators or
        ''' nothing.
        ''' </summary>
        Friend ReadOnly Property IsEmpty As Boolean
            Get
                If Root Is Nothing Then Return True
                For Each child In Root.Children
                    If child IsNot Nothing AndAlso child.Kind <> DRAVOLIODropDownMenuNodeKind.Separator Then Return False
                Next
                Return True
            End Get
        End Property

    End Class

End Namespace
