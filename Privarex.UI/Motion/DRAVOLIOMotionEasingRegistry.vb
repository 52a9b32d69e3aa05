Namespace Motion

    ''' <summary>
    ''' Each field is assigned once from the matching DRAVOLIOEasing member when the module is first
    ''' used. Being ReadOnly, the field itself is never reassigned after that.
    ''' </summary>
    Module DRAVOLIOMotionEasingRegistry

        Public ReadOnly [Default] As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.Default

        Public ReadOnly StationaryFast As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.StationaryFast

        Public ReadOnly StationaryNormal As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.StationaryNormal

        Public ReadOnly StationarySlow As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.StationarySlow

        Public ReadOnly EmphasizedEasing As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.EmphasizedEasing

        Public ReadOnly LiquidEmphasized As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.LiquidEmphasized

        Public ReadOnly LiquidSingleCurve As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.LiquidSingleCurve

        Public ReadOnly CriticallyDamped As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.CriticallyDamped

        Public ReadOnly MenuButtonMorphEase As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.MenuButtonMorph

        Public ReadOnly MenuButtonPathEase As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.MenuButtonPath

        Public ReadOnly MenuButtonColorEase As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.MenuButtonColor

        Public ReadOnly MenuButtonRotationEase As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.MenuButtonRotation

        Public ReadOnly MenuButtonCloseFadeEase As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.MenuButtonCloseFade

        Public ReadOnly MenuButtonTransparentContainerMorphEase As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.MenuButtonTransparentContainerMorph

        ''' <summary>
        ''' This is the only member here typed as a DRAVOLIOMotionToken taken from DRAVOLIOMotion rather than
        ''' a DRAVOLIOEasingDefinition from DRAVOLIOEasing.
        ''' </summary>
        Public ReadOnly MenuButtonMorphCloseMotion As DRAVOLIOMotionToken =
            DRAVOLIOMotion.MenuButtonMorphCloseMotion

        Public ReadOnly Standard As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.Standard

        Public ReadOnly StandardAccelerate As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.StandardAccelerate

        Public ReadOnly StandardDecelerate As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.StandardDecelerate

        Public ReadOnly UndoClearHistory As DRAVOLIOEasingDefinition =
            DRAVOLIOEasing.UndoClearHistory

        ''' <summary>
        ''' Forwards to DRAVOLIOEasing.ValidateRegisteredEasings and adds no checks of its own.
        ''' </summary>
        Public Sub Validate()
            DRAVOLIOEasing.ValidateRegisteredEasings()
        End Sub
    End Module

End Namespace
