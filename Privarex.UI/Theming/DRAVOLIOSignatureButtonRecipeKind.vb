Namespace Theming
    Friend Enum DRAVOLIOSignatureButtonRecipeKind
        ''' <summary>
        ''' Dravolio is member zero, the recipe that an unassigned value selects.
        ''' </summary>
        Dravolio
        Tal
    End Enum
End Namespace
