Namespace FloatRuntime

''' <summary>
''' Which input a float's content takes and how pointer presses outside it and Escape are treated.
''' </summary>
Friend Interface IMASFloatInputPolicy
    ReadOnly Property AcceptsPointerInput As Boolean
    ReadOnly Property AcceptsKeyboardInput As Boolean
    ReadOnly Property AcceptsTextInput As Boolean
    ReadOnly Property CloseOnOutsidePointer As Boolean
    ReadOnly Property SwallowOutsidePointer As Boolean
    ReadOnly Property CloseOnEscape As Boolean
End Interface

End Namespace
