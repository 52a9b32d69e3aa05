' A single toast panel recipe, AcrylicBase, set to 1, so value zero names no member.
Namespace Theming
    Friend Enum ToastPanelRecipe
        AcrylicBase = 1
    End Enum
End Namespace
