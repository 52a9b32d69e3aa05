' Builds the full set of per-control themes from one shared foundation and bundles them into a
' single FamiliesTheme. Most themes are made by handing the foundation to a matching recipe
' factory and wrapping the returned recipe in a theme object. The menu bar palette preset, fixed
' when the factory is constructed, is the only per-instance state, and only the menu recipe reads
' it. The surface chrome theme is composed from the already-built panel shell and frame surface
' themes, so those two must exist before it is created.
Namespace Theming

    Friend NotInheritable Class DRAVOLIOSignatureThemeFamiliesFactory
        Implements IThemeFamilyFactory

        ''' <summary>
        ''' Set once in the constructor and passed only to the menu recipe factory, so two factories
        ''' with different presets differ only in their menu theme.
        ''' </summary>
        Private ReadOnly _menuBarPalettePreset As DRAVOLIOSignatureMenuBarPalettePreset

        Friend Sub New()
            ' The parameterless constructor delegates to the overload, so PremiumOffice is the
            ' preset whenever no preset is given.
            Me.New(DRAVOLIOSignatureMenuBarPalettePreset.PremiumOffice)
        End Sub

        Friend Sub New(menuBarPalettePreset As DRAVOLIOSignatureMenuBarPalettePreset)
            _menuBarPalettePreset = menuBarPalettePreset
        End Sub

        Public Function BuildFamilies(foundation As IMASThemeFoundation) As IMASThemeFamilies Implements IThemeFamilyFactory.BuildFamilies
            ' The check runs before any recipe factory is called, so a null foundation fails at
            ' once instead of partway through building the families.
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim selectorItemTheme As SelectorItemTheme = New SelectorItemTheme(
                DRAVOLIOSignatureSelectorItemThemeRecipeFactory.Create(foundation)
            )
            Dim segmentedControlTheme As IMASSegmentedControlTheme = New SegmentedControlTheme(
                DRAVOLIOSignatureSegmentedControlThemeRecipeFactory.Create(foundation)
            )
            Dim listTheme As IMASListTheme = New ListTheme(
                DRAVOLIOSignatureListThemeRecipeFactory.Create(foundation)
            )
            Dim inputTheme As IMASInputTheme = New DRAVOLIOInputTheme(
                DRAVOLIOSignatureInputThemeRecipeFactory.Create(foundation)
            )
            Dim tileTheme As IMASTileTheme = New TileTheme(
                DRAVOLIOSignatureTileThemeRecipeFactory.Create(foundation)
            )
            ' Unlike the recipe-wrapped themes, the button theme comes straight from its factory
            ' as the interface type, with no wrapping here.
            Dim buttonTheme As IMASButtonTheme = DRAVOLIOSignatureButtonThemeFactory.Create(foundation)
            Dim cardsTheme As IMASCardsTheme = New CardsTheme(
                DRAVOLIOSignatureCardsThemeRecipeFactory.Create(foundation)
            )
            Dim mediaTheme As IMASMediaTheme = New MediaTheme(
                DRAVOLIOSignatureMediaThemeRecipeFactory.Create(foundation)
            )
            ' This is the one recipe call that takes a second argument, the preset held by this
            ' instance.
            Dim menuTheme As IMASMenuTheme = New MenuTheme(
                DRAVOLIOSignatureMenuThemeRecipeFactory.Create(foundation, _menuBarPalettePreset)
            )
            Dim scrollTheme As Scroll.Theming.IMASScrollTheme = New Scroll.Theming.ScrollTheme(
                DRAVOLIOSignatureScrollThemeRecipeFactory.Create(foundation)
            )
            Dim topBarTheme As TopBar.Theming.IMASTopBarTheme = New TopBar.Theming.TopBarTheme(
                DRAVOLIOSignatureTopBarThemeRecipeFactory.Create(foundation)
            )
            Dim progressTheme As IMASProgressTheme = New ProgressTheme(
                DRAVOLIOSignatureProgressThemeRecipeFactory.Create(foundation)
            )
            Dim toastTheme As IMASToastTheme = New ToastTheme(
                DRAVOLIOSignatureToastThemeRecipeFactory.Create(foundation)
            )
            Dim tooltipTheme As IMASTooltipTheme = New TooltipTheme(
                DRAVOLIOSignatureTooltipThemeRecipeFactory.Create(foundation)
            )
            Dim checkBoxTheme As IMASCheckBoxTheme = New CheckBoxTheme(
                DRAVOLIOSignatureCheckBoxThemeRecipeFactory.Create(foundation)
            )
            Dim radioButtonTheme As IMASRadioButtonTheme = New RadioButtonTheme(
                DRAVOLIOSignatureRadioButtonThemeRecipeFactory.Create(foundation)
            )
            Dim toggleSwitchTheme As IMASToggleSwitchTheme = New ToggleSwitchTheme(
                DRAVOLIOSignatureToggleSwitchThemeRecipeFactory.Create(foundation)
            )
            Dim tabTheme As IMASTabTheme = New TabTheme(
                DRAVOLIOSignatureTabThemeRecipeFactory.Create(foundation)
            )
            Dim panelShellTheme As IMASPanelShellTheme = New PanelShellTheme(
                DRAVOLIOSignaturePanelShellThemeRecipeFactory.Create(foundation)
            )
            Dim frameSurfaceTheme As IMASFrameSurfaceTheme = DRAVOLIOSignatureFrameSurfaceThemeFactory.Create(foundation)
            ' Takes built themes rather than the foundation, so moving this line above
            ' panelShellTheme or frameSurfaceTheme would pass uninitialised Nothing values.
            Dim surfaceChromeTheme As IMASSurfaceChromeTheme = DRAVOLIOSignatureSurfaceChromeThemeFactory.Create(panelShellTheme, frameSurfaceTheme)
            Dim colorPickerTheme As IMASColorPickerTheme = New ColorPickerTheme(
                DRAVOLIOSignatureColorPickerThemeRecipeFactory.Create(foundation)
            )
            Dim groupBoxTheme As IMASGroupBoxTheme = New GroupBoxTheme(
                DRAVOLIOSignatureGroupBoxThemeRecipeFactory.Create(foundation)
            )

            ' Arguments are positional and follow the FamiliesTheme constructor, not the build
            ' order above: colorPickerTheme comes before tabTheme here, though it is built after.
            ' Swapping two arguments whose declared types match would still compile.
            Return New FamiliesTheme(
                selectorItemTheme,
                segmentedControlTheme,
                listTheme,
                inputTheme,
                tileTheme,
                buttonTheme,
                cardsTheme,
                mediaTheme,
                menuTheme,
                scrollTheme,
                topBarTheme,
                progressTheme,
                toastTheme,
                tooltipTheme,
                checkBoxTheme,
                radioButtonTheme,
                toggleSwitchTheme,
                colorPickerTheme,
                tabTheme,
                panelShellTheme,
                frameSurfaceTheme,
                surfaceChromeTheme,
                groupBoxTheme
            )
        End Function

    End Class

End Namespace
