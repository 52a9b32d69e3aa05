Imports Privarex.UI.Components
Imports Privarex.UI.Theming

Namespace Tests

    Public Class ThemingTests

        ''' <summary>
        ''' This theme implements only the identity members of IMASAppTheme and carries no
        ''' foundation or families data. It is used to check that the contract accessors refuse such
        ''' a theme.
        ''' </summary>
        Private NotInheritable Class IdentityOnlyTheme
            Implements IMASAppTheme

            Public ReadOnly Property Id As String Implements IMASAppTheme.Id
                Get
                    Return "identity-only"
                End Get
            End Property

            Public ReadOnly Property DisplayName As String Implements IMASAppTheme.DisplayName
                Get
                    Return "Identity only"
                End Get
            End Property

            Public ReadOnly Property Version As Integer Implements IMASAppTheme.Version
                Get
                    Return 1
                End Get
            End Property
        End Class

        <Fact>
        Public Sub DefaultThemeIsRealFromTheStart()
            ' The default theme is looked up by id without being applied. It must already supply
            ' background, hover, tab strip and surface chrome entries, plus a brand primary colour
            ' with non-zero alpha.
            Dim current = ThemeManager.GetByIdCore("premium-office-dravolio-signature")
            Assert.NotNull(current)

            Dim foundation = DRAVOLIOAppThemeContracts.Foundation(current)
            Dim families = DRAVOLIOAppThemeContracts.Families(current)
            Assert.NotNull(foundation.Background.Default)
            Assert.NotNull(foundation.Interaction.Hover)
            Assert.NotNull(families.Tabs.Strip)
            Assert.NotNull(families.SurfaceChrome)
            Assert.NotEqual(0, CInt(foundation.Brand.BrandPrimary.Alpha))
        End Sub

        <Fact>
        Public Sub EachBuiltInThemeDerivesItsOwnBrand()
            ' The three built-in themes must each produce a primary brand colour that differs
            ' pairwise from the other two.
            Dim office = DRAVOLIOAppThemeContracts.Foundation(ThemeManager.GetByIdCore("premium-office-dravolio-signature")).Brand.BrandPrimary
            Dim ocean = DRAVOLIOAppThemeContracts.Foundation(ThemeManager.GetByIdCore("green-ocean-dravolio-signature")).Brand.BrandPrimary
            Dim night = DRAVOLIOAppThemeContracts.Foundation(ThemeManager.GetByIdCore("dark-blue-night-sky-dravolio-signature")).Brand.BrandPrimary

            Assert.NotEqual(office, ocean)
            Assert.NotEqual(office, night)
            Assert.NotEqual(ocean, night)
        End Sub

        <Fact>
        Public Sub ThemeWithoutInternalContractsIsRejected()
            Dim theme As New IdentityOnlyTheme()
            ' Both Foundation and Families throw InvalidOperationException for a theme that offers
            ' only the public interface, rather than returning Nothing.
            Assert.Throws(Of InvalidOperationException)(Function() DRAVOLIOAppThemeContracts.Foundation(theme))
            Assert.Throws(Of InvalidOperationException)(Function() DRAVOLIOAppThemeContracts.Families(theme))
        End Sub

        <Fact>
        Public Sub ButtonThemeRoutesPersonalityAndIntent()
            Dim theme = ThemeManager.GetByIdCore("premium-office-dravolio-signature")
            Dim foundation = DRAVOLIOAppThemeContracts.Foundation(theme)
            Dim buttons = DRAVOLIOAppThemeContracts.Families(theme).Buttons

            ' Same and NotSame compare references. DRAVOLIO Primary and Tal Subtle buttons reuse
            ' the foundation's surface objects, while Tal Danger resolves to a different surface.
            ' DRAVOLIO Subtle text takes the foundation's secondary text colour.
            Assert.Same(foundation.DravolioPrimarySurface, buttons.Surface(DRAVOLIOButtonPersonality.DRAVOLIO, DRAVOLIOButtonIntent.Primary))
            Assert.Same(foundation.TalNeutralSurface, buttons.Surface(DRAVOLIOButtonPersonality.Tal, DRAVOLIOButtonIntent.Subtle))
            Assert.NotSame(foundation.TalNeutralSurface, buttons.Surface(DRAVOLIOButtonPersonality.Tal, DRAVOLIOButtonIntent.Danger))
            Assert.Equal(foundation.TextColors.SecondaryText, buttons.Text(DRAVOLIOButtonPersonality.DRAVOLIO, DRAVOLIOButtonIntent.Subtle).Text)
        End Sub

        <Fact>
        Public Sub CompositionWithBlankIdOrMissingFamiliesIsRejected()
            Dim theme = ThemeManager.GetByIdCore("premium-office-dravolio-signature")
            Dim foundation = DRAVOLIOAppThemeContracts.Foundation(theme)
            Dim families = DRAVOLIOAppThemeContracts.Families(theme)

            ' ValidateComposition rejects a whitespace-only id with ArgumentException and a
            ' Nothing families argument with ArgumentNullException, even when the other parts come
            ' from a valid theme.
            Assert.Throws(Of ArgumentException)(Sub() ThemeValidator.ValidateComposition("  ", "Name", 1, foundation, families))
            Assert.Throws(Of ArgumentNullException)(Sub() ThemeValidator.ValidateComposition("id", "Name", 1, foundation, Nothing))
        End Sub

        <Fact>
        Public Sub UnknownThemeIdLeavesCurrentThemeInPlace()
            Dim before = ThemeManager.CurrentCore
            ' An unknown id makes TryApplyThemeCore return False, and CurrentCore must remain the
            ' very same instance as before the call.
            Assert.False(ThemeManager.TryApplyThemeCore("no-such-theme"))
            Assert.Same(before, ThemeManager.CurrentCore)
        End Sub

    End Class

End Namespace
