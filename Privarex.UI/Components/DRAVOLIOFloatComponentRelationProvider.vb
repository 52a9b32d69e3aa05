' Declares the floating-dialog side of the component relation graph. Each of the four declarations
' links a float contract or the generic float host to the PanelShell contract with the Uses kind,
' and its text names PanelShell as the dialog chrome. GetRelations is the only member, and the
' class holds no state.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Rendering

Namespace Components
    Friend NotInheritable Class DRAVOLIOFloatComponentRelationProvider
        Implements IMASComponentRelationProvider

        ''' <summary>
        ''' Builds a new list on every call, so a caller that changes the returned list does not
        ''' affect later calls. Entries come out in the order written below.
        ''' </summary>
        Public Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration) Implements IMASComponentRelationProvider.GetRelations
            Return New List(Of DRAVOLIOComponentRelationDeclaration) From {
                DRAVOLIOComponentRelationDeclaration.Create(
                    GetType(DRAVOLIOMessageBoxFloatContract),
                    GetType(DRAVOLIOPanelShellContract),
                    DRAVOLIOComponentRelationKind.Uses,
                    "MessageBox float contract uses PanelShell as its dialog chrome contract."),
                DRAVOLIOComponentRelationDeclaration.Create(
                    GetType(DRAVOLIOFilePickerFloatContract),
                    GetType(DRAVOLIOPanelShellContract),
                    DRAVOLIOComponentRelationKind.Uses,
                    "FilePicker float contract uses PanelShell as its dialog chrome contract."),
                DRAVOLIOComponentRelationDeclaration.Create(
                    GetType(DRAVOLIOFileExplorerFloatContract),
                    GetType(DRAVOLIOPanelShellContract),
                    DRAVOLIOComponentRelationKind.Uses,
                    "FileExplorer float contract uses PanelShell as its dialog chrome contract."),
                DRAVOLIOComponentRelationDeclaration.Create(
                    GetType(DRAVOLIOPanelShellFloatHost),
                    GetType(DRAVOLIOPanelShellContract),
                    DRAVOLIOComponentRelationKind.Uses,
                    "Generic PanelShell float host uses PanelShell as its reusable floating dialog chrome contract.")
            }
        End Function
    End Class
End Namespace
