' Assembles a Theme Studio snapshot from the theme manager's registered themes and the surface
' designer catalog. Build initializes the manager and records one entry per non-null theme, with
' its foundation and family group counts. It also gathers each theme's contrast checks from the
' analyzer. The readiness gate examines the returned snapshot, so the entries, the current-theme
' flag and the collected contrast checks built here feed those checks directly.
Imports Privarex.UI.Theming

Namespace ThemeStudio

    Friend NotInheritable Class DRAVOLIOThemeStudioSnapshotBuilder
        Private Sub New()
        End Sub

        Friend Shared Function Build() As DRAVOLIOThemeStudioSnapshot
            ' Initialization runs before CurrentCore and GetAllThemesCore are read, so both reads
            ' happen after the manager's setup step.
            ThemeManager.EnsureInitializedCore()

            Dim theme = ThemeManager.CurrentCore
            Dim themes As New List(Of DRAVOLIOThemeStudioThemeEntry)()
            Dim contrastChecks As New List(Of DRAVOLIOThemeStudioContrastCheck)()

            For Each item In ThemeManager.GetAllThemesCore()
                If item Is Nothing Then Continue For

                ' The current flag compares references, not Ids. A theme with the same Id that is
                ' not the very instance returned by CurrentCore is not marked current, and the
                ' gate demands exactly one current entry.
                themes.Add(New DRAVOLIOThemeStudioThemeEntry(
                    item.Id,
                    item.DisplayName,
                    item.Version,
                    ReferenceEquals(item, theme),
                    CountFoundationGroups(item),
                    CountFamilyGroups(item)))
                ' Contrast checks from all themes collect into one list, which the gate compares
                ' against three per theme.
                contrastChecks.AddRange(DRAVOLIOThemeStudioContrastAnalyzer.Analyze(item))
            Next

            ' The gate rejects any ContractVersion other than 1, so this literal and that check
            ' must change together. With no current theme, the current Id is passed as an empty
            ' string.
            Return New DRAVOLIOThemeStudioSnapshot(
                1,
                If(theme Is Nothing, String.Empty, theme.Id),
                themes,
                DRAVOLIOSurfaceDesignerCatalog.CreateMaterialEntries(),
                DRAVOLIOSurfaceDesignerCatalog.CreateMaterialProfileEntries(),
                DRAVOLIOSurfaceDesignerCatalog.CreateSlotEntries(),
                DRAVOLIOSurfaceDesignerCatalog.CreateRoleEntries(),
                DRAVOLIOSurfaceDesignerCatalog.CreateVisualStyleEntries(),
                contrastChecks)
        End Function

        ''' <summary>
        ''' Counts how many of the seven foundation groups are non-null, giving 0 to 7. For example,
        ''' a theme with only Brand and Surface set returns 2.
        ''' </summary>
        Private Shared Function CountFoundationGroups(theme As IMASAppTheme) As Integer
            If theme Is Nothing Then Return 0

            Dim count As Integer = 0
            If DRAVOLIOAppThemeContracts.Foundation(theme).Brand IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Foundation(theme).Neutrals IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Foundation(theme).Semantics IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Foundation(theme).TextColors IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Foundation(theme).Surface IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Foundation(theme).Background IsNot Nothing Then count += 1
            Return count
        End Function

        ''' <summary>
        ''' Uses the same pattern over 21 component family groups, giving 0 to 21. Adding a family
        ''' group means adding a line here.
        ''' </summary>
        Private Shared Function CountFamilyGroups(theme As IMASAppTheme) As Integer
            If theme Is Nothing Then Return 0

            Dim count As Integer = 0
            If DRAVOLIOAppThemeContracts.Families(theme).SelectorItem IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).SegmentedControl IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).List IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).Input IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).Tile IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).Buttons IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).Cards IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).Menu IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).Scroll IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).TopBar IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).Progress IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).Toast IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).Tooltip IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).CheckBox IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).RadioButton IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).ToggleSwitch IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).ColorPicker IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).Tabs IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).PanelShell IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).FrameSurface IsNot Nothing Then count += 1
            If DRAVOLIOAppThemeContracts.Families(theme).GroupBox IsNot Nothing Then count += 1
            Return count
        End Function
    End Class

End Namespace
