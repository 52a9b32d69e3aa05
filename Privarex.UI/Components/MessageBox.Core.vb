' Declares message box kind, result and company icon mode enums; each starts with None at zero,
' and Error is bracketed because it is a Visual Basic keyword.
Imports SkiaSharp

Namespace Components
    Friend Enum MessageBoxKind
        None
        Information
        Success
        Warning
        [Error]
        Question
        Security
        Delete
    End Enum

    Friend Enum MessageBoxResult
        None
        OK
        Cancel
        Yes
        No
        Retry
        Abort
        Ignore
        Close
    End Enum

    Friend Enum MessageBoxCompanyIconMode
        None
        ReserveSpace
        ShowFallback
        ShowImage
    End Enum
End Namespace
