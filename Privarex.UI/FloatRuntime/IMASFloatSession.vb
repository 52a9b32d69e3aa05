' Gives float content control of its own session. It can finish the session with a result, a
' cancel, a failure or a close reason, set or release the shield, read or change its pixel bounds,
' ask for a repaint, and post work to the UI thread.
Imports SkiaSharp

Namespace FloatRuntime

    Friend Interface IMASFloatSession

        ReadOnly Property Handle As DRAVOLIOFloatHandle

        Sub Accept(result As Object)
        Sub Complete(result As DRAVOLIOFloatResult, closeReason As DRAVOLIOFloatCloseReason)
        Sub Cancel()
        Sub Fail(errorMessage As String)
        Sub Close(reason As DRAVOLIOFloatCloseReason)
        Sub ReleaseShield()
        Sub SetShield(options As DRAVOLIOFloatShieldOptions)

        ReadOnly Property AvailableBoundsPx As SKRect

        ''' <summary>
        ''' Fills the ByRef rectangle and reports through its Boolean whether the bounds were
        ''' obtained.
        ''' </summary>
        Function TryGetBoundsPx(ByRef boundsPx As SKRect) As Boolean
        Function TrySetBoundsPx(boundsPx As SKRect) As Boolean
        Sub RequestInvalidate()
        Function PostToUiThread(action As Action, Optional diagnosticName As String = Nothing) As Boolean

    End Interface

End Namespace
