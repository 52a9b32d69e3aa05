Namespace Values

    ''' <summary>
    ''' The radius scale of each surface family per layer, and the size in dip of each scale.
    ''' Families without a radius contract (None, Unknown, Generic and the bare float families)
    ''' throw.
    ''' </summary>
    Friend NotInheritable Class SurfaceFamilyRadiusProfiles

        Private Sub New()
        End Sub

        ''' <summary>Ss 2, Sm 4, Sl 6, Mm 8, Ml 10, Ll 12 and Lx 16 dip.</summary>
        Friend Shared Function RadiusDip(scale As RadiusScale) As Single
            ' An unlisted scale value falls to 0 dip, which gives square corners instead of an
            ' error.
            Select Case scale
                Case RadiusScale.Ss : Return 2.0F
                Case RadiusScale.Sm : Return 4.0F
                Case RadiusScale.Sl : Return 6.0F
                Case RadiusScale.Mm : Return 8.0F
                Case RadiusScale.Ml : Return 10.0F
                Case RadiusScale.Ll : Return 12.0F
                Case RadiusScale.Lx : Return 16.0F
                Case Else : Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' Maps the kind to its family first, so a kind whose family has no radius profile throws
        ''' NotSupportedException here too.
        ''' </summary>
        Friend Shared Function RadiusProfileForKind(kind As CommonEnums.ControlKind) As RadiusProfile
            Return RadiusProfileForFamily(CommonEnums.MapKindToFamily(kind))
        End Function

        Friend Shared Function RadiusScaleForFamily(fam As CommonEnums.SurfaceFamily, layer As RadiusLayer) As RadiusScale
            Dim p = RadiusProfileForFamily(fam)
            ' Any layer other than Interaction and Shadow reads the Surface scale. For example,
            ' Menu with Interaction gives Sm, which is 4 dip through RadiusDip.
            Select Case layer
                Case RadiusLayer.Interaction : Return p.Interaction
                Case RadiusLayer.Shadow : Return p.Shadow
                Case Else : Return p.Surface
            End Select
        End Function

        ''' <summary>
        ''' Small controls take small radii, fields and buttons Sl, panels and lists Mm, windows and
        ''' bars Ml; switches, chips, radio bullets, scroll and progress bars are capsules.
        ''' </summary>
        Friend Shared Function RadiusProfileForFamily(fam As CommonEnums.SurfaceFamily) As RadiusProfile
            ' Profile arguments are ordered surface, interaction, shadow. Each family appears in
            ' at most one Case, so moving a family between groups changes all three of its layers
            ' together.
            Select Case fam
                Case CommonEnums.SurfaceFamily.ToggleSwitch, CommonEnums.SurfaceFamily.Chip, CommonEnums.SurfaceFamily.RadioButton,
                     CommonEnums.SurfaceFamily.ScrollBar, CommonEnums.SurfaceFamily.ProgressBar, CommonEnums.SurfaceFamily.ColorPickerMarker
                    ' Capsule families take Lx on every layer and set IsCapsule. The flag is the
                    ' only thing that tells them apart from a plain all-Lx profile.
                    Return Capsule()

                Case CommonEnums.SurfaceFamily.CheckBox
                    ' Check boxes get the smallest corner, 2 dip, on every layer.
                    Return Profile(RadiusScale.Ss, RadiusScale.Ss, RadiusScale.Ss)

                Case CommonEnums.SurfaceFamily.ColorPickerSVBox, CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot, CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerPreview
                    Return Profile(RadiusScale.Sm, RadiusScale.Sm, RadiusScale.Sm)

                Case CommonEnums.SurfaceFamily.Row, CommonEnums.SurfaceFamily.SelectorItem, CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    ' Rows, selector items, tab items and title plates use 4 dip on the surface
                    ' and interaction layers but 6 dip on the shadow, so their shadow is rounder
                    ' than the item itself.
                    Return Profile(RadiusScale.Sm, RadiusScale.Sm, RadiusScale.Sl)

                Case CommonEnums.SurfaceFamily.ButtonDravolio, CommonEnums.SurfaceFamily.ButtonTal,
                     CommonEnums.SurfaceFamily.Input, CommonEnums.SurfaceFamily.TextBox, CommonEnums.SurfaceFamily.ComboBox,
                     CommonEnums.SurfaceFamily.SegmentedControl, CommonEnums.SurfaceFamily.TabStrip, CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.Tooltip
                    Return Profile(RadiusScale.Sl, RadiusScale.Sl, RadiusScale.Sl)

                Case CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ContextMenu, CommonEnums.SurfaceFamily.DropDownMenu,
                     CommonEnums.SurfaceFamily.DropDown
                    ' Menus and drop-downs use an 8 dip surface and shadow but a 4 dip interaction
                    ' layer, so hover and selection highlights inside them have tighter corners.
                    Return Profile(RadiusScale.Mm, RadiusScale.Sm, RadiusScale.Mm)

                Case CommonEnums.SurfaceFamily.Card, CommonEnums.SurfaceFamily.GroupBox, CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.ListBox, CommonEnums.SurfaceFamily.DataGrid, CommonEnums.SurfaceFamily.PropertyGrid,
                     CommonEnums.SurfaceFamily.Chart, CommonEnums.SurfaceFamily.Media, CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.TileBox, CommonEnums.SurfaceFamily.Toast, CommonEnums.SurfaceFamily.PanelShell
                    ' Cards, lists, grids and similar panels use 8 dip on the surface and shadow
                    ' and 6 dip on the interaction layer. Toast sits here while Tooltip sits with
                    ' the 6 dip fields above.
                    Return Profile(RadiusScale.Mm, RadiusScale.Sl, RadiusScale.Mm)

                Case CommonEnums.SurfaceFamily.Fenster, CommonEnums.SurfaceFamily.TopBar
                    ' Windows and top bars use 10 dip on the surface and shadow and 6 dip on the
                    ' interaction layer.
                    Return Profile(RadiusScale.Ml, RadiusScale.Sl, RadiusScale.Ml)

                Case Else
                    ' Every family not listed above throws, including Generic, even though it has
                    ' an interaction personality elsewhere.
                    Throw New NotSupportedException("No radius profile is defined for family: " & fam.ToString())
            End Select
        End Function

        Private Shared Function Profile(surface As RadiusScale, interaction As RadiusScale, shadow As RadiusScale) As RadiusProfile
            ' IsCapsule is set to False explicitly, so only Capsule() produces a capsule profile.
            Return New RadiusProfile With {.Surface = surface, .Interaction = interaction, .Shadow = shadow, .IsCapsule = False}
        End Function

        Private Shared Function Capsule() As RadiusProfile
            Return New RadiusProfile With {.Surface = RadiusScale.Lx, .Interaction = RadiusScale.Lx, .Shadow = RadiusScale.Lx, .IsCapsule = True}
        End Function

    End Class

End Namespace
