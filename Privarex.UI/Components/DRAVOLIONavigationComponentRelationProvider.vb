' Declares the file-navigation part of the component relation graph using four relation kinds. The
' file browser Contains the list and tree views, and the picker control and explorer view Use
' PanelShell for their outer shell. Each file float contract Hosts its control or view as content
' root, and the picker control is a CompositeChild parent of the browser and its navigation bar.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Rendering

Namespace Components
    Friend NotInheritable Class DRAVOLIONavigationComponentRelationProvider
        Implements IMASComponentRelationProvider

        Public Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration) Implements IMASComponentRelationProvider.GetRelations
            ' Together with the float provider, each file float contract has two entries: it Uses
            ' PanelShell there and Hosts its content here. The picker control is therefore both
            ' hosted and a composite parent. A new list of eight entries is returned on each call.
            Return New List(Of DRAVOLIOComponentRelationDeclaration) From {
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFileBrowser), GetType(DRAVOLIOListView), DRAVOLIOComponentRelationKind.Contains, "File browser contains list view."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFileBrowser), GetType(DRAVOLIOTreeView), DRAVOLIOComponentRelationKind.Contains, "File browser contains tree view."),
                DRAVOLIOComponentRelationDeclaration.Create(
                    GetType(DRAVOLIOFilePickerControl),
                    GetType(DRAVOLIOPanelShellContract),
                    DRAVOLIOComponentRelationKind.Uses,
                    "FilePicker control renders its outer shell through PanelShell."),
                DRAVOLIOComponentRelationDeclaration.Create(
                    GetType(DRAVOLIOFileExplorerView),
                    GetType(DRAVOLIOPanelShellContract),
                    DRAVOLIOComponentRelationKind.Uses,
                    "FileExplorer view renders its outer shell through PanelShell."),
                DRAVOLIOComponentRelationDeclaration.Create(
                    GetType(DRAVOLIOFilePickerFloatContract),
                    GetType(DRAVOLIOFilePickerControl),
                    DRAVOLIOComponentRelationKind.Hosts,
                    "Float architecture contract hosts FilePicker control as its content root."),
                DRAVOLIOComponentRelationDeclaration.Create(
                    GetType(DRAVOLIOFileExplorerFloatContract),
                    GetType(DRAVOLIOFileExplorerView),
                    DRAVOLIOComponentRelationKind.Hosts,
                    "Float architecture contract hosts FileExplorer view as its content root."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFilePickerControl), GetType(DRAVOLIOFileBrowser), DRAVOLIOComponentRelationKind.CompositeChild, "Picker contains browser."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFilePickerControl), GetType(DRAVOLIOFilePickerNavigationBar), DRAVOLIOComponentRelationKind.CompositeChild, "Picker contains navigation bar.")
            }
        End Function
    End Class
End Namespace
