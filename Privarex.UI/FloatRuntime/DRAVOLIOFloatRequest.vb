Imports SkiaSharp

Namespace FloatRuntime

''' <summary>
''' What a caller asks the float runtime to show. Requested values left unset fall back to the
''' registered descriptor's defaults when the request is resolved.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatRequest

    Friend Property FloatKey As String = String.Empty
    Friend Property OwnerKey As String = String.Empty
    Friend Property Content As IMASFloatContent
    Friend Property ParentHandle As DRAVOLIOFloatHandle

    Friend Property RequestedSlot As DRAVOLIOFloatSlot?
    Friend Property RequestedScope As DRAVOLIOFloatScope?
    Friend Property RequestedLayer As DRAVOLIOFloatLayerLevel?
    Friend Property RequestedPresentation As DRAVOLIOFloatPresentation
    Friend Property ShowPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.FailIfOccupied
    Friend Property Shield As DRAVOLIOFloatShieldOptions

    Friend Property AnchorRectPx As SKRect = SKRect.Empty
    Friend Property AvailableBoundsPx As SKRect = SKRect.Empty
    Friend Property InitialBoundsPx As SKRect = SKRect.Empty

    Friend Property OnOpened As Action(Of DRAVOLIOFloatHandle)
    Friend Property OnClosed As Action(Of DRAVOLIOFloatClosedEventArgs)

    ''' <summary>
    ''' Always derived from OwnerKey, so the two never disagree.
    ''' </summary>
    Friend ReadOnly Property OwnerToken As DRAVOLIOFloatOwnerToken
        Get
            Return DRAVOLIOFloatOwnerToken.FromKey(OwnerKey)
        End Get
    End Property

End Class

End Namespace
