Namespace FormValidation

    Friend Enum DRAVOLIOFormFieldKind
        ''' <summary>
        ''' Text through List match DRAVOLIOViewModelBindingKind in name and value, 0 to 3.
        ''' </summary>
        Text
        Enabled
        Selection
        List
        BooleanValue
        Number
        Custom
    End Enum

End Namespace
