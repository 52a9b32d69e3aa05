' Holds how a float is placed and animated: where it sits, its open and close transitions, timing,
' easing and background dimming. Clone copies every setting so each float can adjust its own copy.
Namespace FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatPresentation

    Friend Property Placement As DRAVOLIOFloatPlacement = DRAVOLIOFloatPlacement.Center
    Friend Property Transition As DRAVOLIOFloatTransitionKind = DRAVOLIOFloatTransitionKind.Fade
    ''' <summary>
    ''' The default transition length is 180 milliseconds.
    ''' </summary>
    Friend Property DurationMs As Integer = 180
    Friend Property Easing As DRAVOLIOFloatEasing = DRAVOLIOFloatEasing.Standard
    Friend Property DimBackground As Boolean = False
    ''' <summary>
    ''' The dim opacity has a default of 0.32 and is kept whether or not DimBackground is on.
    ''' </summary>
    Friend Property DimOpacity As Single = 0.32F

    Friend Property CloseTransition As DRAVOLIOFloatTransitionKind = DRAVOLIOFloatTransitionKind.Fade
    Friend Property TransitionOrigin As DRAVOLIOFloatTransitionOriginKind = DRAVOLIOFloatTransitionOriginKind.Auto

    ''' <summary>
    ''' A field-by-field copy. All members are value types, so the copy shares nothing with the
    ''' source.
    ''' </summary>
    Friend Function Clone() As DRAVOLIOFloatPresentation
        Return New DRAVOLIOFloatPresentation() With {
            .Placement = Placement,
            .Transition = Transition,
            .DurationMs = DurationMs,
            .Easing = Easing,
            .DimBackground = DimBackground,
            .DimOpacity = DimOpacity,
            .CloseTransition = CloseTransition,
            .TransitionOrigin = TransitionOrigin
        }
    End Function

End Class
End Namespace
