' Decides whether a shadow role may be applied to a surface family. IsSupported dispatches on the
' role, and the Allows helpers form a chain in which each one falls through to the next list. As a
' result Soft accepts every family Control accepts, Control every family Floating accepts, and
' Floating every family Popup accepts. Shell and Dialog have their own short lists outside that
' chain, and Toast and Tooltip each accept only the family of the same name.
' DRAVOLIOShadowResolver consults this before choosing any physical shadow parameters.
Imports Privarex.UI.Values

Namespace Architecture
''' <summary>
''' Defines which material surface families are allowed to receive which shadow role.
''' </summary>
Friend NotInheritable Class DRAVOLIOShadowContractRegistry

    Private Sub New()
    End Sub

    Friend Shared Function IsSupported(role As DRAVOLIOShadowRole,
                                       fam As CommonEnums.SurfaceFamily) As Boolean

        ' None is accepted for every family, including Unknown, because it asks for no shadow; the
        ' check comes first so the Unknown rejection below does not apply to it.
        If role = DRAVOLIOShadowRole.None Then
            Return True
        End If

        ' Any role other than None on an Unknown family is rejected before the role is examined.
        If fam = CommonEnums.SurfaceFamily.Unknown Then
            Return False
        End If

        Select Case role

            Case DRAVOLIOShadowRole.Soft
                ' Soft is the most permissive role. For example, Card is not in the soft list but
                ' falls through Control to Floating and is accepted, while Fenster reaches
                ' AllowsPopupShadow and is rejected.
                Return AllowsSoftShadow(fam)

            Case DRAVOLIOShadowRole.Control
                Return AllowsControlShadow(fam)

            Case DRAVOLIOShadowRole.Floating
                Return AllowsFloatingShadow(fam)

            Case DRAVOLIOShadowRole.Popup
                Return AllowsPopupShadow(fam)

            Case DRAVOLIOShadowRole.Shell
                Return AllowsShellShadow(fam)

            Case DRAVOLIOShadowRole.Dialog
                Return AllowsDialogShadow(fam)

            Case DRAVOLIOShadowRole.Toast
                ' Toast and Tooltip accept only an exact family match, whereas the Popup role
                ' accepts both of those families along with the other popup-like ones.
                Return fam = CommonEnums.SurfaceFamily.Toast

            Case DRAVOLIOShadowRole.Tooltip
                Return fam = CommonEnums.SurfaceFamily.Tooltip

            ' A role value not listed here is unsupported, so it never reaches tier resolution in
            ' DRAVOLIOShadowResolver.
            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' Families listed here are accepted directly; any other family is accepted exactly when
    ''' Control would accept it.
    ''' </summary>
    Private Shared Function AllowsSoftShadow(fam As CommonEnums.SurfaceFamily) As Boolean
        Select Case fam
            Case CommonEnums.SurfaceFamily.Row,
                 CommonEnums.SurfaceFamily.ScrollBar,
                 CommonEnums.SurfaceFamily.CheckBox,
                 CommonEnums.SurfaceFamily.ProgressBar,
                 CommonEnums.SurfaceFamily.RadioButton,
                 CommonEnums.SurfaceFamily.ToggleSwitch,
                 CommonEnums.SurfaceFamily.ColorPickerSVBox,
                 CommonEnums.SurfaceFamily.ColorPickerHueBar,
                 CommonEnums.SurfaceFamily.ColorPickerSlot,
                 CommonEnums.SurfaceFamily.ColorPickerSwatch,
                 CommonEnums.SurfaceFamily.ColorPickerMarker,
                 CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                Return True
            Case Else
                Return AllowsControlShadow(fam)
        End Select
    End Function

    ''' <summary>
    ''' Same pattern one step up: listed families are accepted, and others defer to the Floating
    ''' list. CheckBox, RadioButton and ToggleSwitch therefore support both Soft and Control.
    ''' </summary>
    Private Shared Function AllowsControlShadow(fam As CommonEnums.SurfaceFamily) As Boolean
        Select Case fam
            Case CommonEnums.SurfaceFamily.Input,
                 CommonEnums.SurfaceFamily.ComboBox,
                 CommonEnums.SurfaceFamily.SelectorItem,
                 CommonEnums.SurfaceFamily.Chip,
                 CommonEnums.SurfaceFamily.ButtonDravolio,
                 CommonEnums.SurfaceFamily.ButtonTal,
                 CommonEnums.SurfaceFamily.SegmentedControl,
                 CommonEnums.SurfaceFamily.Tile,
                 CommonEnums.SurfaceFamily.CheckBox,
                 CommonEnums.SurfaceFamily.RadioButton,
                 CommonEnums.SurfaceFamily.ToggleSwitch,
                 CommonEnums.SurfaceFamily.TabStrip,
                 CommonEnums.SurfaceFamily.TabItem,
                 CommonEnums.SurfaceFamily.TileBox,
                 CommonEnums.SurfaceFamily.ColorPickerPreview,
                 CommonEnums.SurfaceFamily.Chart,
                 CommonEnums.SurfaceFamily.PropertyGrid
                Return True
            Case Else
                Return AllowsFloatingShadow(fam)
        End Select
    End Function

    ''' <summary>
    ''' Accepts the large surfaces directly and defers the rest to the popup list, so a Menu or
    ''' Tooltip family is allowed a Floating shadow as well.
    ''' </summary>
    Private Shared Function AllowsFloatingShadow(fam As CommonEnums.SurfaceFamily) As Boolean
        Select Case fam
            Case CommonEnums.SurfaceFamily.Card,
                 CommonEnums.SurfaceFamily.TopBar,
                 CommonEnums.SurfaceFamily.ListSurface,
                 CommonEnums.SurfaceFamily.ListBox,
                 CommonEnums.SurfaceFamily.GroupBox,
                 CommonEnums.SurfaceFamily.ColorPicker,
                 CommonEnums.SurfaceFamily.PanelShell,
                 CommonEnums.SurfaceFamily.DataGrid,
                 CommonEnums.SurfaceFamily.Media
                Return True
            Case Else
                Return AllowsPopupShadow(fam)
        End Select
    End Function

    ''' <summary>
    ''' End of the chain: families not listed here are rejected, which ends every Soft, Control or
    ''' Floating lookup that got this far.
    ''' </summary>
    Private Shared Function AllowsPopupShadow(fam As CommonEnums.SurfaceFamily) As Boolean
        Select Case fam
            Case CommonEnums.SurfaceFamily.Tooltip,
                 CommonEnums.SurfaceFamily.Toast,
                 CommonEnums.SurfaceFamily.Menu,
                 CommonEnums.SurfaceFamily.ContextMenu,
                 CommonEnums.SurfaceFamily.DropDownMenu,
                 CommonEnums.SurfaceFamily.DropDown,
                 CommonEnums.SurfaceFamily.MenuSurface,
                 CommonEnums.SurfaceFamily.Popup,
                 CommonEnums.SurfaceFamily.Flyout
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Outside the chain: only these three families accept Shell, so, for example, Card is allowed
    ''' Dialog but not Shell.
    ''' </summary>
    Private Shared Function AllowsShellShadow(fam As CommonEnums.SurfaceFamily) As Boolean
        Select Case fam
            Case CommonEnums.SurfaceFamily.TopBar,
                 CommonEnums.SurfaceFamily.Fenster,
                 CommonEnums.SurfaceFamily.PanelShell
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function AllowsDialogShadow(fam As CommonEnums.SurfaceFamily) As Boolean
        Select Case fam
            Case CommonEnums.SurfaceFamily.Card,
                 CommonEnums.SurfaceFamily.Fenster,
                 CommonEnums.SurfaceFamily.PanelShell
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
End Namespace
