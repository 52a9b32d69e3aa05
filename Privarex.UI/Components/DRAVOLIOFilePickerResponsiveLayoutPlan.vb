' Turns a theme context, pixel bounds and size intent into a responsive profile plus one layout
' scale for the FilePicker. Create resolves the profile against the shared Thresholds, averages
' its chrome, gap and content scales, and caps the average for collapsed profiles. The private
' constructor then clamps the scale and stores both values.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Components

'==============================================================================
' DRAVOLIOFilePickerResponsiveLayoutPlan
' SUMMARY: Host-owned responsive layout policy for FilePicker.
'==============================================================================
Friend NotInheritable Class DRAVOLIOFilePickerResponsiveLayoutPlan

    '----------------------------------------------------------------------
    ' SHARED CONSTANTS / DELEGATES
    '----------------------------------------------------------------------
    Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
        New DRAVOLIOResponsiveLayoutThresholds(720.0F,
                                          520.0F,
                                          520.0F,
                                          360.0F,
                                          360.0F,
                                          240.0F,
                                          220.0F,
                                          140.0F)

    ''' <summary>
    ''' Assigned only in the constructor; a plan does not change after it is built.
    ''' </summary>
    Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Private _LayoutScale As Single

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Get
            Return Me._ResponsiveProfile
        End Get
    End Property

    Friend ReadOnly Property LayoutScale As Single
        Get
            Return Me._LayoutScale
        End Get
    End Property

    '----------------------------------------------------------------------
    ' CONSTRUCTOR
    '----------------------------------------------------------------------
    Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile,
                    ByVal layoutScale As Single)

        ' A Nothing profile is replaced by one resolved from an empty integration context and
        ' empty size at Default intent, so the plan has a profile even when none is passed.
        Dim safeProfile As DRAVOLIOResponsiveLayoutProfile =
            If(profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                            SkiaSharp.SKSize.Empty,
                                                            DRAVOLIOSize.Default,
                                                            Thresholds))

        Me._ResponsiveProfile = safeProfile
        ' Uses the same 0.62 to 1.22 range as DRAVOLIOFilePickerLayoutBuilder.NormalizeScale, so that
        ' clamp leaves this value unchanged.
        Me._LayoutScale = ClampScale(layoutScale, 0.62F, 1.22F)

    End Sub

    '----------------------------------------------------------------------
    ' CREATE
    ' SUMMARY: Resolves FilePicker responsive layout policy.
    '----------------------------------------------------------------------
    Friend Shared Function Create(ByVal ctx As DRAVOLIOThemeContext,
                                  ByVal boundsPx As SkiaSharp.SKRect,
                                  ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOFilePickerResponsiveLayoutPlan

        ' Uses the same Thresholds as the constructor's fallback.
        Dim profile As DRAVOLIOResponsiveLayoutProfile =
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx,
                                                  boundsPx,
                                                  sizeIntent,
                                                  Thresholds)

        ' Plain average of the three profile scales; for example, 0.9, 0.8 and 1.0 give 0.9.
        Dim layoutScale As Single =
            (profile.ChromeScale + profile.GapScale + profile.ContentScale) / 3.0F

        ' Collapsed profiles are capped at 0.66, so the example becomes 0.66. A lower average such
        ' as 0.6 is kept here and raised to 0.62 by the constructor.
        If profile.IsCollapsed Then
            layoutScale = System.Math.Min(layoutScale, 0.66F)
        End If

        Return New DRAVOLIOFilePickerResponsiveLayoutPlan(profile, layoutScale)

    End Function

    '----------------------------------------------------------------------
    ' CLAMP SCALE
    '----------------------------------------------------------------------
    Private Shared Function ClampScale(ByVal value As Single,
                                       ByVal minValue As Single,
                                       ByVal maxValue As Single) As Single

        ' NaN, infinity, zero and negatives all become 1 rather than a clamp bound.
        If Single.IsNaN(value) OrElse
           Single.IsInfinity(value) OrElse
           value <= 0.0F Then
            Return 1.0F
        End If

        Return System.Math.Max(minValue, System.Math.Min(maxValue, value))

    End Function

End Class

End Namespace
