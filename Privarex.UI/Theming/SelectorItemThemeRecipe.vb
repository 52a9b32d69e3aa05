Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The four selector item parts; none may be Nothing.
    ''' </summary>
    Friend NotInheritable Class SelectorItemThemeRecipe

        ''' <summary>
        ''' All four parts are required, because SelectorItemTheme reads each one without checking
        ''' again.
        ''' </summary>
        Friend Sub New(title As DRAVOLIOSelectorItemTitleTheme,
                       core As DRAVOLIOSelectorItemCoreTheme,
                       chip As DRAVOLIOSelectorItemChipTheme,
                       badge As DRAVOLIOSelectorItemBadgeTheme)
            ' The checks run in parameter order. With core and badge both Nothing, the exception
            ' names core, and nothing is stored.
            If title Is Nothing Then Throw New ArgumentNullException(NameOf(title))
            If core Is Nothing Then Throw New ArgumentNullException(NameOf(core))
            If chip Is Nothing Then Throw New ArgumentNullException(NameOf(chip))
            If badge Is Nothing Then Throw New ArgumentNullException(NameOf(badge))
            ' Assignment begins only after every check passes, so every field is set or the recipe
            ' is never built.
            _Title = title
            _Core = core
            _Chip = chip
            _Badge = badge
        End Sub

        ''' <summary>
        ''' The constructor is the only writer of these properties, so a built recipe never returns
        ''' Nothing from them.
        ''' </summary>
        Friend ReadOnly Property Title As DRAVOLIOSelectorItemTitleTheme
        Friend ReadOnly Property Core As DRAVOLIOSelectorItemCoreTheme
        Friend ReadOnly Property Chip As DRAVOLIOSelectorItemChipTheme
        Friend ReadOnly Property Badge As DRAVOLIOSelectorItemBadgeTheme

    End Class
End Namespace
