Imports SkiaSharp
Imports Privarex.UI.Values

Namespace Architecture

    ''' <summary>
    ''' Lists the surface families that have a registered radius contract. DRAVOLIORadiusResolver accepts
    ''' the SurfaceFamily radius role only for families listed here and throws for any other family.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORadiusContractRegistry

        ''' <summary>
        ''' The private constructor stops instances from being created, so the registry is used only
        ''' through its Shared member.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns True only for the families listed. None and any value not listed return False,
        ''' so a new family must be added here before it can resolve a family radius.
        ''' </summary>
        Friend Shared Function IsSupported(fam As CommonEnums.SurfaceFamily) As Boolean
            ' Membership is decided by a single Select Case on the enum value, with no table or
            ' lookup state. Each call is therefore a pure check whose result depends only on the
            ' argument.
            Select Case fam
                ' The list holds 43 distinct families, and their order has no effect on the
                ' result. Each value matches only itself, and there is no parent-child grouping.
                ' So ColorPicker and its parts, such as ColorPickerSwatch or ColorPickerMarker,
                ' each need their own entry. Likewise, GroupBox does not cover GroupBoxTitlePlate.
                Case CommonEnums.SurfaceFamily.Input,
                     CommonEnums.SurfaceFamily.TextBox,
                     CommonEnums.SurfaceFamily.ComboBox,
                     CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.Row,
                     CommonEnums.SurfaceFamily.Fenster,
                     CommonEnums.SurfaceFamily.DropDown,
                     CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.ListBox,
                     CommonEnums.SurfaceFamily.Chip,
                     CommonEnums.SurfaceFamily.ButtonDravolio,
                     CommonEnums.SurfaceFamily.ButtonTal,
                     CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.ScrollBar,
                     CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.CheckBox,
                     CommonEnums.SurfaceFamily.ProgressBar,
                     CommonEnums.SurfaceFamily.RadioButton,
                     CommonEnums.SurfaceFamily.ToggleSwitch,
                     CommonEnums.SurfaceFamily.TabStrip,
                     CommonEnums.SurfaceFamily.Toast,
                     CommonEnums.SurfaceFamily.Tooltip,
                     CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu,
                     CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.ColorPickerPreview,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate,
                     CommonEnums.SurfaceFamily.PanelShell,
                     CommonEnums.SurfaceFamily.DataGrid,
                     CommonEnums.SurfaceFamily.Chart,
                     CommonEnums.SurfaceFamily.PropertyGrid,
                     CommonEnums.SurfaceFamily.Media
                    ' Any listed family ends here. For example, IsSupported(SurfaceFamily.Card)
                    ' returns True.
                    Return True

                ' Unlisted enum members fall through to here, and so does an integer converted to
                ' SurfaceFamily that matches no member. Either way the result is False, so the
                ' caller rejects the family radius instead of this method throwing.
                Case Else
                    Return False

            End Select
        End Function

    End Class

End Namespace
