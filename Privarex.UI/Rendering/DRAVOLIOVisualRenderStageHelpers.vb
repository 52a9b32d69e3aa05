' Declares visual component shadow ownership statuses and the rectangles, opacity and remaining
' ratio laid out for one toast.
Namespace Rendering

    Friend Enum DRAVOLIOVisualComponentShadowOwnershipStatus
        ''' <summary>
        ''' Closed is 0 here, so a default value reports closed ownership rather than a block.
        ''' </summary>
        Closed
        BlockedByLocalBlurredShadow
        BlockedByLocalFlatShadow
        BlockedByMissingShadowSystemGateway
    End Enum

    Friend Structure DRAVOLIOToastLayoutInfo
        Friend ToastId As Integer
        Friend PanelRectPx As SkiaSharp.SKRect
        Friend AccentRectPx As SkiaSharp.SKRect
        Friend TitleRectPx As SkiaSharp.SKRect
        Friend MessageRectPx As SkiaSharp.SKRect
        Friend ActionRectPx As SkiaSharp.SKRect
        Friend UndoRectPx As SkiaSharp.SKRect
        Friend CloseRectPx As SkiaSharp.SKRect
        Friend LifetimeBarRectPx As SkiaSharp.SKRect
        Friend Opacity As Single
        Friend RemainingRatio As Single
    End Structure

End Namespace
