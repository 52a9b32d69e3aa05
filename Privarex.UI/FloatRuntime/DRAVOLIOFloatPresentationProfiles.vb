' Builds preset presentation settings for floating surfaces. Each factory returns a new
' DRAVOLIOFloatPresentation with a placement, open and close transition flags combined with Or, a
' duration in milliseconds, an easing, a background dim setting and a transition origin. ForKey is
' the lookup entry point and maps a float key string onto one of these factories. Modal and Drawer
' take arguments that are normalized before use, and ClampOpacity keeps Modal's dim opacity within
' 0 to 1. No state is shared between calls, so a caller can change a returned object without
' affecting later presets.
Namespace FloatRuntime

Friend NotInheritable Class DRAVOLIOFloatPresentationProfiles

    ''' <summary>
    ''' Private so the class is used only through its shared factories and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Centered dialog preset and the only one here that takes its dim opacity from the caller. The
    ''' value goes through ClampOpacity, so Modal(1.4F) dims at 1.0 and Modal(Single.NaN) falls back
    ''' to 0.32.
    ''' </summary>
    Friend Shared Function Modal(Optional dimOpacity As Single = 0.32F) As DRAVOLIOFloatPresentation
        Return New DRAVOLIOFloatPresentation() With {
            .Placement = DRAVOLIOFloatPlacement.Center,
            .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
            .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
            .DurationMs = 180,
            .Easing = DRAVOLIOFloatEasing.Standard,
            .DimBackground = True,
            .DimOpacity = ClampOpacity(dimOpacity),
            .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.BoundsCenter
        }
    End Function

    ''' <summary>
    ''' Uses the same centered fade-and-scale motion as Modal but runs shorter and does not dim, so
    ''' the content behind stays fully visible.
    ''' </summary>
    Friend Shared Function Progress() As DRAVOLIOFloatPresentation
        Return New DRAVOLIOFloatPresentation() With {
            .Placement = DRAVOLIOFloatPlacement.Center,
            .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
            .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
            .DurationMs = 120,
            .Easing = DRAVOLIOFloatEasing.Standard,
            .DimBackground = False,
            .DimOpacity = 0.0F,
            .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.BoundsCenter
        }
    End Function

    ''' <summary>
    ''' Fullscreen placement with a bottom-center origin, and the slide-from-bottom flag is used
    ''' both when opening and when closing.
    ''' </summary>
    Friend Shared Function Toast() As DRAVOLIOFloatPresentation
        Return New DRAVOLIOFloatPresentation() With {
            .Placement = DRAVOLIOFloatPlacement.Fullscreen,
            .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.SlideFromBottom,
            .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.SlideFromBottom,
            .DurationMs = 120,
            .Easing = DRAVOLIOFloatEasing.Decelerate,
            .DimBackground = False,
            .DimOpacity = 0.0F,
            .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.BoundsBottomCenter
        }
    End Function

    ''' <summary>
    ''' The only preset whose close transition differs from its open one. It opens with fade and
    ''' scale, closes with fade alone, and grows from the top center of its anchor.
    ''' </summary>
    Friend Shared Function Tooltip() As DRAVOLIOFloatPresentation
        Return New DRAVOLIOFloatPresentation() With {
            .Placement = DRAVOLIOFloatPlacement.Fullscreen,
            .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
            .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
            .DurationMs = 90,
            .Easing = DRAVOLIOFloatEasing.Decelerate,
            .DimBackground = False,
            .DimOpacity = 0.0F,
            .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.AnchorTopCenter
        }
    End Function

    ''' <summary>
    ''' Combines fade, scale and slide-from-top and grows from the anchor's bottom-left corner.
    ''' ForKey also falls back to this preset for any key it does not recognize.
    ''' </summary>
    Friend Shared Function AnchoredDropDownMenu() As DRAVOLIOFloatPresentation
        Return New DRAVOLIOFloatPresentation() With {
            .Placement = DRAVOLIOFloatPlacement.Fullscreen,
            .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale Or DRAVOLIOFloatTransitionKind.SlideFromTop,
            .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale Or DRAVOLIOFloatTransitionKind.SlideFromTop,
            .DurationMs = 150,
            .Easing = DRAVOLIOFloatEasing.Decelerate,
            .DimBackground = False,
            .DimOpacity = 0.0F,
            .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.AnchorBottomLeft
        }
    End Function

    Friend Shared Function AnchoredContextMenu() As DRAVOLIOFloatPresentation
        Return New DRAVOLIOFloatPresentation() With {
            .Placement = DRAVOLIOFloatPlacement.Fullscreen,
            .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
            .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
            .DurationMs = 130,
            .Easing = DRAVOLIOFloatEasing.Decelerate,
            .DimBackground = False,
            .DimOpacity = 0.0F,
            .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft
        }
    End Function

    ''' <summary>
    ''' Any placement other than DockLeft, Center included, is treated as DockRight, so a drawer
    ''' always docks to one side. Drawer(DockLeft) slides in from the left with origin
    ''' BoundsLeftCenter. Drawer(Center) resolves to DockRight, SlideFromRight and
    ''' BoundsRightCenter. The dim opacity is fixed at 0.22 and does not go through ClampOpacity.
    ''' </summary>
    Friend Shared Function Drawer(
        Optional placement As DRAVOLIOFloatPlacement = DRAVOLIOFloatPlacement.DockRight) As DRAVOLIOFloatPresentation

        Dim resolvedPlacement As DRAVOLIOFloatPlacement =
            If(placement = DRAVOLIOFloatPlacement.DockLeft,
               DRAVOLIOFloatPlacement.DockLeft,
               DRAVOLIOFloatPlacement.DockRight)

        Dim isLeftDrawer As Boolean =
            resolvedPlacement = DRAVOLIOFloatPlacement.DockLeft

        Dim slideTransition As DRAVOLIOFloatTransitionKind =
            If(resolvedPlacement = DRAVOLIOFloatPlacement.DockLeft,
               DRAVOLIOFloatTransitionKind.SlideFromLeft,
               DRAVOLIOFloatTransitionKind.SlideFromRight)

        Dim transitionOrigin As DRAVOLIOFloatTransitionOriginKind =
            If(isLeftDrawer,
               DRAVOLIOFloatTransitionOriginKind.BoundsLeftCenter,
               DRAVOLIOFloatTransitionOriginKind.BoundsRightCenter)

        Return New DRAVOLIOFloatPresentation() With {
            .Placement = resolvedPlacement,
            .Transition = DRAVOLIOFloatTransitionKind.Fade Or slideTransition,
            .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or slideTransition,
            .DurationMs = 170,
            .Easing = DRAVOLIOFloatEasing.Decelerate,
            .DimBackground = True,
            .DimOpacity = 0.22F,
            .TransitionOrigin = transitionOrigin
        }
    End Function

    ''' <summary>
    ''' Uses ExplicitBounds placement and a top-center origin. ForKey returns this preset for
    ''' popovers, drop-down lists and the date and time picker surfaces.
    ''' </summary>
    Friend Shared Function DropDownList() As DRAVOLIOFloatPresentation
        Return New DRAVOLIOFloatPresentation() With {
            .Placement = DRAVOLIOFloatPlacement.ExplicitBounds,
            .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale Or DRAVOLIOFloatTransitionKind.SlideFromTop,
            .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale Or DRAVOLIOFloatTransitionKind.SlideFromTop,
            .DurationMs = 120,
            .Easing = DRAVOLIOFloatEasing.Decelerate,
            .DimBackground = False,
            .DimOpacity = 0.0F,
            .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.BoundsTopCenter
        }
    End Function

    ''' <summary>
    ''' A null key becomes an empty string, and surrounding whitespace is trimmed before matching,
    ''' so " DRAVOLIO.Toast " still selects Toast. The drawer key always gets a right-docked drawer.
    ''' </summary>
    Friend Shared Function ForKey(floatKey As String) As DRAVOLIOFloatPresentation
        Select Case (If(floatKey, String.Empty)).Trim()
            Case "DRAVOLIO.ContextMenu"
                Return AnchoredContextMenu()

            Case "DRAVOLIO.MenuBar.DropDownMenu"
                Return AnchoredDropDownMenu()

            Case "DRAVOLIO.Popover",
                 "DRAVOLIO.DropDownList",
                 "DRAVOLIO.DatePicker.Calendar",
                 "DRAVOLIO.TimePicker.Clock"
                Return DropDownList()

            Case "DRAVOLIO.Drawer"
                Return Drawer(DRAVOLIOFloatPlacement.DockRight)

            Case "DRAVOLIO.Tooltip"
                Return Tooltip()

            Case "DRAVOLIO.Toast"
                Return Toast()

            Case "DRAVOLIO.Progress"
                Return Progress()

            ' Unknown, empty or null keys get the anchored drop-down menu preset, not an error or
            ' Nothing.
            Case Else
                Return AnchoredDropDownMenu()
        End Select
    End Function

    ''' <summary>
    ''' Keeps a dim opacity within 0 to 1: -0.5 becomes 0, 2.0 becomes 1, and 0.4 is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function ClampOpacity(value As Single) As Single
        ' Non-finite input falls back to 0.32, the same value as Modal's default. Positive
        ' infinity also takes this path and is not clamped to 1.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 0.32F
        End If

        If value < 0.0F Then Return 0.0F
        If value > 1.0F Then Return 1.0F
        Return value
    End Function

End Class

End Namespace
