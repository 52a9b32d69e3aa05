Imports SkiaSharp

Namespace Controls
    ''' <summary>
    ''' Child placement of DRAVOLIOOperationProgressBox, in logical units: title row, progress bar,
    ''' status row, stacked top to bottom.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOperationProgressBoxLayoutPlan
        Friend ReadOnly Property TitleBounds As SKRect
        Friend ReadOnly Property ProgressBounds As SKRect
        Friend ReadOnly Property StatusBounds As SKRect

        Friend Sub New(titleBounds As SKRect, progressBounds As SKRect, statusBounds As SKRect)
            Me.TitleBounds = titleBounds
            Me.ProgressBounds = progressBounds
            Me.StatusBounds = statusBounds
        End Sub
    End Class
End Namespace
