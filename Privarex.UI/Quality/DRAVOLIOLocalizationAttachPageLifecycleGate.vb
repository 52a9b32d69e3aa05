' Acts as a pass/fail gate that checks RTL localization is reachable only through AttachPage, and
' that render-verification scenarios for it are classed as snapshot coverage rather than
' real-control coverage. Passes chains three probes with AndAlso and stops at the first False. The
' readiness probe pairs the readiness report and localization snapshot with a second run of the
' reflection-based gateway probe, so that probe can run twice in one Passes call. The scenario
' probe walks the render-verification catalog and reads tags through HasTag. Each probe logs any
' exception through the silencer and reports False.
Imports System.Reflection
Imports Privarex.UI.Localization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Verification

Namespace Quality

''' <summary>
''' Internal gate that proves render-verification taxonomy separates snapshot/readiness fallback paths
''' from real Attach/Detach lifecycle coverage.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationAttachPageLifecycleGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Return ProbeSnapshotReadinessDoesNotImplyAttachLifecycle() AndAlso
               ProbeRenderVerificationSeparatesSnapshotFromRealControl() AndAlso
               ProbePublicGatewaySurfaceIsAttachOnly()
    End Function

    Private Shared Function ProbeSnapshotReadinessDoesNotImplyAttachLifecycle() As Boolean
        Try
            ' A Nothing from either call makes the result False instead of throwing, because the
            ' null checks come first in the AndAlso chain below.
            Dim readiness As DRAVOLIOLocalizationReadinessReport = DRAVOLIOLocalizationReadinessGate.Evaluate()
            Dim snapshot As DRAVOLIOLocalizationSnapshot = DRAVOLIOLocalization.CreateSnapshot()

            ' Readiness and snapshot flags are not enough on their own. The public gateway check
            ' runs again here, so this probe also fails when DRAVOLIOLocalizationRtl exposes anything
            ' besides AttachPage.
            Return readiness IsNot Nothing AndAlso
                   snapshot IsNot Nothing AndAlso
                   readiness.IsReady _
                   AndAlso snapshot.ReadyForProductLayer _
                   AndAlso ProbePublicGatewaySurfaceIsAttachOnly()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                       "DRAVOLIOLocalizationAttachPageLifecycleGate.SnapshotSeparation",
                                                       "ProbeSnapshotReadinessDoesNotImplyAttachLifecycle")
            Return False
        End Try
    End Function

    Private Shared Function ProbeRenderVerificationSeparatesSnapshotFromRealControl() As Boolean
        Try
            Dim rtlScenarioCount As Integer = 0
            ' Null targets and targets without a scenario list are skipped rather than failing the
            ' gate.
            For Each target As DRAVOLIORenderVerificationTarget In DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets()
                If target Is Nothing OrElse target.Scenarios Is Nothing Then
                    Continue For
                End If

                ' Only scenarios keyed DRAVOLIOLocalizationRtl are judged. Each must carry the three
                ' snapshot tags and must not carry RealControl, so snapshot coverage is never
                ' counted as real-control lifecycle coverage.
                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    ' ComponentKey is matched case-insensitively. Scenarios for any other
                    ' component are ignored and do not count.
                    If scenario Is Nothing OrElse Not String.Equals(scenario.ComponentKey,
                                                                    "DRAVOLIOLocalizationRtl",
                                                                    StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If

                    rtlScenarioCount += 1

                    If HasTag(scenario, "RealControl") Then
                        Return False
                    End If

                    If Not HasTag(scenario, "ProductSnapshot") Then
                        Return False
                    End If

                    If Not HasTag(scenario, "SnapshotReadiness") Then
                        Return False
                    End If

                    If Not HasTag(scenario, "AttachPageLifecycleSeparate") Then
                        Return False
                    End If
                Next
            Next

            ' Requires at least one RTL scenario, so a catalog with none fails even though no
            ' scenario broke a rule.
            Return rtlScenarioCount > 0
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                       "DRAVOLIOLocalizationAttachPageLifecycleGate.RenderScenarioClassification",
                                                       "ProbeRenderVerificationSeparatesSnapshotFromRealControl")
            Return False
        End Try
    End Function

    Private Shared Function ProbePublicGatewaySurfaceIsAttachOnly() As Boolean
        Try
            ' DeclaredOnly with Public and Static limits the scan to public shared methods written
            ' on DRAVOLIOLocalizationRtl itself; inherited and instance methods are not inspected.
            Dim methods As MethodInfo() = GetType(DRAVOLIOLocalizationRtl).GetMethods(
                BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Static)
            Dim attachPageCount As Integer = 0

            For Each method As MethodInfo In methods
                ' IsSpecialName skips property accessors, event accessors and operator methods, so
                ' only ordinary methods are judged.
                If method Is Nothing OrElse method.IsSpecialName Then
                    Continue For
                End If

                ' The name comparison is case-sensitive. Any other public shared method, such as a
                ' public Detach helper, fails the gate.
                If Not String.Equals(method.Name, "AttachPage", StringComparison.Ordinal) Then
                    Return False
                End If

                ' IsNot compares type identity, so a return type that only implements IDisposable
                ' also fails.
                If method.ReturnType IsNot GetType(IDisposable) Then
                    Return False
                End If

                attachPageCount += 1
            Next

            ' Exactly two AttachPage overloads are required: a single overload or a third one both
            ' return False.
            Return attachPageCount = 2
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                       "DRAVOLIOLocalizationAttachPageLifecycleGate.PublicGatewaySurface",
                                                       "ProbePublicGatewaySurfaceIsAttachOnly")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Case-insensitive membership test. It returns False for a missing scenario, a Nothing tag
    ''' list or a blank tag, and Nothing entries in the list never match.
    ''' </summary>
    Private Shared Function HasTag(scenario As DRAVOLIORenderVerificationScenario,
                                   tag As String) As Boolean
        If scenario Is Nothing OrElse scenario.Tags Is Nothing OrElse String.IsNullOrWhiteSpace(tag) Then
            Return False
        End If

        For Each candidate As String In scenario.Tags
            If String.Equals(candidate, tag, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

End Class

End Namespace
