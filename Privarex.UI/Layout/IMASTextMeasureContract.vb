Namespace Layout

    '#<explain-tag>
    ''' <summary>
    ''' Describes a text measurement contract for layout-owned size calculations.
    ''' </summary>
    Friend Interface IMASTextMeasureContract
        '#</explain-tag>

        Function MeasureText(request As DRAVOLIOTextMeasureRequest) As DRAVOLIOTextMeasureResult

    End Interface

End Namespace
