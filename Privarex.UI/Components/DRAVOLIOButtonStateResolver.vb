' Gathers everything needed to draw one button frame into a single ButtonStateRenderSpec. It
' converts the button state plus selection into a normalized interaction state and fills the spec
' with transparent, inactive defaults. When the theme context, its theme and the component
' contract are all present, it takes surface, colours, overlay, shadow rectangle and content
' offset from ButtonVisualPolicy.
Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOButtonStateResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The interaction fields always hold the locally normalized state; all other fields either
        ''' keep their defaults or are copied from ButtonVisualPolicy.
        ''' </summary>
        Friend Structure ButtonStateRenderSpec

            Friend DRAVOLIOVisualInteractionState As DRAVOLIOInteractionState
            Friend InteractionStateSet As DRAVOLIOInteractionStateSet
            Friend Surface As DRAVOLIOButtonSurfaceTheme
            Friend TextColor As SKColor
            Friend IconColor As SKColor
            Friend Overlay As DRAVOLIOVisualInteractionOverlaySpec
            Friend ShadowRect As SKRect
            Friend ContentOffsetY As Single

        End Structure

        Friend Shared Function ResolveRenderSpec(ByVal ctx As DRAVOLIOThemeContext,
                                                ByVal personality As DRAVOLIOButtonPersonality,
                                                ByVal intent As DRAVOLIOButtonIntent,
                                                ByVal isDefault As Boolean,
                                                ByVal state As DRAVOLIOButtonState,
                                                ByVal contract As DRAVOLIOResolvedComponentContract,
                                                ByVal isSelected As Boolean,
                                                ByVal baseRect As SKRect,
                                                ByVal dpi As Single) As ButtonStateRenderSpec

            ' NormalizeState is applied to the combined flags, and the normalized value is what
            ' the spec exposes. ButtonVisualPolicy is handed the raw DRAVOLIOButtonState instead.
            Dim dravolioVisualState As DRAVOLIOInteractionState = _
                DRAVOLIOInteractionResolver.NormalizeState(state.ToDRAVOLIOInteractionState(isSelected))

            Dim spec As New ButtonStateRenderSpec()
            spec.DRAVOLIOVisualInteractionState = dravolioVisualState
            spec.InteractionStateSet = New DRAVOLIOInteractionStateSet(dravolioVisualState)
            spec.Surface = ButtonPolicyDefaults.TransparentSurface()
            spec.TextColor = SKColors.Transparent
            spec.IconColor = SKColors.Transparent
            spec.Overlay = ButtonPolicyDefaults.EmptyOverlaySpec()
            ' The shadow rectangle defaults to the base rectangle rather than an empty one, so
            ' callers always get usable geometry.
            spec.ShadowRect = baseRect
            spec.ContentOffsetY = 0F

            ' With any of the three inputs missing, the spec still carries the interaction state
            ' but draws nothing visible.
            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse contract Is Nothing Then
                Return spec
            End If

            contract.AssertConsumable()

            Dim visual As ButtonVisualPolicy.ButtonVisualResult =
                ButtonVisualPolicy.Resolve(ctx, personality, intent, isDefault, state,
                                           contract, isSelected, baseRect, dpi)

            ' Only the visual fields are overwritten; the interaction fields set above stay as
            ' they were.
            spec.Surface = visual.Surface
            spec.TextColor = visual.TextColor
            spec.IconColor = visual.IconColor
            spec.Overlay = visual.Overlay
            spec.ShadowRect = visual.ShadowRect
            spec.ContentOffsetY = visual.ContentOffsetY
            Return spec

        End Function

    End Class

End Namespace
