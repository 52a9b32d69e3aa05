Option Explicit On
Option Strict On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Runs the size/layout rules the rest of the library relies on and reports each one that
    ''' does not hold as an Error: intent normalization, FillWidth and HugContent resolution,
    ''' hit overflow covering visual overflow, profile presets, tiny-bounds collapse and the
    ''' semantic spacing scale.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutBehavioralLockdownAuditor

        ''' <summary>
        ''' The audit is exposed only through shared functions, so the class has no instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each probe raises probeCount before its check, so the count is the number of probes run,
        ''' not the number of failures. The profile-preset loop counts once however many kinds it
        ''' checks.
        ''' </summary>
        Friend Shared Function AuditBehavioralLockdown() As DRAVOLIOSizeLayoutBehavioralLockdownReport
            Dim findings As New List(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding)()
            Dim probeCount As Integer = 0
            ' One shared context for the probes below: 300x200 DIP available, Default profile, DPI
            ' 1 and no theme. The FillWidth probe expects the 300 width from here.
            Dim context As New DRAVOLIOSizeContext(New SKSize(300.0F, 200.0F), DRAVOLIOSizeProfile.Default, 1.0F, Nothing)

            probeCount += 1
            ' IsNot compares references, so Normalize must return the shared Default instance
            ' itself; an equal new object fails.
            If DRAVOLIOSize.Normalize(Nothing) IsNot DRAVOLIOSize.Default Then
                AddError(findings, "DRAVOLIOSizeLayout.Behavior.NullIntent", "A missing size intent must normalize to DRAVOLIOSize.Default.")
            End If

            probeCount += 1
            Dim fill As DRAVOLIOSizeResult = DRAVOLIOSizeResolver.FromMeasured(New SKSize(100.0F, 32.0F), SKSize.Empty, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOSize.FillWidth, context)
            ' The expected 300 matches the context's available width, checked to within 0.01, and
            ' growth in width must be allowed.
            If Math.Abs(fill.DesiredSize.Width - 300.0F) > 0.01F OrElse Not fill.CanGrowWidth Then
                AddError(findings, "DRAVOLIOSizeLayout.Behavior.FillWidth", "FillWidth must take the whole finite available width and be allowed to grow.")
            End If

            probeCount += 1
            Dim hug As DRAVOLIOSizeResult = DRAVOLIOSizeResolver.FromMeasured(New SKSize(100.0F, 32.0F), SKSize.Empty, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOSize.HugContent, context, True, True)
            ' Fails if either axis may grow, or if the width drifts from the 100 measured width.
            If hug.CanGrowWidth OrElse hug.CanGrowHeight OrElse Math.Abs(hug.DesiredSize.Width - 100.0F) > 0.01F Then
                AddError(findings, "DRAVOLIOSizeLayout.Behavior.HugContent", "HugContent must keep the measured size and never grow.")
            End If

            probeCount += 1
            Dim overflow As DRAVOLIOSizeResult = DRAVOLIOSizeResolver.FromMeasured(New SKSize(100.0F, 32.0F), SKSize.Empty, SKSize.Empty, DRAVOLIOSize.Default, context, False, False, DRAVOLIOLayoutInset.Empty, New DRAVOLIOLayoutInset(4.0F), New DRAVOLIOLayoutInset(1.0F))
            ' Only the left and top edges of the hit and visual insets are compared.
            If overflow.HitOverflowInset.Left < overflow.VisualOverflowInset.Left OrElse overflow.HitOverflowInset.Top < overflow.VisualOverflowInset.Top Then
                AddError(findings, "DRAVOLIOSizeLayout.Behavior.HitCoversVisual", "Hit overflow must cover visual overflow.")
            End If

            probeCount += 1
            ' Every declared profile kind is checked, and each mismatch adds its own finding, with
            ' the kind name appended to the code.
            For Each kind As DRAVOLIOSizeProfileKind In [Enum].GetValues(GetType(DRAVOLIOSizeProfileKind))
                If DRAVOLIOSizeProfile.FromKind(kind).Kind <> kind Then
                    AddError(findings, "DRAVOLIOSizeLayout.Behavior.ProfilePreset." & kind.ToString(), "Every size profile kind must map to its own preset.")
                End If
            Next

            probeCount += 1
            ' Nothing thresholds mean the Default set. A width of 64 is below the default Minimal
            ' width of 120, so Collapsed is expected.
            If DRAVOLIOResponsiveLayoutResolver.ResolveMode(New SKSize(64.0F, 40.0F), Nothing) <> DRAVOLIOResponsiveLayoutMode.Collapsed Then
                AddError(findings, "DRAVOLIOSizeLayout.Behavior.TinyCollapsed", "Tiny bounds must resolve to the Collapsed mode.")
            End If

            probeCount += 1
            If Math.Abs(DRAVOLIOLayoutSpacingResolver.Resolve(DRAVOLIOLayoutSpacing.Medium, DRAVOLIOSizeProfile.Default) - 12.0F) > 0.01F Then
                AddError(findings, "DRAVOLIOSizeLayout.Behavior.Spacing", "Medium spacing must resolve to 12 logical units in the Default profile.")
            End If

            Return New DRAVOLIOSizeLayoutBehavioralLockdownReport(probeCount, findings)
        End Function

        ''' <summary>
        ''' Every finding this auditor adds has Error severity.
        ''' </summary>
        Private Shared Sub AddError(findings As IList(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding), code As String, message As String)
            findings.Add(New DRAVOLIOSizeLayoutBehavioralLockdownFinding(DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity.Error, code, message))
        End Sub

    End Class

End Namespace
