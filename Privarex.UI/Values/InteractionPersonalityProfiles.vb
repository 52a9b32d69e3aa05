Namespace Values

    ''' <summary>
    ''' Per surface family tuning of interaction overlays: which fill and ring layers each state
    ''' shows and how strongly (0..1, applied to the theme colour's alpha). Families fall into a few
    ''' personalities: actions, list rows, text fields, containers and passive floats.
    ''' </summary>
    Friend NotInheritable Class InteractionPersonalityProfiles

        Private Sub New()
        End Sub

        ''' <summary>One overlay layer: whether it is drawn and its strength.</summary>
        Friend Structure InteractionLayerTuning
            Friend Enabled As Boolean
            Friend Strength As Single

            Friend Sub New(enabled As Boolean, strength As Single)
                Me.Enabled = enabled
                Me.Strength = strength
            End Sub
        End Structure

        ''' <summary>The fill and ring tuning of one state.</summary>
        Friend Structure InteractionStateTuning
            Friend Fill As InteractionLayerTuning
            Friend Ring As InteractionLayerTuning

            Friend Sub New(fill As InteractionLayerTuning, ring As InteractionLayerTuning)
                Me.Fill = fill
                Me.Ring = ring
            End Sub
        End Structure

        ''' <summary>The tuning of every visual state of one family.</summary>
        Friend Structure InteractionProfile
            Friend Hover As InteractionStateTuning
            Friend Pressed As InteractionStateTuning
            Friend Selected As InteractionStateTuning
            Friend Focused As InteractionStateTuning
            Friend DisabledFill As InteractionLayerTuning
        End Structure

        ''' <summary>Which personality a family has.</summary>
        Friend Enum InteractionPersonality
            Action
            ListRow
            TextField
            Container
            PassiveFloat
        End Enum

        ''' <summary>The behaviour personality of a family.</summary>
        Friend NotInheritable Class InteractionPersonalityProfile
            Friend Sub New(family As CommonEnums.SurfaceFamily, personality As InteractionPersonality)
                Me.Family = family
                Me.Personality = personality
            End Sub

            Friend ReadOnly Property Family As CommonEnums.SurfaceFamily
            Friend ReadOnly Property Personality As InteractionPersonality
        End Class

        ''' <summary>
        ''' The personality of a family. None, Unknown and the bare float families (MenuSurface,
        ''' Popup, Flyout) have none and throw NotSupportedException.
        ''' </summary>
        Friend Shared Function Resolve(family As CommonEnums.SurfaceFamily) As InteractionPersonalityProfile
            Return New InteractionPersonalityProfile(family, ResolvePersonality(family))
        End Function

        ''' <summary>The state tuning of a family; throws for the families Resolve rejects.</summary>
        Friend Shared Function ResolveProfile(family As CommonEnums.SurfaceFamily) As InteractionProfile
            Select Case ResolvePersonality(family)
                Case InteractionPersonality.ListRow
                    Return Build(hoverFill:=0.5F, pressedFill:=0.7F, selectedFill:=0.85F, selectedRing:=0.0F, focusRing:=0.8F, disabledFill:=0.4F)
                Case InteractionPersonality.TextField
                    Return Build(hoverFill:=0.35F, pressedFill:=0.45F, selectedFill:=0.6F, selectedRing:=0.6F, focusRing:=1.0F, disabledFill:=0.55F)
                Case InteractionPersonality.Container
                    Return Build(hoverFill:=0.3F, pressedFill:=0.45F, selectedFill:=0.55F, selectedRing:=0.4F, focusRing:=0.7F, disabledFill:=0.35F)
                Case InteractionPersonality.PassiveFloat
                    Return Build(hoverFill:=0.0F, pressedFill:=0.0F, selectedFill:=0.0F, selectedRing:=0.0F, focusRing:=0.0F, disabledFill:=0.0F)
                Case Else
                    Return Build(hoverFill:=0.6F, pressedFill:=0.9F, selectedFill:=0.75F, selectedRing:=0.5F, focusRing:=1.0F, disabledFill:=0.5F)
            End Select
        End Function

        ''' <summary>The state tuning of the family the control kind maps to.</summary>
        Friend Shared Function ResolveProfile(kind As CommonEnums.ControlKind) As InteractionProfile
            Return ResolveProfile(CommonEnums.MapKindToFamily(kind))
        End Function

        Private Shared Function ResolvePersonality(family As CommonEnums.SurfaceFamily) As InteractionPersonality
            Select Case family
                Case CommonEnums.SurfaceFamily.Row, CommonEnums.SurfaceFamily.ListSurface, CommonEnums.SurfaceFamily.ListBox,
                     CommonEnums.SurfaceFamily.DataGrid, CommonEnums.SurfaceFamily.PropertyGrid,
                     CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ContextMenu, CommonEnums.SurfaceFamily.DropDownMenu,
                     CommonEnums.SurfaceFamily.DropDown
                    Return InteractionPersonality.ListRow

                Case CommonEnums.SurfaceFamily.TextBox, CommonEnums.SurfaceFamily.Input, CommonEnums.SurfaceFamily.ComboBox
                    Return InteractionPersonality.TextField

                Case CommonEnums.SurfaceFamily.Card, CommonEnums.SurfaceFamily.GroupBox, CommonEnums.SurfaceFamily.GroupBoxTitlePlate,
                     CommonEnums.SurfaceFamily.PanelShell, CommonEnums.SurfaceFamily.Fenster, CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.Media, CommonEnums.SurfaceFamily.Chart, CommonEnums.SurfaceFamily.Generic,
                     CommonEnums.SurfaceFamily.ColorPicker, CommonEnums.SurfaceFamily.ColorPickerPreview,
                     CommonEnums.SurfaceFamily.ProgressBar
                    Return InteractionPersonality.Container

                Case CommonEnums.SurfaceFamily.Tooltip, CommonEnums.SurfaceFamily.Toast
                    Return InteractionPersonality.PassiveFloat

                Case CommonEnums.SurfaceFamily.ButtonDravolio, CommonEnums.SurfaceFamily.ButtonTal, CommonEnums.SurfaceFamily.Chip,
                     CommonEnums.SurfaceFamily.SegmentedControl, CommonEnums.SurfaceFamily.TabStrip, CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.SelectorItem, CommonEnums.SurfaceFamily.CheckBox, CommonEnums.SurfaceFamily.RadioButton,
                     CommonEnums.SurfaceFamily.ToggleSwitch, CommonEnums.SurfaceFamily.ScrollBar, CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.TileBox, CommonEnums.SurfaceFamily.ColorPickerSVBox, CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot, CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker
                    Return InteractionPersonality.Action

                Case Else
                    Throw New NotSupportedException("No interaction personality profile is defined for family: " & family.ToString())
            End Select
        End Function

        ''' <summary>
        ''' Hover and pressed show only a fill, selected a fill and an optional ring, focus only a
        ''' ring. A strength of 0 turns the layer off.
        ''' </summary>
        Private Shared Function Build(hoverFill As Single, pressedFill As Single, selectedFill As Single,
                                      selectedRing As Single, focusRing As Single, disabledFill As Single) As InteractionProfile
            Dim off As New InteractionLayerTuning(False, 0.0F)
            Return New InteractionProfile With {
                .Hover = New InteractionStateTuning(Layer(hoverFill), off),
                .Pressed = New InteractionStateTuning(Layer(pressedFill), off),
                .Selected = New InteractionStateTuning(Layer(selectedFill), Layer(selectedRing)),
                .Focused = New InteractionStateTuning(off, Layer(focusRing)),
                .DisabledFill = Layer(disabledFill)
            }
        End Function

        Private Shared Function Layer(strength As Single) As InteractionLayerTuning
            Return New InteractionLayerTuning(strength > 0.0F, strength)
        End Function

    End Class

End Namespace
