' Checks that the current theme supplies the color groups a component descriptor depends on. Each
' missing group adds one "- ..." line to a StringBuilder owned by the caller, instead of throwing.
' ValidateThemeForDescriptor initialises ThemeManager, reads CurrentCore, runs the seven
' foundation checks, and then runs one family check chosen by the descriptor's SurfaceFamily.
' Errors accumulate across calls to the same builder, and the caller decides what a non-empty
' builder means.
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Architecture

    Friend NotInheritable Class PrivarexUIContractRegistry

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A Nothing descriptor or ComponentType returns silently and appends nothing. In every
        ''' other case errors must not be Nothing, because each path below appends to it.
        ''' </summary>
        Friend Shared Sub ValidateThemeForDescriptor(ByVal d As DRAVOLIOComponentDescriptor, ByVal errors As System.Text.StringBuilder)
            If d Is Nothing Then Return
            If d.ComponentType Is Nothing Then Return

            ' Initialisation runs before CurrentCore is read, so the theme checked is the one
            ' available after initialisation.
            ThemeManager.EnsureInitializedCore()
            Dim theme As IMASAppTheme = ThemeManager.CurrentCore

            ' The component's full type name labels each message, for example "- Theme.Brand is
            ' Nothing in Ns.MyButton".
            Dim nameTypeFullName As String = d.ComponentType.FullName
            ' A missing theme adds a single line and skips both the foundation and the family
            ' checks.
            If theme Is Nothing Then
                errors.AppendLine("- ThemeManager.CurrentCore is Nothing.")
                Return
            End If

            ValidateFoundation(theme, nameTypeFullName, errors)
            ValidateFamily(theme, d.SurfaceFamily, nameTypeFullName, errors)
        End Sub

        ''' <summary>
        ''' The seven checks are independent and none returns early, so a theme missing three groups
        ''' produces three lines.
        ''' </summary>
        Private Shared Sub ValidateFoundation(ByVal theme As IMASAppTheme, name As String, errors As System.Text.StringBuilder)
            If DRAVOLIOAppThemeContracts.Foundation(theme).Brand Is Nothing Then errors.AppendLine("- Theme.Brand is Nothing in " & name)
            If DRAVOLIOAppThemeContracts.Foundation(theme).Neutrals Is Nothing Then errors.AppendLine("- Theme.Neutrals is Nothing in " & name)
            If DRAVOLIOAppThemeContracts.Foundation(theme).Semantics Is Nothing Then errors.AppendLine("- Theme.Semantics is Nothing in " & name)
            If DRAVOLIOAppThemeContracts.Foundation(theme).TextColors Is Nothing Then errors.AppendLine("- Theme.TextColors is Nothing in " & name)
            If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then errors.AppendLine("- Theme.Interaction is Nothing in " & name)
            If DRAVOLIOAppThemeContracts.Foundation(theme).Surface Is Nothing Then errors.AppendLine("- Theme.Surface is Nothing in " & name)
            If DRAVOLIOAppThemeContracts.Foundation(theme).Background Is Nothing Then errors.AppendLine("- Theme.Background is Nothing in " & name)
        End Sub

        Private Shared Sub ValidateFamily(ByVal theme As IMASAppTheme, ByVal fam As CommonEnums.SurfaceFamily, name As String, errors As System.Text.StringBuilder)
            ' Each family maps to exactly one theme group, and many families share a group. Any
            ' SurfaceFamily value not named in a Case adds no line and is treated as valid.
            Select Case fam
                ' None deliberately checks nothing.
                Case CommonEnums.SurfaceFamily.None
                Case CommonEnums.SurfaceFamily.Input, CommonEnums.SurfaceFamily.TextBox
                    ' fam.ToString() gives the member name, so for TextBox the line reads "-
                    ' Theme.Input is Nothing for TextBox in Ns.Type".
                    If DRAVOLIOAppThemeContracts.Families(theme).Input Is Nothing Then errors.AppendLine($"- Theme.Input is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.ButtonDravolio, CommonEnums.SurfaceFamily.ButtonTal
                    If DRAVOLIOAppThemeContracts.Families(theme).Buttons Is Nothing Then errors.AppendLine($"- Theme.Buttons is Nothing for {fam.ToString()} in {name}")
                ' Four list-like families, from ListSurface to DataGrid, all depend on the single
                ' List group.
                Case CommonEnums.SurfaceFamily.ListSurface, CommonEnums.SurfaceFamily.Row, CommonEnums.SurfaceFamily.ListBox, CommonEnums.SurfaceFamily.DataGrid
                    If DRAVOLIOAppThemeContracts.Families(theme).List Is Nothing Then errors.AppendLine($"- Theme.List is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.DropDown, CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ContextMenu, CommonEnums.SurfaceFamily.DropDownMenu
                    If DRAVOLIOAppThemeContracts.Families(theme).Menu Is Nothing Then errors.AppendLine($"- Theme.Menu is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.Card
                    If DRAVOLIOAppThemeContracts.Families(theme).Cards Is Nothing Then errors.AppendLine($"- Theme.Cards is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.Media
                    If DRAVOLIOAppThemeContracts.Families(theme).Media Is Nothing Then errors.AppendLine($"- Theme.Media is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.Tile, CommonEnums.SurfaceFamily.TileBox
                    If DRAVOLIOAppThemeContracts.Families(theme).Tile Is Nothing Then errors.AppendLine($"- Theme.Tile is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.SelectorItem, CommonEnums.SurfaceFamily.Chip
                    If DRAVOLIOAppThemeContracts.Families(theme).SelectorItem Is Nothing Then errors.AppendLine($"- Theme.SelectorItem is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.SegmentedControl
                    If DRAVOLIOAppThemeContracts.Families(theme).SegmentedControl Is Nothing Then errors.AppendLine($"- Theme.SegmentedControl is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.TopBar
                    If DRAVOLIOAppThemeContracts.Families(theme).TopBar Is Nothing Then errors.AppendLine($"- Theme.TopBar is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.ScrollBar
                    If DRAVOLIOAppThemeContracts.Families(theme).Scroll Is Nothing Then errors.AppendLine($"- Theme.Scroll is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.ProgressBar
                    If DRAVOLIOAppThemeContracts.Families(theme).Progress Is Nothing Then errors.AppendLine($"- Theme.Progress is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.Toast
                    If DRAVOLIOAppThemeContracts.Families(theme).Toast Is Nothing Then errors.AppendLine($"- Theme.Toast is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.Tooltip
                    If DRAVOLIOAppThemeContracts.Families(theme).Tooltip Is Nothing Then errors.AppendLine($"- Theme.Tooltip is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.CheckBox
                    If DRAVOLIOAppThemeContracts.Families(theme).CheckBox Is Nothing Then errors.AppendLine($"- Theme.CheckBox is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.RadioButton
                    If DRAVOLIOAppThemeContracts.Families(theme).RadioButton Is Nothing Then errors.AppendLine($"- Theme.RadioButton is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.ToggleSwitch
                    If DRAVOLIOAppThemeContracts.Families(theme).ToggleSwitch Is Nothing Then errors.AppendLine($"- Theme.ToggleSwitch is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.TabStrip, CommonEnums.SurfaceFamily.TabItem
                    If DRAVOLIOAppThemeContracts.Families(theme).Tabs Is Nothing Then errors.AppendLine($"- Theme.Tabs is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.GroupBox, CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    If DRAVOLIOAppThemeContracts.Families(theme).GroupBox Is Nothing Then errors.AppendLine($"- Theme.GroupBox is Nothing for {fam.ToString()} in {name}")
                ' All seven color picker sub-families share the one ColorPicker group, so a single
                ' missing group reports under whichever sub-family the descriptor uses.
                Case CommonEnums.SurfaceFamily.ColorPicker, CommonEnums.SurfaceFamily.ColorPickerPreview, CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar, CommonEnums.SurfaceFamily.ColorPickerSlot, CommonEnums.SurfaceFamily.ColorPickerSwatch, CommonEnums.SurfaceFamily.ColorPickerMarker
                    If DRAVOLIOAppThemeContracts.Families(theme).ColorPicker Is Nothing Then errors.AppendLine($"- Theme.ColorPicker is Nothing for {fam.ToString()} in {name}")
                Case CommonEnums.SurfaceFamily.Fenster, CommonEnums.SurfaceFamily.PanelShell
                    ' Fenster and PanelShell both check the PanelShell group.
                    If DRAVOLIOAppThemeContracts.Families(theme).PanelShell Is Nothing Then errors.AppendLine($"- Theme.PanelShell is Nothing for {fam.ToString()} in {name}")
            End Select

        End Sub

    End Class

End Namespace
