' Turns a theme context, a button personality, an intent and interaction flags into the colours
' and vertical offset used to draw a button's label and icon. It also supplies shared helpers that
' other button code uses to read interaction flags. Resolve picks a text theme in a fixed order:
' Danger intent first, then the context's button theme provider, then the app's primary text. It
' then takes the normal or the disabled pair from that theme, and any fully transparent colour is
' replaced by a foundation colour or by black. ButtonPolicyDefaults supplies the all-transparent
' surface and the inactive overlay that callers start from, plus the flag test and the priority
' order of flags.
Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Holds only shared members, and the private constructor below prevents instances.
    ''' </summary>
    Friend NotInheritable Class ButtonContentPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The value Resolve returns. It is a structure, so each caller gets its own copy to
        ''' adjust.
        ''' </summary>
        Friend Structure ButtonContentVisualResult

            Friend TextColor As SKColor
            Friend IconColor As SKColor
            Friend ContentOffsetY As Single

        End Structure

        ''' <summary>
        ''' A missing context or theme yields the fallback: transparent colours and a zero offset,
        ''' so the content is drawn invisible instead of failing. Otherwise colours come from
        ''' ResolveTextTheme and are passed through ResolveVisibleColor, and the offset comes from
        ''' ResolveContentOffsetY.
        ''' </summary>
        Friend Shared Function Resolve(ByVal ctx As DRAVOLIOThemeContext,
                                      ByVal personality As DRAVOLIOButtonPersonality,
                                      ByVal intent As DRAVOLIOButtonIntent,
                                      ByVal state As DRAVOLIOInteractionState,
                                      ByVal dpi As Single) As ButtonContentVisualResult

            Dim result As ButtonContentVisualResult = CreateFallback()

            If ctx Is Nothing Then
                Return result
            End If

            Dim app As IMASAppTheme = ctx.Theme
            If app Is Nothing Then
                Return result
            End If

            Dim textTheme As DRAVOLIOButtonTextTheme =
                ResolveTextTheme(ctx, app, personality, intent)

            ' Disabled outranks every other flag here, so a button that is both pressed and
            ' disabled still gets the disabled colours.
            If ButtonPolicyDefaults.Has(state, DRAVOLIOInteractionState.Disabled) Then
                result.TextColor =
                    ResolveVisibleColor(textTheme.DisabledText,
                                        DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText)
                result.IconColor =
                    ResolveVisibleColor(textTheme.DisabledIcon,
                                        DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText)
            Else
                ' Both text and icon fall back to the foundation PrimaryText when the chosen theme
                ' leaves them transparent.
                result.TextColor =
                    ResolveVisibleColor(textTheme.Text,
                                        DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText)
                result.IconColor =
                    ResolveVisibleColor(textTheme.Icon,
                                        DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText)
            End If

            ' The offset is decided from personality and flags alone, independent of the colours
            ' chosen above.
            result.ContentOffsetY = ResolveContentOffsetY(personality, state)

            Return result
        End Function

        ''' <summary>
        ''' Transparent content with no offset, used whenever there is no theme to resolve against.
        ''' </summary>
        Private Shared Function CreateFallback() As ButtonContentVisualResult
            Return New ButtonContentVisualResult With {
                .TextColor = SKColors.Transparent,
                .IconColor = SKColors.Transparent,
                .ContentOffsetY = 0F
            }
        End Function

        ''' <summary>
        ''' A colour counts as set when its alpha is above zero. For example, a candidate with alpha
        ''' 0 and a fallback with alpha 255 returns the fallback. If both have alpha 0 the result is
        ''' opaque black, so once a theme exists the label never vanishes for lack of a colour.
        ''' </summary>
        Private Shared Function ResolveVisibleColor(ByVal candidate As SKColor,
                                                   ByVal fallback As SKColor) As SKColor
            If candidate.Alpha > 0 Then
                Return candidate
            End If

            If fallback.Alpha > 0 Then
                Return fallback
            End If

            Return SKColors.Black
        End Function

        ''' <summary>
        ''' Danger intent skips the button theme provider entirely and builds a theme from the
        ''' foundation InverseText and DisabledText colours. Every other intent asks the provider,
        ''' and if the context has no provider it uses PrimaryText and DisabledText.
        ''' </summary>
        Private Shared Function ResolveTextTheme(ByVal ctx As DRAVOLIOThemeContext,
                                                ByVal app As IMASAppTheme,
                                                ByVal personality As DRAVOLIOButtonPersonality,
                                                ByVal intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonTextTheme

            If intent = DRAVOLIOButtonIntent.Danger Then
                Return New DRAVOLIOButtonTextTheme(
                    DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText,
                    DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText,
                    DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText,
                    DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText)
            End If

            Dim provider As IMASButtonTheme = ctx.ButtonTheme
            If provider IsNot Nothing Then
                Return provider.Text(personality, intent)
            End If

            Return New DRAVOLIOButtonTextTheme(
                DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText,
                DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText,
                DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText,
                DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText)
        End Function

        ''' <summary>
        ''' Worked cases: Pressed on a Tal button gives 0.35, and Pressed on any other personality
        ''' gives 0.75. Pressed together with Disabled gives 0, because Disabled is checked first.
        ''' Hover or focus alone also gives 0.
        ''' </summary>
        Private Shared Function ResolveContentOffsetY(ByVal personality As DRAVOLIOButtonPersonality,
                                                      ByVal state As DRAVOLIOInteractionState) As Single
            If ButtonPolicyDefaults.Has(state, DRAVOLIOInteractionState.Disabled) Then
                Return 0F
            End If

            If ButtonPolicyDefaults.Has(state, DRAVOLIOInteractionState.Pressed) Then
                If personality = DRAVOLIOButtonPersonality.Tal Then
                    Return 0.35F
                End If

                Return 0.75F
            End If

            Return 0F
        End Function

    End Class

    ''' <summary>
    ''' Shared defaults and flag helpers used by the content policy and by the render-spec resolver.
    ''' </summary>
    Friend NotInheritable Class ButtonPolicyDefaults

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every one of the nine colour slots is transparent. The resolver uses this as the surface
        ''' before a theme is applied.
        ''' </summary>
        Friend Shared Function TransparentSurface() As DRAVOLIOButtonSurfaceTheme
            Return New DRAVOLIOButtonSurfaceTheme(
                SKColors.Transparent,
                SKColors.Transparent,
                SKColors.Transparent,
                SKColors.Transparent,
                SKColors.Transparent,
                SKColors.Transparent,
                SKColors.Transparent,
                SKColors.Transparent,
                SKColors.Transparent)
        End Function

        ''' <summary>
        ''' Fill and ring are both switched off and the state is None, so this overlay draws
        ''' nothing. It serves as the starting overlay when no theme is available.
        ''' </summary>
        Friend Shared Function EmptyOverlaySpec() As DRAVOLIOVisualInteractionOverlaySpec
            Return New DRAVOLIOVisualInteractionOverlaySpec With {
                .FillEnabled = False,
                .RingEnabled = False,
                .Fill = SKColors.Transparent,
                .Ring = SKColors.Transparent,
                .FillBlendMode = SKBlendMode.SrcOver,
                .ExtraFillInsetPx = 0F,
                .ExtraRingInsetPx = 0F,
                .Shape = DRAVOLIOVisualInteractionOverlayShape.Closed,
                .State = DRAVOLIOInteractionState.None
            }
        End Function

        ''' <summary>
        ''' True only when every bit of flag is present in state. For example, Hovered|Pressed
        ''' tested against Pressed is true, and a flag made of several bits needs all of them.
        ''' </summary>
        Friend Shared Function Has(ByVal state As DRAVOLIOInteractionState, ByVal flag As DRAVOLIOInteractionState) As Boolean
            Return (state And flag) = flag
        End Function

        ''' <summary>
        ''' Reduces a combined flag set to one state, using the priority Disabled, Pressed,
        ''' Selected, Hovered, Focused. For example, Hovered|Focused|Pressed gives Pressed.
        ''' </summary>
        Friend Shared Function DominantState(ByVal state As DRAVOLIOInteractionState) As DRAVOLIOInteractionState
            If Has(state, DRAVOLIOInteractionState.Disabled) Then
                Return DRAVOLIOInteractionState.Disabled
            ElseIf Has(state, DRAVOLIOInteractionState.Pressed) Then
                Return DRAVOLIOInteractionState.Pressed
            ElseIf Has(state, DRAVOLIOInteractionState.Selected) Then
                Return DRAVOLIOInteractionState.Selected
            ElseIf Has(state, DRAVOLIOInteractionState.Hovered) Then
                Return DRAVOLIOInteractionState.Hovered
            ElseIf Has(state, DRAVOLIOInteractionState.Focused) Then
                Return DRAVOLIOInteractionState.Focused
            Else
                Return DRAVOLIOInteractionState.None
            End If
        End Function

        ''' <summary>
        ''' True when some flag other than Disabled dominates. Hovered gives true, no flags give
        ''' false, and Disabled|Hovered gives false because Disabled dominates.
        ''' </summary>
        Friend Shared Function IsInteractive(ByVal state As DRAVOLIOInteractionState) As Boolean
            Dim dominant As DRAVOLIOInteractionState = DominantState(state)
            Return dominant <> DRAVOLIOInteractionState.None AndAlso Not (dominant = DRAVOLIOInteractionState.Disabled)
        End Function
    End Class

End Namespace
