' Picks the icon for a tree node: the resolver's answer when it holds an icon, otherwise a
' built-in folder icon for nodes with children and a file icon for the rest, including Nothing.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons

Namespace Components
Friend NotInheritable Class DRAVOLIOTreeIconService

    Private Sub New()
    End Sub

    Friend Shared Function ResolveNodeIcon(ByVal node As DRAVOLIOTreeNode, ByVal resolver As IMASIconResolver, ByVal sizeDip As Single, ByVal dpi As Single) As DRAVOLIOIconResult
        If node Is Nothing Then
            Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)
        End If

        Dim icon As DRAVOLIOIconResult = Nothing
        If resolver IsNot Nothing Then
            ' Any exception from mapping or resolving goes to the silencer and counts as no icon,
            ' so drawing falls through to the built-in fallback.
            Try
                Dim request As DRAVOLIOIconRequest = DRAVOLIOIconRequestMapper.FromTreeNode(node, sizeDip, dpi)
                icon = resolver.ResolveIcon(request)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                icon = Nothing
            End Try
        End If

        If icon IsNot Nothing AndAlso icon.HasIcon Then
            Return icon
        End If

        If node.HasChildren Then
            Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder)
        End If

        Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)
    End Function

End Class
End Namespace
