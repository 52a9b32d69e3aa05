Namespace FormValidation

    ''' <summary>
    ''' Outcome status for a form validation pass or submit execution.
    ''' </summary>
    Friend Enum DRAVOLIOFormValidationStatus
        ''' <summary>
        ''' Unknown is zero and separate from Ready and Valid, so a pass that never ran is not taken
        ''' as valid.
        ''' </summary>
        Unknown
        Ready
        Valid
        Invalid
        MissingField
        MissingFieldReader
        MissingCommandRegistry
        SubmissionBlocked
        Submitted
        Failed
    End Enum

End Namespace
