' Builds the theme families from an already built theme foundation.
Namespace Theming
    Friend Interface IThemeFamilyFactory
        Function BuildFamilies(foundation As IMASThemeFoundation) As IMASThemeFamilies
    End Interface
End Namespace
