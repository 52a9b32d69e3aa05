' Gathers the stateless rules the split view components share: text normalization with defaults
' and length caps, ratio clamping and the combined side-ratio limit, a percentage summary,
' right-to-left detection, and theme color lookup with fixed fallbacks. Both snapshot classes call
' ClampRatio and NormalizeSideRatios in the same order, which keeps their stored ratios
' consistent. The Has… functions return flags. Some are constant; others build sample boundary,
' layout, content and keyboard splitter snapshots and return what the route-shell policies report
' for them. The private constructor prevents instances, so members are reached through the class
' name.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOSplitViewPolicy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Blank input yields "Split view"; any other title is normalized and capped at 64 characters.
    ''' </summary>
    Friend Shared Function NormalizeTitle(value As String) As String
        Dim normalized As String = NormalizeText(value)
        If normalized.Length = 0 Then
            Return "Split view"
        End If

        Return ClampText(normalized, 64)
    End Function

    ''' <summary>
    ''' The fallback is returned as it is, without being normalized or capped.
    ''' </summary>
    Friend Shared Function NormalizePaneTitle(value As String, fallback As String) As String
        Dim normalized As String = NormalizeText(value)
        If normalized.Length = 0 Then
            Return fallback
        End If

        Return ClampText(normalized, 48)
    End Function

    Friend Shared Function NormalizePaneText(value As String, fallback As String) As String
        Dim normalized As String = NormalizeText(value)
        If normalized.Length = 0 Then
            Return fallback
        End If

        Return ClampText(normalized, 130)
    End Function

    ''' <summary>
    ''' Nothing and whitespace-only input both become an empty string, which is what the Normalize…
    ''' callers test when choosing a fallback.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Dim normalized As String = value.Trim()
        If normalized.Length = 0 Then
            Return String.Empty
        End If

        ' A single Replace pass is not enough: it turns four spaces into two, and three spaces
        ' into two. Looping until no double space remains collapses any run, for example five
        ' spaces to three, to two, to one. Only the space character is collapsed; tabs and other
        ' inner whitespace stay.
        Do While normalized.Contains("  ")
            normalized = normalized.Replace("  ", " ")
        Loop

        Return normalized
    End Function

    ''' <summary>
    ''' Text within the limit, or any limit of zero or below, comes back unchanged. Longer text
    ''' keeps maxLength − 1 characters plus an ellipsis, so the result is exactly maxLength long,
    ''' and a limit of 1 yields just the ellipsis.
    ''' </summary>
    Friend Shared Function ClampText(value As String, maxLength As Integer) As String
        Dim safe As String = If(value Is Nothing, String.Empty, value)
        If maxLength <= 0 OrElse safe.Length <= maxLength Then
            Return safe
        End If

        Return safe.Substring(0, Math.Max(0, maxLength - 1)) & "…"
    End Function

    ''' <summary>
    ''' Bounds a single side-pane ratio to 0.14 through 0.42; NaN and infinities map to 0.26 rather
    ''' than to a bound. Example: 0.05 becomes 0.14, and 0.9 becomes 0.42.
    ''' </summary>
    Friend Shared Function ClampRatio(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 0.26F
        End If
        If value < 0.14F Then
            Return 0.14F
        End If
        If value > 0.42F Then
            Return 0.42F
        End If

        Return value
    End Function

    ''' <summary>
    ''' Clamps both ratios in place. If together they exceed 0.7, both are scaled by the same factor
    ''' so the sum becomes 0.7 and their proportion is kept. Example: 0.42 and 0.42 sum to 0.84, the
    ''' factor is about 0.833, and each becomes 0.35. Scaling only happens when both are above 0.28,
    ''' so the final clamp never raises either back to 0.14 and undoes the limit.
    ''' </summary>
    Friend Shared Sub NormalizeSideRatios(ByRef leftRatio As Single,
                                          ByRef rightRatio As Single)
        leftRatio = ClampRatio(leftRatio)
        rightRatio = ClampRatio(rightRatio)

        Dim sum As Single = leftRatio + rightRatio
        If sum <= 0.7F Then
            Return
        End If

        Dim scale As Single = 0.7F / sum
        leftRatio = ClampRatio(leftRatio * scale)
        rightRatio = ClampRatio(rightRatio * scale)
    End Sub

    ''' <summary>
    ''' Each side reads "collapsed" or its ratio as a whole percentage in the current culture,
    ''' joined as in "left 26% / right collapsed". Math.Round here rounds halves to even, so a ratio
    ''' of 0.125 shows as 12%.
    ''' </summary>
    Friend Shared Function BuildSummary(leftCollapsed As Boolean,
                                        rightCollapsed As Boolean,
                                        leftRatio As Single,
                                        rightRatio As Single) As String
        Dim leftLabel As String = If(leftCollapsed,
                                     "left collapsed",
                                     "left " & Math.Round(CDbl(leftRatio * 100.0F)).ToString(Globalization.CultureInfo.CurrentCulture) & "%")
        Dim rightLabel As String = If(rightCollapsed,
                                      "right collapsed",
                                      "right " & Math.Round(CDbl(rightRatio * 100.0F)).ToString(Globalization.CultureInfo.CurrentCulture) & "%")
        Return leftLabel & " / " & rightLabel
    End Function

    ''' <summary>
    ''' Any exception from the localization lookup is handed to the exception silencer and treated
    ''' as left-to-right, so callers do not have to handle failures.
    ''' </summary>
    Friend Shared Function ResolveRightToLeft() As Boolean
        Try
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                         "DRAVOLIOSplitViewPolicy.ResolveRightToLeft",
                                                         "ResolveRightToLeft")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Picks the brand primary color first, then the semantic info color when there is no brand
    ''' theme, then a fixed blue when the context or both themes are missing.
    ''' </summary>
    Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        End If
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If

        Return New SKColor(64, 132, 246)
    End Function

    ''' <summary>
    ''' Primary text uses alpha 236 of 255 and muted text alpha 172, whether the color comes from
    ''' the theme or from the Values defaults.
    ''' </summary>
    Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(236)
        End If

        Return Values.Color.Text.Primary.WithAlpha(236)
    End Function

    Friend Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(172)
        End If

        Return Values.Color.Text.Secondary.WithAlpha(172)
    End Function

    ''' <summary>
    ''' This and the other argument-free flags below that return True are constants: they read no
    ''' state, so their result never changes with the split view's configuration.
    ''' </summary>
    Friend Shared Function HasNoDockLayoutEnginePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoChildHostingPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasPaneHostingContractPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoShellRouterPath() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The result is entirely that of the boundary policy for the split view boundary, checked
    ''' against the "splitview" key, the "SplitView.ShellIntegration" name and the shell integration
    ''' boundary kind.
    ''' </summary>
    Friend Shared Function HasShellIntegrationBoundaryPath() As Boolean
        Return DRAVOLIORouteShellBoundaryPolicy.IsSafeClosedBoundary(
            DRAVOLIORouteShellBoundaryPolicy.CreateSplitViewBoundary(),
            "splitview",
            "SplitView.ShellIntegration",
            DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary)
    End Function

    Friend Shared Function HasNoPersistencePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasLayoutSnapshotPersistencePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoNativePanelPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Builds one in-memory sample of each contract and returns the adoption policy's verdict on
    ''' them. The keyboard splitter sample meets its own HasKeyboardSplitterContract: 0.26 and 0.28
    ''' lie within 0.14 to 0.42, and their sum of 0.54 is under 0.701. Its steps of 0.02 and 0.06
    ''' are positive and ordered, and focus is on the left divider. The layout sample's ratios are
    ''' stored unchanged for the same reason.
    ''' </summary>
    Friend Shared Function HasHostAdoptionProofPath() As Boolean
        Return DRAVOLIORouteShellHostAdoptionPolicy.IsSafeHostAdoption(
            DRAVOLIORouteShellHostAdoptionPolicy.CreateSplitViewAdoption(
                DRAVOLIORouteShellBoundaryPolicy.CreateSplitViewBoundary(),
                New DRAVOLIOSplitViewLayoutSnapshot(
                    1,
                    "Split host",
                    "Left",
                    "Content",
                    "Right",
                    "Left",
                    "Content",
                    "Right",
                    0.26F,
                    0.28F,
                    False,
                    False),
                New DRAVOLIOHostedContentContractSnapshot(
                    "splitview",
                    1,
                    New DRAVOLIOHostedContentSlotSnapshot() {
                        New DRAVOLIOHostedContentSlotSnapshot(
                            "splitview",
                            "content",
                            DRAVOLIOHostedContentSlotKind.SplitViewContentPane,
                            "DRAVOLIOButton",
                            "HostAdoptionProbe",
                            True,
                            True,
                            True,
                            New SKRect(0, 0, 320, 180),
                            Nothing,
                            1)
                    }),
                New DRAVOLIOSplitViewKeyboardSplitterSnapshot(
                    1,
                    DRAVOLIOSplitViewKeyboardSplitterTarget.LeftDivider,
                    0.26F,
                    0.28F,
                    False,
                    False,
                    0.02F,
                    0.06F)),
            "splitview",
            "SplitView.HostAdoptionProof",
            DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary)
    End Function

    ''' <summary>
    ''' Unlike the adoption check above, this hosts two slots: a left pane from 0 to 160 and content
    ''' from 168 to 420, with an 8-pixel gap between them. The boundary, content contract and
    ''' keyboard splitter snapshot are built once and passed to both the adoption and the sample.
    ''' The layout snapshot is built twice with identical values.
    ''' </summary>
    Friend Shared Function HasRealHostAdoptionSamplePath() As Boolean
        Dim boundary As DRAVOLIORouteShellBoundarySnapshot = DRAVOLIORouteShellBoundaryPolicy.CreateSplitViewBoundary()
        Dim contentContract As New DRAVOLIOHostedContentContractSnapshot(
            "splitview",
            1,
            New DRAVOLIOHostedContentSlotSnapshot() {
                New DRAVOLIOHostedContentSlotSnapshot(
                    "splitview",
                    "left",
                    DRAVOLIOHostedContentSlotKind.SplitViewLeftPane,
                    "DRAVOLIOButton",
                    "RealHostAdoptionSampleProbeLeft",
                    True,
                    True,
                    True,
                    New SKRect(0, 0, 160, 180),
                    Nothing,
                    1),
                New DRAVOLIOHostedContentSlotSnapshot(
                    "splitview",
                    "content",
                    DRAVOLIOHostedContentSlotKind.SplitViewContentPane,
                    "DRAVOLIOButton",
                    "RealHostAdoptionSampleProbeContent",
                    True,
                    True,
                    True,
                    New SKRect(168, 0, 420, 180),
                    Nothing,
                    1)
            })
        Dim keyboardSplitterContract As New DRAVOLIOSplitViewKeyboardSplitterSnapshot(
            1,
            DRAVOLIOSplitViewKeyboardSplitterTarget.LeftDivider,
            0.26F,
            0.28F,
            False,
            False,
            0.02F,
            0.06F)
        Dim adoption As DRAVOLIORouteShellHostAdoptionSnapshot =
            DRAVOLIORouteShellHostAdoptionPolicy.CreateSplitViewAdoption(
                boundary,
                New DRAVOLIOSplitViewLayoutSnapshot(
                    1,
                    "Split host sample",
                    "Left",
                    "Content",
                    "Right",
                    "Left",
                    "Content",
                    "Right",
                    0.26F,
                    0.28F,
                    False,
                    False),
                contentContract,
                keyboardSplitterContract)

        ' The return value is the sample policy's verdict alone; the adoption snapshot is not run
        ' through IsSafeHostAdoption here.
        Return DRAVOLIORouteShellHostAdoptionSamplePolicy.IsSafeRealHostAdoptionSample(
            DRAVOLIORouteShellHostAdoptionSamplePolicy.CreateSplitViewSample(
                boundary,
                adoption,
                New DRAVOLIOSplitViewLayoutSnapshot(
                    1,
                    "Split host sample",
                    "Left",
                    "Content",
                    "Right",
                    "Left",
                    "Content",
                    "Right",
                    0.26F,
                    0.28F,
                    False,
                    False),
                contentContract,
                keyboardSplitterContract,
                True,
                True),
            "splitview",
            "SplitView.RealHostAdoptionSample",
            DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary)
    End Function

    ''' <summary>
    ''' Constant like the flags above. The run-time check of the keyboard contract is
    ''' DRAVOLIOSplitViewKeyboardSplitterSnapshot.HasKeyboardSplitterContract, which this function
    ''' does not call.
    ''' </summary>
    Friend Shared Function HasKeyboardSplitterContractPath() As Boolean
        Return True
    End Function
End Class
End Namespace
