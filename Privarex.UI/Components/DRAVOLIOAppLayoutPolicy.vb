' Holds the shared rules behind app-layout text and appearance. Titles, section text and status
' text are trimmed, space-collapsed, given defaults and length-limited. A DIP width maps to a mode
' label, and the summary line is built from it. Colors and right-to-left direction come from the
' theme and localization, each with a fallback. The remaining functions are fixed readiness
' probes, some of which build boundary, adoption and sample objects and ask the matching policies
' to validate them.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components
    Friend NotInheritable Class DRAVOLIOAppLayoutPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Example: "  My   App " becomes "My App". Blank or null input gives DefaultTitle, and
        ''' longer text is cut to 64 characters, ellipsis included.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim text = NormalizeText(value)
            If text.Length = 0 Then Return AppLayoutTokens.DefaultTitle
            Return ClampText(text, 64)
        End Function

        Friend Shared Function NormalizeSectionTitle(
            value As String,
            fallback As String
        ) As String
            ' The fallback is returned exactly as given, without normalizing or clamping. Only
            ' caller text is limited, here to 56 characters.
            Dim text = NormalizeText(value)
            If text.Length = 0 Then Return fallback
            Return ClampText(text, 56)
        End Function

        Friend Shared Function NormalizeSectionText(
            value As String,
            fallback As String
        ) As String
            ' The same shape as NormalizeSectionTitle, with a 140-character limit for body text.
            Dim text = NormalizeText(value)
            If text.Length = 0 Then Return fallback
            Return ClampText(text, 140)
        End Function

        Friend Shared Function NormalizeStatusText(value As String) As String
            Dim text = NormalizeText(value)
            If text.Length = 0 Then Return AppLayoutTokens.DefaultStatusText
            Return ClampText(text, 110)
        End Function

        ''' <summary>
        ''' Trims the ends and collapses runs of ordinary spaces only. Tabs and line breaks inside
        ''' the text are kept. Null gives an empty string.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return String.Empty

            Dim text = value.Trim()
            If text.Length = 0 Then Return String.Empty

            ' One Replace pass only halves a run, so the loop repeats. Four spaces become two and
            ' then one, and three become two and then one.
            Do While text.Contains("  ")
                text = text.Replace("  ", " ")
            Loop

            Return text
        End Function

        ''' <summary>
        ''' The result never exceeds maxLength, because one character is given up for the ellipsis.
        ''' Example: 70 characters with a limit of 64 give 63 characters plus "…". A limit of zero
        ''' or less returns the text unchanged.
        ''' </summary>
        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim text = If(value, String.Empty)
            If maxLength <= 0 OrElse text.Length <= maxLength Then Return text

            Return text.Substring(0, Math.Max(0, maxLength - 1)) & "…"
        End Function

        ''' <summary>
        ''' A NaN width fails both comparisons, so it resolves to "Wide".
        ''' </summary>
        Friend Shared Function ResolveMode(widthDip As Single) As String
            If widthDip < AppLayoutTokens.MediumBreakpointDip Then Return "Compact"
            If widthDip < AppLayoutTokens.WideBreakpointDip Then Return "Balanced"
            Return "Wide"
        End Function

        Friend Shared Function BuildSummary(
            widthDip As Single,
            showNavigation As Boolean,
            showDetails As Boolean,
            showStatus As Boolean
        ) As String
            ' Example: 800 DIP with navigation, without details and with status gives "<mode> •
            ' nav • no details • status", where the mode comes from ResolveMode.
            Dim mode = ResolveMode(widthDip)
            Dim nav = If(showNavigation, "nav", "no nav")
            Dim details = If(showDetails, "details", "no details")
            Dim status = If(showStatus, "status", "no status")
            Return mode & " • " & nav & " • " & details & " • " & status
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean
            ' Any failure in localization counts as left-to-right. The exception goes to the
            ' input-boundary silencer and is not rethrown.
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOAppLayoutPolicy) & "." & NameOf(ResolveRightToLeft), NameOf(ResolveRightToLeft))
            End Try

            Return False
        End Function

        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            ' Precedence is the brand primary, then the semantic Info color, then a fixed opaque
            ' color when there is no context or neither theme is set.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return New SKColor(64, 132, 246)
        End Function

        Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                ' The theme color's own alpha is replaced by the token alpha, so text opacity
                ' stays the same across themes.
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(AppLayoutTokens.TextAlpha)
            End If

            Return Values.Color.Text.Primary.WithAlpha(AppLayoutTokens.TextAlpha)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                ' Secondary text uses MutedTextAlpha in both branches, so muted text keeps one
                ' fixed opacity whether or not a theme is set.
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(AppLayoutTokens.MutedTextAlpha)
            End If

            Return Values.Color.Text.Secondary.WithAlpha(AppLayoutTokens.MutedTextAlpha)
        End Function

        ''' <summary>
        ''' These fixed probes feed DRAVOLIOAppLayoutReadinessManifest.CreateDefault. Changing one of the
        ''' "HasNo" probes to False moves the status to its matching Blocked state.
        ''' </summary>
        Friend Shared Function HasNoRouterPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPageHostOwnershipPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasRouteOwnershipBoundaryPath() As Boolean
            ' The result depends on the boundary policy accepting the app-layout boundary under
            ' this identifier, key and kind. Nothing here is fixed.
            Return DRAVOLIORouteShellBoundaryPolicy.IsSafeClosedBoundary(
                DRAVOLIORouteShellBoundaryPolicy.CreateAppLayoutBoundary(),
                "applayout",
                "AppLayout.RoutingOwnership",
                DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership
            )
        End Function

        Friend Shared Function HasNoChildHostingPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasChildSlotHostingContractPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPersistencePath() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' DRAVOLIOAppLayoutPersistenceGate.Passes checks this first, so while it is True the gate
        ''' always runs the full round trip.
        ''' </summary>
        Friend Shared Function HasLayoutSnapshotPersistencePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeShellPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasResponsiveShellHostAdoptionPath() As Boolean
            Dim boundary = DRAVOLIORouteShellBoundaryPolicy.CreateAppLayoutBoundary()
            ' The probe snapshot has all three sections visible. Its one hosted slot places a
            ' button in a 320 by 180 content area, so the adoption policy gets a complete input to
            ' validate.
            Dim snapshot = New DRAVOLIOAppLayoutSnapshot(
                1,
                "AppLayout host",
                "Navigation",
                "Navigation",
                "Content",
                "Content",
                "Details",
                "Details",
                "Ready",
                True,
                True,
                True
            )
            Dim hostedContent = New DRAVOLIOHostedContentContractSnapshot(
                "applayout",
                1,
                {
                    New DRAVOLIOHostedContentSlotSnapshot(
                        "applayout",
                        "content",
                        DRAVOLIOHostedContentSlotKind.AppLayoutContent,
                        "DRAVOLIOButton",
                        "HostAdoptionProbe",
                        True,
                        True,
                        True,
                        New SKRect(0.0F, 0.0F, 320.0F, 180.0F),
                        Nothing,
                        1
                    )
                }
            )
            Dim adoption = DRAVOLIORouteShellHostAdoptionPolicy.CreateAppLayoutAdoption(
                boundary,
                snapshot,
                hostedContent
            )
            ' The adoption is validated under its own key, which differs from the route-ownership
            ' key above but uses the same boundary kind.
            Return DRAVOLIORouteShellHostAdoptionPolicy.IsSafeHostAdoption(
                adoption,
                "applayout",
                "AppLayout.ResponsiveShellAdoption",
                DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership
            )
        End Function

        Friend Shared Function HasRealHostAdoptionSamplePath() As Boolean
            Dim boundary = DRAVOLIORouteShellBoundaryPolicy.CreateAppLayoutBoundary()
            ' The sample probe builds its own adoption, then passes equal but separately built
            ' snapshot and contract instances to CreateAppLayoutSample. The adoption and the
            ' sample therefore describe the same layout.
            Dim adoption = DRAVOLIORouteShellHostAdoptionPolicy.CreateAppLayoutAdoption(
                boundary,
                New DRAVOLIOAppLayoutSnapshot(
                    1,
                    "AppLayout host sample",
                    "Navigation",
                    "Navigation",
                    "Content",
                    "Content",
                    "Details",
                    "Details",
                    "Ready",
                    True,
                    True,
                    True
                ),
                New DRAVOLIOHostedContentContractSnapshot(
                    "applayout",
                    1,
                    {
                        New DRAVOLIOHostedContentSlotSnapshot(
                            "applayout",
                            "content",
                            DRAVOLIOHostedContentSlotKind.AppLayoutContent,
                            "DRAVOLIOButton",
                            "RealHostAdoptionSampleProbe",
                            True,
                            True,
                            True,
                            New SKRect(0.0F, 0.0F, 320.0F, 180.0F),
                            Nothing,
                            1
                        )
                    }
                )
            )
            Dim sample = DRAVOLIORouteShellHostAdoptionSamplePolicy.CreateAppLayoutSample(
                boundary,
                adoption,
                New DRAVOLIOAppLayoutSnapshot(
                    1,
                    "AppLayout host sample",
                    "Navigation",
                    "Navigation",
                    "Content",
                    "Content",
                    "Details",
                    "Details",
                    "Ready",
                    True,
                    True,
                    True
                ),
                New DRAVOLIOHostedContentContractSnapshot(
                    "applayout",
                    1,
                    {
                        New DRAVOLIOHostedContentSlotSnapshot(
                            "applayout",
                            "content",
                            DRAVOLIOHostedContentSlotKind.AppLayoutContent,
                            "DRAVOLIOButton",
                            "RealHostAdoptionSampleProbe",
                            True,
                            True,
                            True,
                            New SKRect(0.0F, 0.0F, 320.0F, 180.0F),
                            Nothing,
                            1
                        )
                    }
                ),
                True,
                True
            )
            ' True only if the sample policy accepts the sample under the real-host-sample key.
            Return DRAVOLIORouteShellHostAdoptionSamplePolicy.IsSafeRealHostAdoptionSample(
                sample,
                "applayout",
                "AppLayout.RealHostAdoptionSample",
                DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership
            )
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class
End Namespace
