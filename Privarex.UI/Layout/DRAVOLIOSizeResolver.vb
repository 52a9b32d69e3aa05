Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Turns a control's measured logical sizes into a DRAVOLIOSizeResult: applies the size
    ''' intent, then the context's size profile, then clamps desired between minimum and maximum.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSizeResolver

        Private Const CompactWidthFactor As Single = 0.9F
        Private Const CompactHeightFactor As Single = 0.85F
        Private Const LargeWidthFactor As Single = 1.15F
        Private Const LargeHeightFactor As Single = 1.2F

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Compact shrinks and Large grows the desired size; the minimum never grows above the
        ''' desired size. FillWidth lets the width grow and takes a finite available width.
        ''' HugContent keeps the measured size and turns both growth flags off. The intent's
        ''' adjustment is added last, before the profile's width and height scales. Insets are
        ''' scaled by the profile's gap scale, and the hit overflow is raised to at least the
        ''' visual overflow on each side.
        ''' </summary>
        Friend Shared Function FromMeasured(desiredSize As SKSize,
                                            minSize As SKSize,
                                            maxSize As SKSize,
                                            intent As DRAVOLIOSize,
                                            context As DRAVOLIOSizeContext,
                                            Optional canGrowWidth As Boolean = False,
                                            Optional canGrowHeight As Boolean = False,
                                            Optional padding As DRAVOLIOLayoutInset = Nothing,
                                            Optional visualOverflow As DRAVOLIOLayoutInset = Nothing,
                                            Optional hitOverflow As DRAVOLIOLayoutInset = Nothing,
                                            Optional isFallback As Boolean = False) As DRAVOLIOSizeResult
            Dim normalizedIntent As DRAVOLIOSize = DRAVOLIOSize.Normalize(intent)
            Dim profile As DRAVOLIOSizeProfile = If(context Is Nothing, DRAVOLIORuntimeSizeProfileService.Current, context.SizeProfile)
            profile = DRAVOLIOSizeProfile.Normalize(profile)

            Dim desiredWidth As Single = DRAVOLIOSizeResult.SanitizeLength(desiredSize.Width, False)
            Dim desiredHeight As Single = DRAVOLIOSizeResult.SanitizeLength(desiredSize.Height, False)
            Dim minWidth As Single = DRAVOLIOSizeResult.SanitizeLength(minSize.Width, False)
            Dim minHeight As Single = DRAVOLIOSizeResult.SanitizeLength(minSize.Height, False)
            Dim maxWidth As Single = SanitizeMaximum(maxSize.Width)
            Dim maxHeight As Single = SanitizeMaximum(maxSize.Height)

            Select Case normalizedIntent.Kind
                Case DRAVOLIOSizeIntentKind.Compact
                    desiredWidth *= CompactWidthFactor
                    desiredHeight *= CompactHeightFactor
                Case DRAVOLIOSizeIntentKind.Large
                    desiredWidth *= LargeWidthFactor
                    desiredHeight *= LargeHeightFactor
                Case DRAVOLIOSizeIntentKind.FillWidth
                    canGrowWidth = True
                    If context IsNot Nothing AndAlso IsFinitePositive(context.AvailableSize.Width) Then
                        desiredWidth = Math.Max(desiredWidth, context.AvailableSize.Width / profile.WidthScale)
                    End If
                Case DRAVOLIOSizeIntentKind.HugContent
                    canGrowWidth = False
                    canGrowHeight = False
            End Select

            desiredWidth = Math.Max(0.0F, desiredWidth + normalizedIntent.Adjustment.WidthOffset)
            desiredHeight = Math.Max(0.0F, desiredHeight + normalizedIntent.Adjustment.HeightOffset)

            desiredWidth *= profile.WidthScale
            desiredHeight *= profile.HeightScale
            minWidth *= profile.WidthScale
            minHeight *= profile.HeightScale
            If Not Single.IsInfinity(maxWidth) Then maxWidth *= profile.WidthScale
            If Not Single.IsInfinity(maxHeight) Then maxHeight *= profile.HeightScale

            ' The maximum never drops below the minimum, and desired lies between them.
            maxWidth = Math.Max(maxWidth, minWidth)
            maxHeight = Math.Max(maxHeight, minHeight)
            desiredWidth = Math.Min(Math.Max(desiredWidth, minWidth), maxWidth)
            desiredHeight = Math.Min(Math.Max(desiredHeight, minHeight), maxHeight)

            Dim scaledPadding As DRAVOLIOLayoutInset = ScaleInset(padding, profile)
            Dim scaledVisual As DRAVOLIOLayoutInset = ScaleInset(visualOverflow, profile)
            Dim scaledHit As DRAVOLIOLayoutInset = ScaleInset(hitOverflow, profile)
            scaledHit = New DRAVOLIOLayoutInset(Math.Max(scaledHit.Left, scaledVisual.Left),
                                                Math.Max(scaledHit.Top, scaledVisual.Top),
                                                Math.Max(scaledHit.Right, scaledVisual.Right),
                                                Math.Max(scaledHit.Bottom, scaledVisual.Bottom))

            Return New DRAVOLIOSizeResult(New SKSize(desiredWidth, desiredHeight),
                                          New SKSize(minWidth, minHeight),
                                          New SKSize(maxWidth, maxHeight),
                                          canGrowWidth,
                                          canGrowHeight,
                                          scaledPadding,
                                          scaledVisual,
                                          scaledHit,
                                          isFallback,
                                          normalizedIntent)
        End Function

        ''' <summary>
        ''' NaN, zero-or-less and infinite maxima all mean unbounded.
        ''' </summary>
        Private Shared Function SanitizeMaximum(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return Single.PositiveInfinity
            Return value
        End Function

        Private Shared Function IsFinitePositive(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F
        End Function

        ''' <summary>
        ''' Sides are made non-negative before scaling, so an inset never turns inward.
        ''' </summary>
        Private Shared Function ScaleInset(value As DRAVOLIOLayoutInset, profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(DRAVOLIOLayoutSafeNumber.NonNegative(value.Left) * profile.GapScale,
                                           DRAVOLIOLayoutSafeNumber.NonNegative(value.Top) * profile.GapScale,
                                           DRAVOLIOLayoutSafeNumber.NonNegative(value.Right) * profile.GapScale,
                                           DRAVOLIOLayoutSafeNumber.NonNegative(value.Bottom) * profile.GapScale)
        End Function

    End Class

End Namespace
