Namespace FloatRuntime

''' <summary>
''' Whether a float took a pointer move and whether its visual changed, so the host repaints only
''' when needed.
''' </summary>
Friend Structure DRAVOLIOFloatPointerMoveRoutingResult

    Friend ReadOnly Property Handled As Boolean
    Friend ReadOnly Property VisualChanged As Boolean

    Private Sub New(handled As Boolean, visualChanged As Boolean)
        Me.Handled = handled
        Me.VisualChanged = visualChanged
    End Sub

    Friend Shared Function NotHandled() As DRAVOLIOFloatPointerMoveRoutingResult
        Return New DRAVOLIOFloatPointerMoveRoutingResult(False, False)
    End Function

    Friend Shared Function HandledResult(changed As Boolean) As DRAVOLIOFloatPointerMoveRoutingResult
        Return New DRAVOLIOFloatPointerMoveRoutingResult(True, changed)
    End Function

End Structure

End Namespace
