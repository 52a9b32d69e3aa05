' Resolves size and layout inputs into geometry. It builds an immutable context from a theme, a
' size profile and a DPI scale, converts logical lengths to pixels, measures text through a
' pluggable measurer, and maps surface roles to content and overflow insets. Every context path
' runs the requested scale through DRAVOLIOLayoutDpiResolver.NormalizeScale, which falls back to
' the theme Dpi and then to 1.0. Text measurement passes from DRAVOLIOLayoutTextMeasureGateway to
' the context's measurer. By default that measurer uses the theme typography paint, or a fixed
' per-character estimate when there is no theme. The audit resolves each expected surface role at
' Default density and folds the results, with two caller-supplied flags, into one boundary status
' and summary.
Imports Privarex.UI.Layout

Namespace Layout

    ''' <summary>
    ''' Checks that the layout surface roles resolve to usable metrics, and reports one status
    ''' together with the individual facts that produced it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSurfaceBoundaryAudit

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Passes both vocabulary flags as True with the full eight-role list, so the status
        ''' depends only on what DRAVOLIOLayoutSurfaceResolver returns for those roles.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOLayoutSurfaceBoundaryReport
            Return BuildFromFacts(hasNeutralLayoutSurfaceRole:=True,
                                  hasNoRenderingSurfaceRoleDependency:=True,
                                  expectedRoles:=CreateExpectedRoles())
        End Function

        ''' <summary>
        ''' Each role is resolved at Default density, whatever density the caller uses elsewhere, so
        ''' the audit sees unscaled gap insets. A Nothing role list marks the metrics invalid and
        ''' leaves coverage empty; when both flags are True, that yields
        ''' BlockedByIncompleteRoleCoverage.
        ''' </summary>
        Friend Shared Function BuildFromFacts(ByVal hasNeutralLayoutSurfaceRole As Boolean,
                                              ByVal hasNoRenderingSurfaceRoleDependency As Boolean,
                                              ByVal expectedRoles As IEnumerable(Of DRAVOLIOLayoutSurfaceRole)) As DRAVOLIOLayoutSurfaceBoundaryReport
            Dim resolvedRoles As New List(Of DRAVOLIOLayoutSurfaceRole)()
            Dim hasValidSurfaceMetrics As Boolean = True

            If expectedRoles IsNot Nothing Then
                For Each role As DRAVOLIOLayoutSurfaceRole In expectedRoles
                    Dim metrics As DRAVOLIOLayoutSurfaceMetrics = DRAVOLIOLayoutSurfaceResolver.Resolve(role, DRAVOLIOControlDensity.[Default])
                    ' A Nothing result fails the metrics check, but the role is still recorded
                    ' below, so coverage and metric validity are judged independently.
                    If metrics Is Nothing Then
                        hasValidSurfaceMetrics = False
                    ElseIf role <> DRAVOLIOLayoutSurfaceRole.Unknown Then
                        If HasInvalidInset(metrics.ContentInset) OrElse HasInvalidInset(metrics.VisualOverflowInset) Then
                            hasValidSurfaceMetrics = False
                        End If
                    End If
                    ' Duplicate roles in the input are collapsed, so the report's list keeps
                    ' first-seen order with each role once.
                    If Not resolvedRoles.Contains(role) Then resolvedRoles.Add(role)
                Next
            Else
                ' With no roles to check, the metrics cannot be shown valid; coverage is also
                ' false because resolvedRoles stays empty.
                hasValidSurfaceMetrics = False
            End If

            ' All eight roles must be present. Extra roles, such as Unknown, neither help nor hurt
            ' coverage.
            Dim hasCompleteRoleCoverage As Boolean =
                resolvedRoles.Contains(DRAVOLIOLayoutSurfaceRole.Dialog) AndAlso
                resolvedRoles.Contains(DRAVOLIOLayoutSurfaceRole.PanelShell) AndAlso
                resolvedRoles.Contains(DRAVOLIOLayoutSurfaceRole.FilePicker) AndAlso
                resolvedRoles.Contains(DRAVOLIOLayoutSurfaceRole.Toast) AndAlso
                resolvedRoles.Contains(DRAVOLIOLayoutSurfaceRole.DropDown) AndAlso
                resolvedRoles.Contains(DRAVOLIOLayoutSurfaceRole.Popup) AndAlso
                resolvedRoles.Contains(DRAVOLIOLayoutSurfaceRole.Card) AndAlso
                resolvedRoles.Contains(DRAVOLIOLayoutSurfaceRole.Control)
            ' Precedence is vocabulary flags, then coverage, then metrics. A report can therefore
            ' carry several False facts while its status names only the first one that failed.
            Dim status As DRAVOLIOLayoutSurfaceBoundaryStatus =
                ResolveStatus(hasNeutralLayoutSurfaceRole,
                              hasNoRenderingSurfaceRoleDependency,
                              hasCompleteRoleCoverage,
                              hasValidSurfaceMetrics)

            ' The report carries each fact alongside the status, so callers can see every failed
            ' check and not only the one the status names.
            Return New DRAVOLIOLayoutSurfaceBoundaryReport(status,
                                                      hasNeutralLayoutSurfaceRole,
                                                      hasNoRenderingSurfaceRoleDependency,
                                                      hasCompleteRoleCoverage,
                                                      hasValidSurfaceMetrics,
                                                      resolvedRoles,
                                                      ResolveSummary(status))
        End Function

        ''' <summary>
        ''' An inset fails if any edge or either combined axis value is below zero; zero is allowed,
        ''' which lets Control pass with its zero content inset.
        ''' </summary>
        Private Shared Function HasInvalidInset(ByVal inset As DRAVOLIOLayoutInset) As Boolean
            Return inset.Left < 0.0F OrElse
                inset.Top < 0.0F OrElse
                inset.Right < 0.0F OrElse
                inset.Bottom < 0.0F OrElse
                inset.Horizontal < 0.0F OrElse
                inset.Vertical < 0.0F
        End Function

        ''' <summary>
        ''' These are the same eight roles that the coverage check requires. Changing one list
        ''' without the other makes BuildCurrent report incomplete coverage.
        ''' </summary>
        Private Shared Function CreateExpectedRoles() As IReadOnlyList(Of DRAVOLIOLayoutSurfaceRole)
            Return New List(Of DRAVOLIOLayoutSurfaceRole) From {
                DRAVOLIOLayoutSurfaceRole.Dialog,
                DRAVOLIOLayoutSurfaceRole.PanelShell,
                DRAVOLIOLayoutSurfaceRole.FilePicker,
                DRAVOLIOLayoutSurfaceRole.Toast,
                DRAVOLIOLayoutSurfaceRole.DropDown,
                DRAVOLIOLayoutSurfaceRole.Popup,
                DRAVOLIOLayoutSurfaceRole.Card,
                DRAVOLIOLayoutSurfaceRole.Control
            }
        End Function

        ''' <summary>
        ''' Returns Complete only when all four inputs are True.
        ''' </summary>
        Private Shared Function ResolveStatus(ByVal hasNeutralLayoutSurfaceRole As Boolean,
                                              ByVal hasNoRenderingSurfaceRoleDependency As Boolean,
                                              ByVal hasCompleteLayoutSurfaceRoleCoverage As Boolean,
                                              ByVal hasValidSurfaceMetrics As Boolean) As DRAVOLIOLayoutSurfaceBoundaryStatus
            If Not hasNeutralLayoutSurfaceRole OrElse Not hasNoRenderingSurfaceRoleDependency Then
                Return DRAVOLIOLayoutSurfaceBoundaryStatus.BlockedByRenderingVocabulary
            End If

            If Not hasCompleteLayoutSurfaceRoleCoverage Then
                Return DRAVOLIOLayoutSurfaceBoundaryStatus.BlockedByIncompleteRoleCoverage
            End If

            If Not hasValidSurfaceMetrics Then
                Return DRAVOLIOLayoutSurfaceBoundaryStatus.BlockedByInvalidMetrics
            End If

            Return DRAVOLIOLayoutSurfaceBoundaryStatus.Complete
        End Function

        ''' <summary>
        ''' Case Else covers BlockedByInvalidMetrics and any other status value, so an unlisted
        ''' status would receive the invalid-metrics text.
        ''' </summary>
        Private Shared Function ResolveSummary(ByVal status As DRAVOLIOLayoutSurfaceBoundaryStatus) As String
            Select Case status
                Case DRAVOLIOLayoutSurfaceBoundaryStatus.Complete
                    Return "SizeLayout surface geometry is resolved through DRAVOLIOLayoutSurfaceRole; Rendering/SurfaceVisual roles remain outside the SizeLayout resolver boundary."
                Case DRAVOLIOLayoutSurfaceBoundaryStatus.BlockedByRenderingVocabulary
                    Return "SizeLayout surface geometry is blocked because a Rendering/SurfaceVisual role vocabulary leaked into the SizeLayout resolver boundary."
                Case DRAVOLIOLayoutSurfaceBoundaryStatus.BlockedByIncompleteRoleCoverage
                    Return "SizeLayout surface geometry is blocked because one or more layout surface roles are not covered."
                Case Else
                    Return "SizeLayout surface geometry is blocked because one or more layout surface roles resolved invalid metrics."
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Immutable bundle of layout inputs; the With methods return new instances and leave this one
    ''' unchanged.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutIntegrationContext

        Friend ReadOnly Property ThemeContext As Theming.DRAVOLIOThemeContext
        Friend ReadOnly Property SizeProfile As DRAVOLIOSizeProfile
        ''' <summary>
        ''' Always taken from the normalized size profile, so Density and SizeProfile cannot
        ''' disagree.
        ''' </summary>
        Friend ReadOnly Property Density As DRAVOLIOControlDensity
        Friend ReadOnly Property DpiScale As Single
        Friend ReadOnly Property TextMeasurer As IMASTextMeasureContract

        ''' <summary>
        ''' Shared fallback with no theme and no measurer. The constructor swaps in the default
        ''' measurer and normalizes 1.0, so text measured through Empty takes the themeless
        ''' estimate.
        ''' </summary>
        Private Shared ReadOnly _empty As New DRAVOLIOSizeLayoutIntegrationContext(Nothing,
                                                                             DRAVOLIOSizeProfile.[Default],
                                                                             1.0F,
                                                                             Nothing)

        Friend Shared ReadOnly Property Empty As DRAVOLIOSizeLayoutIntegrationContext
            Get
                Return _empty
            End Get
        End Property

        ''' <summary>
        ''' Builds a profile from the density and hands off to the profile constructor, which
        ''' normalizes it.
        ''' </summary>
        Friend Sub New(ByVal themeContext As Theming.DRAVOLIOThemeContext,
                       ByVal density As DRAVOLIOControlDensity,
                       ByVal dpiScale As Single,
                       ByVal textMeasurer As IMASTextMeasureContract)
            Me.New(themeContext, DRAVOLIOSizeProfile.FromDensity(density), dpiScale, textMeasurer)
        End Sub

        Friend Sub New(ByVal themeContext As Theming.DRAVOLIOThemeContext,
                       ByVal sizeProfile As DRAVOLIOSizeProfile,
                       ByVal dpiScale As Single,
                       ByVal textMeasurer As IMASTextMeasureContract)
            ' Normalized once here and reused for both SizeProfile and Density.
            Dim normalizedProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            Me.ThemeContext = themeContext
            Me.SizeProfile = normalizedProfile
            Me.Density = normalizedProfile.Density
            ' A caller value of 0, a negative value, NaN or infinity is replaced by the theme Dpi,
            ' or by 1.0 if the theme is Nothing or its Dpi is unusable.
            Me.DpiScale = DRAVOLIOLayoutDpiResolver.NormalizeScale(dpiScale, themeContext)
            ' Nothing selects the shared default measurer, so TextMeasurer is never Nothing after
            ' construction.
            Me.TextMeasurer = If(textMeasurer, DRAVOLIOLayoutTextMeasureGateway.DefaultTextMeasurer)
        End Sub

        Friend Function WithDensity(ByVal density As DRAVOLIOControlDensity) As DRAVOLIOSizeLayoutIntegrationContext
            Return New DRAVOLIOSizeLayoutIntegrationContext(ThemeContext, DRAVOLIOSizeProfile.FromDensity(density), DpiScale, TextMeasurer)
        End Function

        Friend Function WithSizeProfile(ByVal sizeProfile As DRAVOLIOSizeProfile) As DRAVOLIOSizeLayoutIntegrationContext
            Return New DRAVOLIOSizeLayoutIntegrationContext(ThemeContext, DRAVOLIOSizeProfile.Normalize(sizeProfile), DpiScale, TextMeasurer)
        End Function

        ''' <summary>
        ''' The raw value goes to the constructor, where an invalid scale falls back to this
        ''' context's theme Dpi rather than to the current DpiScale. For example, WithDpiScale(0) on
        ''' a context whose theme Dpi is 2 yields a scale normalized from 2.
        ''' </summary>
        Friend Function WithDpiScale(ByVal dpiScale As Single) As DRAVOLIOSizeLayoutIntegrationContext
            Return New DRAVOLIOSizeLayoutIntegrationContext(ThemeContext, SizeProfile, dpiScale, TextMeasurer)
        End Function

        ''' <summary>
        ''' The current scale is kept and re-normalized by the constructor. The new theme's Dpi is
        ''' consulted only if that kept scale fails the positive, finite check.
        ''' </summary>
        Friend Function WithTheme(ByVal themeContext As Theming.DRAVOLIOThemeContext) As DRAVOLIOSizeLayoutIntegrationContext
            Return New DRAVOLIOSizeLayoutIntegrationContext(themeContext, SizeProfile, DpiScale, TextMeasurer)
        End Function

    End Class

    ''' <summary>
    ''' Static factory for contexts. The FromTheme overloads pass 0 as the scale, which
    ''' NormalizeScale treats as invalid, so their scale comes from the theme Dpi or 1.0.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutIntegrationGateway

        Private Sub New()
        End Sub

        Friend Shared Function Create(ByVal themeContext As Theming.DRAVOLIOThemeContext,
                                       ByVal density As DRAVOLIOControlDensity,
                                       ByVal dpiScale As Single,
                                       Optional ByVal textMeasurer As IMASTextMeasureContract = Nothing) As DRAVOLIOSizeLayoutIntegrationContext
            Return Create(themeContext, DRAVOLIOSizeProfile.FromDensity(density), dpiScale, textMeasurer)
        End Function

        Friend Shared Function Create(ByVal themeContext As Theming.DRAVOLIOThemeContext,
                                       ByVal sizeProfile As DRAVOLIOSizeProfile,
                                       ByVal dpiScale As Single,
                                       Optional ByVal textMeasurer As IMASTextMeasureContract = Nothing) As DRAVOLIOSizeLayoutIntegrationContext
            ' The constructor runs NormalizeScale on this value again. A textMeasurer of Nothing
            ' is replaced there by the default measurer.
            Dim normalizedScale As Single = DRAVOLIOLayoutDpiResolver.NormalizeScale(dpiScale, themeContext)
            Return New DRAVOLIOSizeLayoutIntegrationContext(themeContext, DRAVOLIOSizeProfile.Normalize(sizeProfile), normalizedScale, textMeasurer)
        End Function

        Friend Shared Function FromTheme(ByVal themeContext As Theming.DRAVOLIOThemeContext,
                                          Optional ByVal textMeasurer As IMASTextMeasureContract = Nothing) As DRAVOLIOSizeLayoutIntegrationContext
            ' The size profile is read from DRAVOLIORuntimeSizeProfileService.Current at call time
            ' rather than derived from a density argument.
            Return Create(themeContext,
                          DRAVOLIORuntimeSizeProfileService.Current,
                          DRAVOLIOLayoutDpiResolver.NormalizeScale(0.0F, themeContext),
                          textMeasurer)
        End Function

        Friend Shared Function FromThemeWithDensity(ByVal themeContext As Theming.DRAVOLIOThemeContext,
                                                     ByVal density As DRAVOLIOControlDensity,
                                                     Optional ByVal textMeasurer As IMASTextMeasureContract = Nothing) As DRAVOLIOSizeLayoutIntegrationContext
            Return Create(themeContext, density, DRAVOLIOLayoutDpiResolver.NormalizeScale(0.0F, themeContext), textMeasurer)
        End Function

        Friend Shared Function FromTheme(ByVal themeContext As Theming.DRAVOLIOThemeContext,
                                          ByVal sizeProfile As DRAVOLIOSizeProfile,
                                          Optional ByVal textMeasurer As IMASTextMeasureContract = Nothing) As DRAVOLIOSizeLayoutIntegrationContext
            Return Create(themeContext, DRAVOLIOSizeProfile.Normalize(sizeProfile), DRAVOLIOLayoutDpiResolver.NormalizeScale(0.0F, themeContext), textMeasurer)
        End Function

    End Class

    ''' <summary>
    ''' Fixed tables per density; values without a case, including Default, take the middle entries.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutDensityResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Multiplier applied to spacing. For example, a Dialog's horizontal content inset of 18
        ''' becomes 14.76 at Compact and 21.24 at TouchFriendly.
        ''' </summary>
        Friend Shared Function ResolveGapScale(ByVal density As DRAVOLIOControlDensity) As Single
            Select Case density
                Case DRAVOLIOControlDensity.Compact
                    Return 0.82F
                Case DRAVOLIOControlDensity.Comfortable
                    Return 1.08F
                Case DRAVOLIOControlDensity.TouchFriendly
                    Return 1.18F
                Case Else
                    Return 1.0F
            End Select
        End Function

        ''' <summary>
        ''' Comfortable has no case of its own, so it shares Default's 40; only Compact and
        ''' TouchFriendly differ.
        ''' </summary>
        Friend Shared Function ResolveMinimumTouchTarget(ByVal density As DRAVOLIOControlDensity) As Single
            Select Case density
                Case DRAVOLIOControlDensity.Compact
                    Return 32.0F
                Case DRAVOLIOControlDensity.TouchFriendly
                    Return 48.0F
                Case Else
                    Return 40.0F
            End Select
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOLayoutDpiResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Preference order is the given value, then the theme Dpi, then 1.0; passing 0 is how
        ''' callers ask for the theme's value. For example, NormalizeScale(0, a theme with Dpi 1.25)
        ''' returns PixelSnap.NormalizeDpiScale(1.25), and NormalizeScale(NaN, Nothing) returns 1.0.
        ''' </summary>
        Friend Shared Function NormalizeScale(ByVal value As Single,
                                              ByVal themeContext As Theming.DRAVOLIOThemeContext) As Single
            If value > 0.0F AndAlso
               Not Single.IsNaN(value) AndAlso
               Not Single.IsInfinity(value) Then
                Return General.PixelSnap.NormalizeDpiScale(value)
            End If

            If themeContext IsNot Nothing AndAlso
               themeContext.Dpi > 0.0F AndAlso
               Not Single.IsNaN(themeContext.Dpi) AndAlso
               Not Single.IsInfinity(themeContext.Dpi) Then
                Return General.PixelSnap.NormalizeDpiScale(themeContext.Dpi)
            End If

            Return 1.0F
        End Function

        ''' <summary>
        ''' Called with no theme, so an invalid scale such as 0 becomes 1.0 and the length passes
        ''' through unchanged. A NaN or infinite length becomes 0 before scaling.
        ''' </summary>
        Friend Shared Function LogicalToPixel(ByVal value As Single,
                                              ByVal scale As Single) As Single
            Dim logicalValue As Single = SanitizeLength(value)
            Dim normalizedScale As Single = NormalizeScale(scale, Nothing)
            Return logicalValue * normalizedScale
        End Function

        Friend Shared Function PixelToLogical(ByVal value As Single,
                                              ByVal scale As Single) As Single
            Dim normalizedScale As Single = NormalizeScale(scale, Nothing)

            ' Guards the division below against a non-positive scale.
            If normalizedScale <= 0.0F Then
                normalizedScale = 1.0F
            End If

            Return SanitizeLength(value) / normalizedScale
        End Function

        ''' <summary>
        ''' An empty rectangle maps to Empty without conversion. Otherwise each edge is scaled
        ''' independently, so width and height change by the same factor.
        ''' </summary>
        Friend Shared Function LogicalToPixel(ByVal rect As SkiaSharp.SKRect,
                                              ByVal scale As Single) As SkiaSharp.SKRect
            If rect.IsEmpty Then Return SkiaSharp.SKRect.Empty

            Return New SkiaSharp.SKRect(LogicalToPixel(rect.Left, scale),
                                        LogicalToPixel(rect.Top, scale),
                                        LogicalToPixel(rect.Right, scale),
                                        LogicalToPixel(rect.Bottom, scale))
        End Function

        Friend Shared Function PixelToLogical(ByVal rect As SkiaSharp.SKRect,
                                              ByVal scale As Single) As SkiaSharp.SKRect
            ' Mirror of the logical-to-pixel rectangle overload, dividing each edge by the
            ' normalized scale; an empty rectangle stays Empty.
            If rect.IsEmpty Then Return SkiaSharp.SKRect.Empty

            Return New SkiaSharp.SKRect(PixelToLogical(rect.Left, scale),
                                        PixelToLogical(rect.Top, scale),
                                        PixelToLogical(rect.Right, scale),
                                        PixelToLogical(rect.Bottom, scale))
        End Function

        ''' <summary>
        ''' Only non-finite values are replaced; negative lengths pass through unchanged.
        ''' </summary>
        Private Shared Function SanitizeLength(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.0F
            End If

            Return value
        End Function

    End Class

    ''' <summary>
    ''' Immutable input to IMASTextMeasureContract.MeasureText. The constructor normalizes the text
    ''' and the width, so measurers receive consistent values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMeasureRequest

        Friend ReadOnly Property Text As String
        Friend ReadOnly Property Style As Values.DRAVOLIOTypography.DRAVOLIOTextStyle
        Friend ReadOnly Property MaxWidth As Single
        Friend ReadOnly Property AllowWrap As Boolean
        Friend ReadOnly Property ThemeContext As Theming.DRAVOLIOThemeContext

        Friend Sub New(ByVal text As String,
                       ByVal style As Values.DRAVOLIOTypography.DRAVOLIOTextStyle,
                       ByVal maxWidth As Single,
                       ByVal allowWrap As Boolean,
                       ByVal themeContext As Theming.DRAVOLIOThemeContext)
            ' Nothing becomes an empty string, which the typography measurer treats as nothing to
            ' measure.
            Me.Text = If(text, String.Empty)
            Me.Style = style
            Me.MaxWidth = SanitizeMaxWidth(maxWidth)
            Me.AllowWrap = allowWrap
            Me.ThemeContext = themeContext
        End Sub

        Private Shared Function SanitizeMaxWidth(ByVal value As Single) As Single
            ' Zero, negative values, NaN and negative infinity all mean unbounded and become
            ' positive infinity; positive infinity and positive finite widths are kept. For
            ' example, a MaxWidth of 0 removes the wrap limit rather than forcing a zero width.
            If Single.IsNaN(value) OrElse value <= 0.0F OrElse Single.IsNegativeInfinity(value) Then
                Return Single.PositiveInfinity
            End If

            Return value
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOTextMeasureResult

        Friend ReadOnly Property Size As SkiaSharp.SKSize
        Friend ReadOnly Property Baseline As Single
        Friend ReadOnly Property LineCount As Integer

        ''' <summary>
        ''' Builds a new instance on every access, with zero size, baseline and line count.
        ''' </summary>
        Friend Shared ReadOnly Property Empty As DRAVOLIOTextMeasureResult
            Get
                Return New DRAVOLIOTextMeasureResult(SkiaSharp.SKSize.Empty, 0.0F, 0)
            End Get
        End Property

        Friend Sub New(ByVal size As SkiaSharp.SKSize,
                       ByVal baseline As Single,
                       ByVal lineCount As Integer)
            ' A non-finite baseline becomes 0 and a negative line count becomes 0, whichever
            ' measurer produced them.
            Me.Size = DRAVOLIOSizeResult.SanitizeSize(size, False)
            Me.Baseline = If(Single.IsNaN(baseline) OrElse Single.IsInfinity(baseline), 0.0F, baseline)
            Me.LineCount = Math.Max(0, lineCount)
        End Sub

    End Class

    ''' <summary>
    ''' Entry point that routes each measurement through the context's measurer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutTextMeasureGateway

        ''' <summary>
        ''' One shared instance, also used whenever a context is built without a measurer.
        ''' </summary>
        Private Shared ReadOnly _defaultTextMeasurer As New DRAVOLIOTypographyTextMeasureContract()

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property DefaultTextMeasurer As IMASTextMeasureContract
            Get
                Return _defaultTextMeasurer
            End Get
        End Property

        Friend Shared Function Measure(ByVal context As DRAVOLIOSizeLayoutIntegrationContext,
                                        ByVal text As String,
                                        ByVal style As Values.DRAVOLIOTypography.DRAVOLIOTextStyle,
                                        Optional ByVal maxWidth As Single = Single.PositiveInfinity,
                                        Optional ByVal allowWrap As Boolean = False) As DRAVOLIOTextMeasureResult
            ' A Nothing context uses Empty, which has no theme, so the default measurer falls to
            ' the per-character estimate; for example, "Hello" measures 35 by 16 with baseline 12.
            Dim resolvedContext As DRAVOLIOSizeLayoutIntegrationContext = If(context,
                                                                        DRAVOLIOSizeLayoutIntegrationContext.Empty)
            Dim request As New DRAVOLIOTextMeasureRequest(text,
                                                     style,
                                                     maxWidth,
                                                     allowWrap,
                                                     resolvedContext.ThemeContext)

            Return resolvedContext.TextMeasurer.MeasureText(request)
        End Function

    End Class

    ''' <summary>
    ''' Default measurer. It uses the theme typography paint when one is available and otherwise
    ''' falls back to a fixed-size estimate.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTypographyTextMeasureContract
        Implements IMASTextMeasureContract

        Public Sub New()
        End Sub

        Public Function MeasureText(ByVal request As DRAVOLIOTextMeasureRequest) As DRAVOLIOTextMeasureResult Implements IMASTextMeasureContract.MeasureText
            ' A Nothing request or empty text returns a zero result before any paint is created.
            If request Is Nothing OrElse String.IsNullOrEmpty(request.Text) Then
                Return DRAVOLIOTextMeasureResult.Empty
            End If

            If request.ThemeContext Is Nothing OrElse request.ThemeContext.Typography Is Nothing Then
                Return EstimateWithoutTheme(request)
            End If

            ' The Using block disposes the paint on every exit, including the early return inside
            ' it.
            Using paint As SkiaSharp.SKPaint = request.ThemeContext.Typography.CreatePaint(request.Style,
                                                                                           SkiaSharp.SKColors.Black)
                If paint Is Nothing Then
                    Return EstimateWithoutTheme(request)
                End If

                ' This uses the raw theme Dpi, not DRAVOLIOLayoutDpiResolver.NormalizeScale, so it can
                ' differ from the context's DpiScale. The logical MaxWidth goes to pixels and the
                ' results come back by dividing by the same value. At Dpi 1.5, a MaxWidth of 200
                ' becomes 300 px, and a measured 240 px width comes back as 160.
                Dim dpi As Single = NormalizeDpi(request.ThemeContext.Dpi)
                ' An unbounded width stays infinite rather than being scaled, so the paragraph
                ' measurer receives exactly positive infinity.
                Dim maxWidthPx As Single = If(Single.IsInfinity(request.MaxWidth),
                                              Single.PositiveInfinity,
                                              request.MaxWidth * dpi)
                Dim result As TextRendering.DRAVOLIOTextParagraphMeasureResult =
                    TextRendering.DRAVOLIOTextLayoutMeasurementGateway.MeasureParagraph(
                        request.Text,
                        maxWidthPx,
                        paint,
                        request.AllowWrap,
                        True)

                ' Size and baseline are converted back to logical units by the same dpi; LineCount
                ' needs no conversion.
                Return New DRAVOLIOTextMeasureResult(
                    New SkiaSharp.SKSize(result.Size.Width / dpi, result.Size.Height / dpi),
                    result.Baseline / dpi,
                    result.LineCount)
            End Using
        End Function

        ''' <summary>
        ''' Returns any positive finite value unchanged, unlike NormalizeScale, which also passes it
        ''' through PixelSnap.
        ''' </summary>
        Private Shared Function NormalizeDpi(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse
               Single.IsInfinity(value) OrElse
               value <= 0.0F Then
                Return 1.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Assumes 7 units per character, 16 per line and a baseline of 12. Wrapping applies only
        ''' when AllowWrap is set and the text exceeds a finite MaxWidth.
        ''' </summary>
        Private Shared Function EstimateWithoutTheme(ByVal request As DRAVOLIOTextMeasureRequest) As DRAVOLIOTextMeasureResult
            Dim length As Integer = If(request Is Nothing OrElse request.Text Is Nothing,
                                       0,
                                       request.Text.Length)

            If length <= 0 Then Return DRAVOLIOTextMeasureResult.Empty

            Dim width As Single = length * 7.0F
            Dim maxWidth As Single = If(request Is Nothing,
                                        Single.PositiveInfinity,
                                        request.MaxWidth)
            Dim lineCount As Integer = 1

            If request IsNot Nothing AndAlso
               request.AllowWrap AndAlso
               Not Single.IsInfinity(maxWidth) AndAlso
               maxWidth > 0.0F AndAlso
               width > maxWidth Then
                ' For example, 50 characters give a width of 350. With a MaxWidth of 100 that is
                ' Ceiling(3.5) = 4 lines, so the width is clamped to 100 and the height is 64.
                lineCount = Math.Max(1, CInt(Math.Ceiling(CDbl(width) / CDbl(maxWidth))))
                width = maxWidth
            End If

            Return New DRAVOLIOTextMeasureResult(
                New SkiaSharp.SKSize(width, 16.0F * lineCount),
                12.0F,
                lineCount)
        End Function

    End Class

    ''' <summary>
    ''' Holds the two insets that DRAVOLIOLayoutSurfaceResolver produces and the audit checks for
    ''' negative values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSurfaceMetrics

        Friend ReadOnly Property ContentInset As DRAVOLIOLayoutInset
        Friend ReadOnly Property VisualOverflowInset As DRAVOLIOLayoutInset

        ''' <summary>
        ''' Built fresh on each access, with DRAVOLIOLayoutInset.Empty for both insets; the resolver
        ''' returns it for roles it does not list.
        ''' </summary>
        Friend Shared ReadOnly Property Empty As DRAVOLIOLayoutSurfaceMetrics
            Get
                Return New DRAVOLIOLayoutSurfaceMetrics(DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty)
            End Get
        End Property

        Friend Sub New(ByVal contentInset As DRAVOLIOLayoutInset,
                       ByVal visualOverflowInset As DRAVOLIOLayoutInset)
            Me.ContentInset = contentInset
            Me.VisualOverflowInset = visualOverflowInset
        End Sub

    End Class

    Friend NotInheritable Class DRAVOLIOLayoutSurfaceResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Density changes results only through ResolveGapScale, and only content insets are
        ''' scaled; overflow insets are constant per role group.
        ''' </summary>
        Friend Shared Function Resolve(ByVal role As DRAVOLIOLayoutSurfaceRole,
                                       ByVal density As DRAVOLIOControlDensity) As DRAVOLIOLayoutSurfaceMetrics
            Dim densityScale As Single = DRAVOLIOLayoutDensityResolver.ResolveGapScale(density)

            Select Case role
                Case DRAVOLIOLayoutSurfaceRole.Dialog,
                     DRAVOLIOLayoutSurfaceRole.PanelShell,
                     DRAVOLIOLayoutSurfaceRole.FilePicker
                    ' For example, at Comfortable the horizontal content inset is 18 × 1.08 =
                    ' 19.44 and the vertical is 16 × 1.08 = 17.28, while the overflow inset stays
                    ' built from 10.
                    Return New DRAVOLIOLayoutSurfaceMetrics(
                        New DRAVOLIOLayoutInset(18.0F * densityScale, 16.0F * densityScale, 18.0F * densityScale, 16.0F * densityScale),
                        New DRAVOLIOLayoutInset(10.0F))
                Case DRAVOLIOLayoutSurfaceRole.Toast,
                     DRAVOLIOLayoutSurfaceRole.DropDown,
                     DRAVOLIOLayoutSurfaceRole.Popup,
                     DRAVOLIOLayoutSurfaceRole.Card
                    Return New DRAVOLIOLayoutSurfaceMetrics(
                        New DRAVOLIOLayoutInset(12.0F * densityScale),
                        New DRAVOLIOLayoutInset(6.0F))
                Case DRAVOLIOLayoutSurfaceRole.Control
                    ' Control has a zero content inset at every density, so density has no effect
                    ' on it.
                    Return New DRAVOLIOLayoutSurfaceMetrics(New DRAVOLIOLayoutInset(0.0F), New DRAVOLIOLayoutInset(1.0F))
                Case Else
                    ' Unknown and any other unlisted role receive Empty metrics, never Nothing.
                    Return DRAVOLIOLayoutSurfaceMetrics.Empty
            End Select
        End Function

    End Class

End Namespace
