' Three cooperating types support an accordion control. A layout plan turns a responsive profile
' into a header height, a section gap and a collapsed flag. A readiness manifest reports whether a
' fixed set of policy flags hold. A static section policy normalizes titles, counts and expanded
' indices, and stacks section tops. CreateCurrent copies most of its flags from the section
' policy's shared properties, so IsReady follows them. The layout plan can only be built through
' CreateForLogical, which resolves a profile at a DPI scale of 1 against the shared Thresholds.
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Controls

#Region "RESPONSIVE_CONTRACT"

    Friend NotInheritable Class DRAVOLIOAccordionLayoutPlan

        ''' <summary>
        ''' The same instance goes to the resolver both in the constructor's fallback path and in
        ''' CreateForLogical, so both paths classify sizes against identical breakpoints.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(320.0F, 260.0F, 240.0F, 190.0F, 160.0F, 110.0F, 84.0F, 44.0F)

        Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Private _HeaderHeightDip As Single
        Private _SectionGapDip As Single
        Private _IsCollapsed As Boolean

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
            Get
                Return _ResponsiveProfile
            End Get
        End Property

        Friend ReadOnly Property HeaderHeightDip As Single
            Get
                Return _HeaderHeightDip
            End Get
        End Property

        Friend ReadOnly Property SectionGapDip As Single
            Get
                Return _SectionGapDip
            End Get
        End Property

        Friend ReadOnly Property IsCollapsed As Boolean
            Get
                Return _IsCollapsed
            End Get
        End Property

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' A Nothing profile is replaced by one resolved from an empty integration context, an
            ' empty size and the default size intent, so the fields below still have a profile to
            ' read from.
            Dim resolvedProfile = If(profile,
                                     DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                                         DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                         SKSize.Empty,
                                         DRAVOLIOSize.Default,
                                         Thresholds))

            _ResponsiveProfile = resolvedProfile
            ' The scale is clamped before the multiply. ChromeScale 0.5 becomes 0.64, giving
            ' 26.88. ChromeScale 2 becomes 1.26, giving 52.92. NaN becomes 1, giving 42.
            _HeaderHeightDip = Math.Max(22.0F, 42.0F * Clamp(resolvedProfile.ChromeScale, 0.64F, 1.26F))
            ' GapScale 0.3 clamps to 0.5, giving 4. GapScale 1.5 clamps to 1.2, giving 9.6. Zero
            ' or a negative value falls back to 1, giving 8.
            _SectionGapDip = 8.0F * Clamp(resolvedProfile.GapScale, 0.5F, 1.2F)
            _IsCollapsed = resolvedProfile.IsCollapsed
        End Sub

        Friend Shared Function CreateForLogical(availableSizeDip As SKSize,
                                                sizeIntent As DRAVOLIOSize) As DRAVOLIOAccordionLayoutPlan
            ' The context has no theme context or text measurer, uses the current runtime size
            ' profile, and fixes DPI scale at 1, so availableSizeDip is resolved as logical units.
            Dim integration = DRAVOLIOSizeLayoutIntegrationGateway.Create(
                                       themeContext:=Nothing,
                                       sizeProfile:=DRAVOLIORuntimeSizeProfileService.Current,
                                       dpiScale:=1.0F,
                                       textMeasurer:=Nothing)
            Return New DRAVOLIOAccordionLayoutPlan(
                       DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                                integration,
                                availableSizeDip,
                                sizeIntent,
                                Thresholds))
        End Function

        ''' <summary>
        ''' NaN, infinity, zero and negative inputs yield the neutral 1.0 rather than the minimum,
        ''' so -3 gives 1, not minValue. Only positive finite values are clamped into the range.
        ''' </summary>
        Private Shared Function Clamp(value As Single,
                                      minValue As Single,
                                      maxValue As Single) As Single
            If Single.IsNaN(value) OrElse
               Single.IsInfinity(value) OrElse
               value <= 0.0F Then
                Return 1.0F
            End If

            Return Math.Min(maxValue, Math.Max(minValue, value))
        End Function

    End Class

#End Region

#Region "READINESS_CONTRACT"

    Friend NotInheritable Class DRAVOLIOAccordionReadinessManifest

        Friend ReadOnly Property Status As DRAVOLIOAccordionReadinessStatus
        Friend ReadOnly Property HasSectionPolicy As Boolean
        Friend ReadOnly Property ReusesExpanderDisclosureRoute As Boolean
        Friend ReadOnly Property HasSingleOpenPolicy As Boolean
        Friend ReadOnly Property ParallelSectionRegistryAbsent As Boolean
        Friend ReadOnly Property AnimationClockOwnerAbsent As Boolean

        ''' <summary>
        ''' True only when the status is Ready and all five flags are true. A single false flag
        ''' makes the manifest not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOAccordionReadinessStatus.Ready AndAlso
                       HasSectionPolicy AndAlso
                       ReusesExpanderDisclosureRoute AndAlso
                       HasSingleOpenPolicy AndAlso
                       ParallelSectionRegistryAbsent AndAlso
                       AnimationClockOwnerAbsent
            End Get
        End Property

        ''' <summary>
        ''' Being private, this constructor can only be called from CreateCurrent, and it sets the
        ''' backing fields of the read-only auto properties.
        ''' </summary>
        Private Sub New(status As DRAVOLIOAccordionReadinessStatus,
                        hasSectionPolicy As Boolean,
                        reusesExpanderDisclosureRoute As Boolean,
                        hasSingleOpenPolicy As Boolean,
                        parallelSectionRegistryAbsent As Boolean,
                        animationClockOwnerAbsent As Boolean)
            _Status = status
            _HasSectionPolicy = hasSectionPolicy
            _ReusesExpanderDisclosureRoute = reusesExpanderDisclosureRoute
            _HasSingleOpenPolicy = hasSingleOpenPolicy
            _ParallelSectionRegistryAbsent = parallelSectionRegistryAbsent
            _AnimationClockOwnerAbsent = animationClockOwnerAbsent
        End Sub

        ''' <summary>
        ''' HasSectionPolicy is passed as a literal True, while the other four flags are read from
        ''' the section policy's shared properties.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOAccordionReadinessManifest
            Return New DRAVOLIOAccordionReadinessManifest(
                DRAVOLIOAccordionReadinessStatus.Ready,
                True,
                DRAVOLIOAccordionSectionPolicy.ReusesExpanderDisclosureRoute,
                DRAVOLIOAccordionSectionPolicy.HasSingleOpenPolicy,
                DRAVOLIOAccordionSectionPolicy.HasNoParallelSectionRegistry,
                DRAVOLIOAccordionSectionPolicy.HasNoAnimationClockOwner)
        End Function

    End Class

#End Region

#Region "SECTION_POLICY"

    ''' <summary>
    ''' The class holds only shared helpers, and the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAccordionSectionPolicy

        Private Sub New()
        End Sub

        Friend Shared Function NormalizeSectionTitle(value As String) As String
            ' Nothing is treated as empty, and surrounding whitespace is trimmed before the length
            ' checks. A blank title becomes "Details", and a 100-character title keeps its first
            ' 72 characters.
            Dim resolved = If(value, String.Empty).Trim()
            If resolved.Length = 0 Then
                resolved = "Details"
            End If

            If resolved.Length > 72 Then
                resolved = resolved.Substring(0, 72)
            End If

            Return resolved
        End Function

        ''' <summary>
        ''' The flag is returned unchanged.
        ''' </summary>
        Friend Shared Function NormalizeAllowMultiple(value As Boolean) As Boolean
            Return value
        End Function

        ''' <summary>
        ''' Negative counts become 0 and large counts are capped, so -5 gives 0 and 60 gives 48.
        ''' </summary>
        Friend Shared Function NormalizeSectionCount(count As Integer) As Integer
            If count < 0 Then
                Return 0
            End If

            Return Math.Min(count, 48)
        End Function

        ''' <summary>
        ''' The preferred index wins if it is in range, otherwise the fallback, otherwise -1. With
        ''' preferred 5, fallback 2 and count 4, the result is 2. A count of 0 or less always gives
        ''' -1.
        ''' </summary>
        Friend Shared Function ResolveKeepExpandedIndex(preferredIndex As Integer,
                                                        fallbackIndex As Integer,
                                                        sectionCount As Integer) As Integer
            If sectionCount <= 0 Then
                Return -1
            End If

            If preferredIndex >= 0 AndAlso preferredIndex < sectionCount Then
                Return preferredIndex
            End If

            If fallbackIndex >= 0 AndAlso fallbackIndex < sectionCount Then
                Return fallbackIndex
            End If

            Return -1
        End Function

        ''' <summary>
        ''' The first section starts exactly at previousBottom. Each later section adds a fixed 8,
        ''' independent of the plan's SectionGapDip, so a previous bottom of 100 gives 108.
        ''' </summary>
        Friend Shared Function ResolveSectionTop(previousBottom As Single,
                                                 isFirst As Boolean) As Single
            If isFirst Then
                Return previousBottom
            End If

            Return previousBottom + 8.0F
        End Function

        ''' <summary>
        ''' This and the next three constant properties supply four of the manifest's flags in
        ''' CreateCurrent.
        ''' </summary>
        Friend Shared ReadOnly Property ReusesExpanderDisclosureRoute As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasSingleOpenPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoParallelSectionRegistry As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoAnimationClockOwner As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property UsesOfficialMotionRouteOnly As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

#End Region

End Namespace
