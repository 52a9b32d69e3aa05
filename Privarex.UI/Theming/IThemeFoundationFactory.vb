' Builds a theme foundation with no inputs; its result feeds IThemeFamilyFactory.BuildFamilies.
Namespace Theming
    Friend Interface IThemeFoundationFactory
        Function BuildFoundation() As IMASThemeFoundation
    End Interface
End Namespace
