' Declares the one relation the media area adds to the component graph: the image viewer Uses the
' PanelShell contract. The shell holds its outer frame, while the viewer keeps the toolbar,
' viewport, footer and image behaviour inside it. Each call returns a new list with a single
' entry.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Rendering

Namespace Components
    Friend NotInheritable Class DRAVOLIOMediaComponentRelationProvider
        Implements IMASComponentRelationProvider

        Public Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration) Implements IMASComponentRelationProvider.GetRelations
            Return New List(Of DRAVOLIOComponentRelationDeclaration) From {
                DRAVOLIOComponentRelationDeclaration.Create(
                    GetType(DRAVOLIOImageViewer),
                    GetType(DRAVOLIOPanelShellContract),
                    DRAVOLIOComponentRelationKind.Uses,
                    "ImageViewer renders its outer shell through the shared PanelShell; Media owns only toolbar, viewport, footer, and image behavior inside the shell content.")
            }
        End Function
    End Class
End Namespace
