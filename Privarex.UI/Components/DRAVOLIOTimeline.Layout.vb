' Builds a timeline's pixel layout from a responsive profile, and supplies shared rules for
' normalizing input, sizing rows and markers, and handling keyboard selection, plus a readiness
' record. Create resolves a profile from the theme and bounds, derives a content scale and padding
' scaled by chrome, and hands them to the private constructor, which clamps them into an immutable
' plan. The policy members are stateless shared functions and keep no state between calls. The
' readiness manifest reads its last two flags from the policy, so changing those properties
' changes IsReady.
Imports System.Windows.Forms
Imports Privarex.UI.Layout
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOTimelineLayoutPlan
        ''' <summary>
        ''' Create and the constructor's fallback both pass this same threshold set to the resolver,
        ''' so both profiles are classified against identical breakpoints.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(720.0F, 360.0F, 520.0F, 140.0F, 320.0F, 96.0F, 180.0F, 48.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, metricDpi As Single, contentRectPx As SKRect, forceCompactRows As Boolean)
            ' With no profile given, a default one is resolved from an empty context, an empty
            ' size and the default size intent, so the plan never holds a null profile.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Me.ResponsiveProfile = resolvedProfile
            Me.PixelDpi = resolvedProfile.DpiScale
            ' The 0.25 floor keeps the metric scale positive; a metricDpi of 0 or a negative value
            ' becomes 0.25.
            Me.MetricDpi = Math.Max(0.25F, metricDpi)
            ' A rect no wider or taller than 1 px is stored as empty. For example, if 30 px bounds
            ' lose 18 px of padding on each side, the width becomes -6 and the rect is replaced
            ' with SKRect.Empty.
            Me.ContentRectPx = If(contentRectPx.Width > 1.0F AndAlso contentRectPx.Height > 1.0F, contentRectPx, SKRect.Empty)
            Me.ForceCompactRows = forceCompactRows
        End Sub

        Friend Shared Function Create(ctx As DRAVOLIOThemeContext, boundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOTimelineLayoutPlan
            Dim responsiveProfile As DRAVOLIOResponsiveLayoutProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
            ' Worked example: a DpiScale of 1.5 with a ContentScale of 1.4 clamps to 1.22, giving
            ' a metricDpi of 1.83.
            Dim metricDpi As Single = responsiveProfile.DpiScale * ClampScale(responsiveProfile.ContentScale, 0.66F, 1.22F)
            Dim chromeDpi As Single = responsiveProfile.DpiScale * ClampScale(responsiveProfile.ChromeScale, 0.62F, 1.18F)
            ' Padding is 18 by 16 units scaled by chrome. At chromeDpi 1.0, bounds of
            ' (0,0,300,200) give a content rect of (18,16,282,184).
            Dim padX As Single = 18.0F * chromeDpi
            Dim padY As Single = 16.0F * chromeDpi
            Dim contentRect As New SKRect(boundsPx.Left + padX, boundsPx.Top + padY, boundsPx.Right - padX, boundsPx.Bottom - padY)
            ' A collapsed profile gets no content area, whatever the bounds are.
            If responsiveProfile.IsCollapsed Then
                contentRect = SKRect.Empty
            End If
            ' The profile's DpiScale becomes PixelDpi in the constructor. Compact rows are forced
            ' whenever the profile is compact or smaller.
            Return New DRAVOLIOTimelineLayoutPlan(responsiveProfile,
                                             metricDpi,
                                             contentRect,
                                             responsiveProfile.IsCompactOrSmaller)
        End Function

        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            ' Non-finite or non-positive scales fall back to a neutral 1.0 rather than to
            ' minValue, so a NaN scale leaves the DPI unchanged.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

        ''' <summary>
        ''' These are all set once in the constructor and cannot change after creation.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PixelDpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property ContentRectPx As SKRect
        Friend ReadOnly Property ForceCompactRows As Boolean

    End Class

    Friend NotInheritable Class DRAVOLIOTimelineVisualPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The value is trimmed first. The fallback is used as given (null becomes empty), and the
        ''' 180-character cap applies to whichever string wins.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String, fallback As String) As String
            Dim resolved As String = (If(value, String.Empty)).Trim()
            If resolved.Length = 0 Then resolved = If(fallback, String.Empty)
            If resolved.Length > 180 Then resolved = resolved.Substring(0, 180)
            Return resolved
        End Function

        ''' <summary>
        ''' Any value outside these six members, such as a cast integer, maps to Normal.
        ''' </summary>
        Friend Shared Function NormalizeState(value As DRAVOLIOTimelineItemState) As DRAVOLIOTimelineItemState
            Select Case value
                Case DRAVOLIOTimelineItemState.Normal,
                     DRAVOLIOTimelineItemState.Current,
                     DRAVOLIOTimelineItemState.Warning,
                     DRAVOLIOTimelineItemState.Completed,
                     DRAVOLIOTimelineItemState.Disabled,
                     DRAVOLIOTimelineItemState.Error : Return value
                Case Else : Return DRAVOLIOTimelineItemState.Normal
            End Select
        End Function

        ''' <summary>
        ''' -1 means no selection. An empty list or a negative index gives -1, and an index past the
        ''' end clamps to the last item: value 9 with a count of 5 gives 4.
        ''' </summary>
        Friend Shared Function NormalizeSelectedIndex(value As Integer, itemCount As Integer) As Integer
            If itemCount <= 0 Then Return -1
            If value < 0 Then Return -1
            If value >= itemCount Then Return itemCount - 1
            Return value
        End Function

        ''' <summary>
        ''' Negative counts become 0 and large counts are capped: 500 gives 120.
        ''' </summary>
        Friend Shared Function NormalizeMaxItems(itemCount As Integer) As Integer
            If itemCount < 0 Then Return 0
            Return Math.Min(itemCount, 120)
        End Function

        ''' <summary>
        ''' Compact rows are 54 units tall and regular rows are 68.
        ''' </summary>
        Friend Shared Function ResolveRowHeightDip(compact As Boolean) As Single
            Return If(compact, 54.0F, 68.0F)
        End Function

        Friend Shared Function ShouldDrawActiveMarkerRing(state As DRAVOLIOTimelineItemState, selected As Boolean) As Boolean
            Return selected OrElse state = DRAVOLIOTimelineItemState.Current
        End Function

        ''' <summary>
        ''' The ring is the marker size plus 8, but never below 27. A marker of 24 gives 32; a
        ''' marker of 10 or 0 gives 27.
        ''' </summary>
        Friend Shared Function ResolveActiveMarkerRingSizeDip(markerSizeDip As Single) As Single
            Dim resolvedMarkerSize As Single = Math.Max(1.0F, markerSizeDip)
            Return Math.Max(27.0F, resolvedMarkerSize + 8.0F)
        End Function

        ''' <summary>
        ''' Up and Down ignore text direction. Left and Right swap in right-to-left text, so Right
        ''' moves backward there. Any other key gives 0.
        ''' </summary>
        Friend Shared Function ResolveKeyboardSelectionDelta(keyCode As Keys, isRtl As Boolean) As Integer
            Select Case keyCode
                Case Keys.Down : Return 1
                Case Keys.Up : Return -1
                Case Keys.Right : Return If(isRtl, -1, 1)
                Case Keys.Left : Return If(isRtl, 1, -1)
                Case Else : Return 0
            End Select
        End Function

        ''' <summary>
        ''' Returns True at once when the current localization is right-to-left. Otherwise a single
        ''' character in the Hebrew through Arabic Extended-A range (U+0590 to U+08FF) is enough to
        ''' return True.
        ''' </summary>
        Friend Shared Function ResolveTextIsRtl(text As String) As Boolean
            If DRAVOLIOLocalization.IsCurrentRightToLeft() Then Return True
            Dim value As String = If(text, String.Empty)
            For index As Integer = 0 To value.Length - 1
                Dim code As Integer = AscW(value(index))
                If code >= &H590 AndAlso code <= &H8FF Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Constant True; CreateCurrent copies it into the manifest's matching flag.
        ''' </summary>
        Friend Shared ReadOnly Property HasNoParallelHistoryPath As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Constant True; it feeds the manifest flag of the same name through CreateCurrent.
        ''' </summary>
        Friend Shared ReadOnly Property HasNoRunnerOrSchedulerPath As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Unconditionally returns True.
        ''' </summary>
        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Immutable record of status plus capability flags, built only through CreateCurrent because
    ''' the constructor is private.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTimelineReadinessManifest
        Private Sub New(status As DRAVOLIOTimelineReadinessStatus,
                        hasPublicControlSurface As Boolean,
                        hasArchitectureRegistration As Boolean,
                        hasApplicationFactoryRoute As Boolean,
                        hasVisualPolicy As Boolean,
                        hasKeyboardSelectionPolicy As Boolean,
                        hasLargeListCeiling As Boolean,
                        hasNoParallelHistoryPath As Boolean,
                        hasNoRunnerOrSchedulerPath As Boolean)
            Me.Status = status
            Me.HasPublicControlSurface = hasPublicControlSurface
            Me.HasArchitectureRegistration = hasArchitectureRegistration
            Me.HasApplicationFactoryRoute = hasApplicationFactoryRoute
            Me.HasVisualPolicy = hasVisualPolicy
            Me.HasKeyboardSelectionPolicy = hasKeyboardSelectionPolicy
            Me.HasLargeListCeiling = hasLargeListCeiling
            Me.HasNoParallelHistoryPath = hasNoParallelHistoryPath
            Me.HasNoRunnerOrSchedulerPath = hasNoRunnerOrSchedulerPath
        End Sub

        Friend Shared Function CreateCurrent() As DRAVOLIOTimelineReadinessManifest
            ' Status and the first six flags are literals; only the last two come from the visual
            ' policy.
            Return New DRAVOLIOTimelineReadinessManifest(DRAVOLIOTimelineReadinessStatus.Ready,
                                                    True,
                                                    True,
                                                    True,
                                                    True,
                                                    True,
                                                    True,
                                                    DRAVOLIOTimelineVisualPolicy.HasNoParallelHistoryPath,
                                                    DRAVOLIOTimelineVisualPolicy.HasNoRunnerOrSchedulerPath)
        End Function

        Friend ReadOnly Property Status As DRAVOLIOTimelineReadinessStatus
        Friend ReadOnly Property HasPublicControlSurface As Boolean
        Friend ReadOnly Property HasArchitectureRegistration As Boolean
        Friend ReadOnly Property HasApplicationFactoryRoute As Boolean
        Friend ReadOnly Property HasVisualPolicy As Boolean
        Friend ReadOnly Property HasKeyboardSelectionPolicy As Boolean
        Friend ReadOnly Property HasLargeListCeiling As Boolean
        Friend ReadOnly Property HasNoParallelHistoryPath As Boolean
        Friend ReadOnly Property HasNoRunnerOrSchedulerPath As Boolean

        ''' <summary>
        ''' True only when the status is Ready and all eight flags are True; a single False flag
        ''' makes the manifest not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOTimelineReadinessStatus.Ready AndAlso
                       HasPublicControlSurface AndAlso
                       HasArchitectureRegistration AndAlso
                       HasApplicationFactoryRoute AndAlso
                       HasVisualPolicy AndAlso
                       HasKeyboardSelectionPolicy AndAlso
                       HasLargeListCeiling AndAlso
                       HasNoParallelHistoryPath AndAlso
                       HasNoRunnerOrSchedulerPath
            End Get
        End Property
    End Class

End Namespace
