' Lists control architecture validation states, with Unknown as the zero default.
Namespace Controls
    Friend Enum DRAVOLIOControlArchitectureValidationState
        Unknown
        ContractResolved
        MissingRegistration
        InvalidContract
    End Enum
End Namespace
