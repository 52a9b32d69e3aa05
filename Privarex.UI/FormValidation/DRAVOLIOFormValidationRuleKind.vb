' Validation rule kinds: Required at 0, or Custom.
Namespace FormValidation

    Friend Enum DRAVOLIOFormValidationRuleKind
        Required
        Custom
    End Enum

End Namespace
