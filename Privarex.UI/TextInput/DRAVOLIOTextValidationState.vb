' Public validation states for text input, with fixed values running from None at 0 to Error at 4.
Namespace TextInput
Public Enum DRAVOLIOTextValidationState
    None = 0
    Information = 1
    Success = 2
    Warning = 3
    [Error] = 4
End Enum
End Namespace
