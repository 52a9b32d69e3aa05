Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Selector item family theme; it copies the four parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class SelectorItemTheme
        Implements IMASSelectorItemTheme

        ''' <summary>
        ''' Only the recipe reference is checked. SelectorItemThemeRecipe already rejects Nothing
        ''' parts, so Title, Core, Chip and Badge are all set once this constructor returns.
        ''' </summary>
        Friend Sub New(recipe As SelectorItemThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Title = recipe.Title
            _Core = recipe.Core
            _Chip = recipe.Chip
            _Badge = recipe.Badge
        End Sub

        ''' <summary>
        ''' The backing fields are assigned only in the constructor. The interface members expose
        ''' them read-only.
        ''' </summary>
        Public ReadOnly Property Title As DRAVOLIOSelectorItemTitleTheme Implements IMASSelectorItemTheme.Title
        Public ReadOnly Property Core As DRAVOLIOSelectorItemCoreTheme Implements IMASSelectorItemTheme.Core
        Public ReadOnly Property Chip As DRAVOLIOSelectorItemChipTheme Implements IMASSelectorItemTheme.Chip
        Public ReadOnly Property Badge As DRAVOLIOSelectorItemBadgeTheme Implements IMASSelectorItemTheme.Badge

    End Class
End Namespace
