Namespace DataBinding

    ''' <summary>
    ''' Outcome status for one ViewModel binding application attempt.
    ''' </summary>
    Friend Enum DRAVOLIOViewModelBindingStatus
        ''' <summary>
        ''' Ready is zero, so an outcome never assigned reads as Ready. Record failures explicitly.
        ''' </summary>
        Ready
        MissingSource
        MissingSourcePath
        MissingTarget
        MissingTargetWriter
        MissingTargetReader
        MissingCommandRegistry
        Failed
    End Enum

End Namespace
