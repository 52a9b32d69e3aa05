Namespace DataBinding

    Friend Enum DRAVOLIOViewModelBindingKind
        ''' <summary>
        ''' Text through List use the same names and values 0 to 3 as DRAVOLIOFormFieldKind.
        ''' </summary>
        Text
        Enabled
        Selection
        List
        Command
    End Enum

End Namespace
