Imports Privarex.UI.Architecture
Imports Privarex.UI.Components.ListPopup

Namespace Components
    ''' <summary>
    ''' Supplies fixed relation declarations linking menu and combo box components to the float
    ''' contracts they open or use, reported through IMASComponentRelationProvider.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMenuComponentRelationProvider
        Implements IMASComponentRelationProvider

        ''' <summary>
        ''' Builds and returns a new list of three declarations on every call, so callers never
        ''' share one collection instance.
        ''' </summary>
        Public Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration) Implements IMASComponentRelationProvider.GetRelations
            ' The WinForms DRAVOLIOMenuButton entry goes through CreateExternal rather than
            ' Create; its description states that the button is not a registered DRAVOLIO
            ' component. The combo box and menu button relations are Opens, while the context menu
            ' relation is Uses.
            Return New List(Of DRAVOLIOComponentRelationDeclaration) From {
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOComboBox), GetType(DRAVOLIODropDownListFloatContract), DRAVOLIOComponentRelationKind.Opens, "ComboBox opens dropdown list float contract."),
                DRAVOLIOComponentRelationDeclaration.CreateExternal(
                    GetType(Privarex.UI.WinForms.DRAVOLIOMenuButton),
                    GetType(DRAVOLIODropDownMenuFloatContract),
                    DRAVOLIOComponentRelationKind.Opens,
                    "External WinForms DRAVOLIOMenuButton trigger opens the registered dropdown menu float contract; DRAVOLIOMenuButton itself is not a registered DRAVOLIO architectural component."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOContextMenuFloatContract), GetType(DRAVOLIODropDownMenuFloatContract), DRAVOLIOComponentRelationKind.Uses, "ContextMenu uses the dropdown menu float rendering/runtime path.")
            }
        End Function
    End Class
End Namespace
