Namespace Controls
    ''' <summary>
    ''' A control that supplies its own tooltip text. DRAVOLIOTooltipCoordinator reads Tooltip on
    ''' every hover, so changes show without registering again.
    ''' </summary>
    Friend Interface IMASTooltipProvider
        Property Tooltip As String
    End Interface
End Namespace
