' Maps semantic spacing steps to fixed base lengths (4, 8, 12, 16 and 24) and multiplies those, or
' caller-supplied lengths, by scale factors read from a normalized size profile. Resolve and both
' inset builders all go through ResolveBase. ResolveBase first passes the step through Normalize,
' so an undefined enum value resolves to zero. The single-length scale helpers pass their input
' through the safe-number guard before scaling, so a negative, NaN or infinite value becomes 0
' instead of being carried into the result.
Option Explicit On
Option Strict On
Option Infer Off

Namespace Layout

    ''' <summary>
    ''' Resolves semantic layout spacing into concrete physical DIP/pt.
    ''' This is layout policy only; painters must consume resolved physical values,
    ''' not the semantic DRAVOLIOLayoutSpacing token directly.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSpacingResolver
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gives the unscaled length for a step, for example Medium gives 12. None has no case of
        ''' its own, so it reaches Case Else and gives 0, as does any value that Normalize turns
        ''' into None.
        ''' </summary>
        Friend Shared Function ResolveBase(space As DRAVOLIOLayoutSpacing) As Single
            Select Case Normalize(space)
                Case DRAVOLIOLayoutSpacing.Tight : Return 4.0F
                Case DRAVOLIOLayoutSpacing.Small : Return 8.0F
                Case DRAVOLIOLayoutSpacing.Medium : Return 12.0F
                Case DRAVOLIOLayoutSpacing.Large : Return 16.0F
                Case DRAVOLIOLayoutSpacing.Spacious : Return 24.0F
                Case Else : Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' Spacing is scaled by the profile's gap factor, not its width or height factor. For
        ''' example, Medium with a GapScale of 1.25 gives 12 × 1.25 = 15.
        ''' </summary>
        Friend Shared Function Resolve(space As DRAVOLIOLayoutSpacing, profile As DRAVOLIOSizeProfile) As Single
            Return ResolveBase(space) * DRAVOLIOSizeProfile.Normalize(profile).GapScale
        End Function

        Friend Shared Function ResolveInsetBase(space As DRAVOLIOLayoutSpacing) As DRAVOLIOLayoutInset
            ' Uses the single-value DRAVOLIOLayoutInset constructor, so all four sides get the same
            ' unscaled step.
            Return New DRAVOLIOLayoutInset(ResolveBase(space))
        End Function

        ''' <summary>
        ''' Builds a uniform inset from the gap-scaled step, so all four sides get the same scaled
        ''' value.
        ''' </summary>
        Friend Shared Function ResolveInset(space As DRAVOLIOLayoutSpacing, profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(Resolve(space, profile))
        End Function

        ''' <summary>
        ''' A bad input is clamped before scaling, so -5 or NaN becomes 0. For example, 10 with a
        ''' GapScale of 0.75 gives 7.5.
        ''' </summary>
        Friend Shared Function ScaleLength(value As Single, profile As DRAVOLIOSizeProfile) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(value) * DRAVOLIOSizeProfile.Normalize(profile).GapScale
        End Function

        ''' <summary>
        ''' Width and height use their own profile factors, so a profile can grow one axis
        ''' differently from spacing or the other axis.
        ''' </summary>
        Friend Shared Function ScaleWidth(value As Single, profile As DRAVOLIOSizeProfile) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(value) * DRAVOLIOSizeProfile.Normalize(profile).WidthScale
        End Function

        Friend Shared Function ScaleHeight(value As Single, profile As DRAVOLIOSizeProfile) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(value) * DRAVOLIOSizeProfile.Normalize(profile).HeightScale
        End Function

        ''' <summary>
        ''' Each side is multiplied as given, without the NonNegative guard that the single-length
        ''' helpers apply.
        ''' </summary>
        Friend Shared Function ScaleInset(value As DRAVOLIOLayoutInset, profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutInset
            ' The factor is read once, so all four sides are scaled by the same normalized
            ' profile.
            Dim gapScale As Single = DRAVOLIOSizeProfile.Normalize(profile).GapScale
            Return New DRAVOLIOLayoutInset(value.Left * gapScale, value.Top * gapScale, value.Right * gapScale, value.Bottom * gapScale)
        End Function

        ''' <summary>
        ''' Enum.IsDefined accepts only named members, so an integer cast to the enum that matches
        ''' no member becomes None.
        ''' </summary>
        Friend Shared Function Normalize(space As DRAVOLIOLayoutSpacing) As DRAVOLIOLayoutSpacing
            If [Enum].IsDefined(GetType(DRAVOLIOLayoutSpacing), space) Then Return space
            Return DRAVOLIOLayoutSpacing.None
        End Function
    End Class

    ''' <summary>
    ''' Small production guard for unresolved measurement requests and malformed size values.
    ''' It keeps invalid widths/heights from becoming NaN or negative layout measurements.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSafeNumber
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The explicit NaN test is needed because NaN &lt; 0 is False, and the infinity test is
        ''' needed because +∞ also passes the sign check. For example, NaN gives 0, -∞ gives 0 and
        ''' 3.5 gives 3.5.
        ''' </summary>
        Friend Shared Function NonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function
    End Class

End Namespace
