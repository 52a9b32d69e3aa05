' Overlay outlines: closed, open on some sides, or a left, middle or right segment.
Namespace General

    Friend Enum DRAVOLIOVisualInteractionOverlayShape
        Closed
        OpenSides
        OpenTop
        OpenBottom
        SegmentLeft
        SegmentMiddle
        SegmentRight
    End Enum

End Namespace
