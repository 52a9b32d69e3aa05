Imports System

Namespace FloatRuntime

    Friend Enum DRAVOLIOFloatCategory
        ''' <summary>
        ''' Passive is zero and therefore the default category.
        ''' </summary>
        Passive
        Popup
        Menu
        Panel
        Dialog
        Picker
        Explorer
        Message
        Toast
        System
    End Enum

    '#<explain-tag>
    ''' <summary>
    ''' Describes the semantic reason why a float ended.
    ''' </summary>
    Friend Enum DRAVOLIOFloatCloseReason
        '#</explain-tag>

        Programmatic
        ''' <summary>
        ''' Programmatic, above, is zero and therefore the default reason.
        ''' </summary>
        Accepted
        Cancelled
        EscapeKey
        OutsidePointer
        Replaced
        OwnerDisposed
        CloseAll
        SystemShutdown
        ''' <summary>
        ''' Failed is 9 here but 4 in DRAVOLIOFloatResultStatus, so map it by name.
        ''' </summary>
        Failed
    End Enum

    '#<explain-tag>
    ''' <summary>
    ''' Controls the result state of a float session.
    ''' </summary>
    Friend Enum DRAVOLIOFloatResultStatus
        '#</explain-tag>

        None
        ''' <summary>
        ''' None, above, is zero. Accepted and Cancelled have the same numbers as in
        ''' DRAVOLIOFloatCloseReason.
        ''' </summary>
        Accepted
        Cancelled
        Dismissed
        Failed
    End Enum

End Namespace
