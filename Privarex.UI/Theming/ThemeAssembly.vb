' Builds the two composed parts of a theme in a fixed order. The foundation comes first and is
' then handed to the family factory, so families can derive their values from it. The result is an
' immutable pair that can be passed to a theme constructor.
Imports Privarex.UI.Buttons.Theming
Imports Privarex.UI.Cards.Theming
Imports Privarex.UI.Frames.Theming
Imports Privarex.UI.Identity.Theming
Imports Privarex.UI.Input.Theming
Imports Privarex.UI.Lists.Theming
Imports Privarex.UI.Media.Theming
Imports Privarex.UI.Menus.Theming
Imports Privarex.UI.Progress.Theming
Imports Privarex.UI.Scroll.Theming
Imports Privarex.UI.Tabs.Theming
Imports Privarex.UI.TopBar.Theming
Imports Privarex.UI.Toasts.Theming
Imports Privarex.UI.Tooltips.Theming
Imports Privarex.UI.Tiles.Theming

Namespace Theming

    Friend NotInheritable Class ThemeAssembly

        Private ReadOnly _foundation As IMASThemeFoundation
        Private ReadOnly _families As IMASThemeFamilies

        ''' <summary>
        ''' The constructor is private, so Build is the only way to create an instance. Build passes
        ''' factory output straight here, so a factory that returns Nothing causes an
        ''' ArgumentNullException.
        ''' </summary>
        Private Sub New(foundation As IMASThemeFoundation, families As IMASThemeFamilies)
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))
            If families Is Nothing Then Throw New ArgumentNullException(NameOf(families))

            _foundation = foundation
            _families = families
        End Sub

        Friend ReadOnly Property Foundation As IMASThemeFoundation
            Get
                Return _foundation
            End Get
        End Property

        Friend ReadOnly Property Families As IMASThemeFamilies
            Get
                Return _families
            End Get
        End Property

        Friend Shared Function Build(
            foundationFactory As IThemeFoundationFactory,
            familyFactory As IThemeFamilyFactory) As ThemeAssembly

            If foundationFactory Is Nothing Then Throw New ArgumentNullException(NameOf(foundationFactory))
            If familyFactory Is Nothing Then Throw New ArgumentNullException(NameOf(familyFactory))

            ' The order is required because BuildFamilies takes the freshly built foundation as
            ' its input. Reversing these two lines would not compile.
            Dim foundation = foundationFactory.BuildFoundation()
            Dim families = familyFactory.BuildFamilies(foundation)

            Return New ThemeAssembly(foundation, families)
        End Function
    End Class
End Namespace
