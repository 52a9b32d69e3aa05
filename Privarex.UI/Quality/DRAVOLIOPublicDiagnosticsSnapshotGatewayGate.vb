' Checks that the public diagnostics gateway records a diagnostic-only probe fault and exposes it
' through a read-only snapshot whose public types carry neither the internal record type nor
' source-location properties. EvaluateFindings first records the probe through
' DRAVOLIOExceptionSilencer. It then reads a snapshot from DRAVOLIOApplication.Diagnostics and
' looks for the probe by its context, so the probe has to be recorded before the snapshot is
' taken. Every failed check adds a finding to one shared list. A missing prerequisite ends the run
' early, while projection problems are collected together, and two reflection checks on the public
' types close the run. Passes reports success only when the list comes back empty.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Reflection
Imports Privarex.UI.Application
Imports Privarex.UI.Diagnostics

Namespace Quality
''' <summary>
''' Public diagnostics snapshot validation.
''' The gate exercises the safe fault channel through DRAVOLIOApplication.Diagnostics without
''' exposing render/input/lifecycle catch-site classification or leaking runtime internals
''' into the public snapshot shape.
'''
''' Runtime fault record example:
''' context=DRAVOLIOPublicDiagnosticsSnapshotGatewayGate.PublicSnapshotProbe,
''' severity=Recoverable, category=DiagnosticOnly.
'''
''' Release out-of-gate handling:
''' Leave this gate enabled permanently in release regression runs to prove that
''' public diagnostics snapshot access remains available without becoming a repair or
''' recovery entry point.
''' </summary>
Friend NotInheritable Class DRAVOLIOPublicDiagnosticsSnapshotGatewayGate
    ''' <summary>
    ''' Used both when recording the probe and when searching the snapshot, where it is compared
    ''' ordinally with each summary's Context, so the projection must carry the context text
    ''' unchanged for the probe to be found.
    ''' </summary>
    Private Const ProbeContext As String = "DRAVOLIOPublicDiagnosticsSnapshotGatewayGate.PublicSnapshotProbe"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs the full evaluation on every call, so each call repeats the probe against the
    ''' diagnostics channel; True means no findings were produced.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Return EvaluateFindings().Count = 0
    End Function

    ''' <summary>
    ''' Findings appear in the order the checks run. An early return hands back whatever has been
    ''' collected so far, which is usually just the blocking finding.
    ''' </summary>
    Friend Shared Function EvaluateFindings() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
        Dim findings As New System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding)()

        ' Every later step reads through DRAVOLIOApplication.Diagnostics, so the gate stops at the
        ' first finding.
        If DRAVOLIOApplication.Diagnostics Is Nothing Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="diagnostics",
                checkName:="PublicSnapshotGateway",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="DRAVOLIOApplication.Diagnostics returned Nothing."))
            Return findings
        End If

        ' The all-False strict-mode scope keeps strict switches set elsewhere from turning the
        ' swallow call into a thrown exception. If it throws anyway, there is no recorded probe to
        ' look for, so the gate reports PublicSnapshotProbe and stops.
        Try
            Using New DRAVOLIORuntimeFaultStrictModeScope(False, False, False)
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    New System.InvalidOperationException("Public diagnostics snapshot probe."),
                    ProbeContext)
            End Using
        Catch ex As System.Exception
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="diagnostics",
                checkName:="PublicSnapshotProbe",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Public diagnostics probe could not record a safe runtime fault: " & ex.GetType().FullName))
            Return findings
        End Try

        Dim snapshot As DRAVOLIOApplicationDiagnosticsSnapshot = Nothing
        Try
            ' The snapshot is read only after the probe, so the probe's context should be among
            ' RecentFaults. Any exception from GetSnapshot is reported by its type name and ends
            ' the run.
            snapshot = DRAVOLIOApplication.Diagnostics.GetSnapshot(64)
        Catch ex As System.Exception
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="diagnostics",
                checkName:="PublicSnapshotRead",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="DRAVOLIOApplication.Diagnostics.GetSnapshot threw: " & ex.GetType().FullName))
            Return findings
        End Try

        If snapshot Is Nothing Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="diagnostics",
                checkName:="PublicSnapshotRead",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="DRAVOLIOApplication.Diagnostics.GetSnapshot returned Nothing."))
            Return findings
        End If

        ' A snapshot that does not report IsReadOnlySnapshot is flagged, but the run continues, so
        ' the fault checks below still report on the same snapshot.
        If Not snapshot.IsReadOnlySnapshot Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="diagnostics",
                checkName:="PublicSnapshotReadOnly",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Public diagnostics snapshot did not identify itself as read-only."))
        End If

        ' A Nothing collection stops the run because the loop below would have nothing to
        ' enumerate. An empty but non-null collection continues instead and ends in
        ' PublicFaultCount and PublicFaultVisibility findings.
        If snapshot.RecentFaults Is Nothing Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="diagnostics",
                checkName:="PublicRecentFaults",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Public diagnostics snapshot did not expose a non-null recent-fault collection."))
            Return findings
        End If

        ' The count and HasFaults must both say something is retained. For example,
        ' RetainedFaultCount 3 with HasFaults False still yields PublicFaultCount.
        If snapshot.RetainedFaultCount <= 0 OrElse Not snapshot.HasFaults Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="diagnostics",
                checkName:="PublicFaultCount",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Public diagnostics snapshot did not report retained runtime faults after a safe probe."))
        End If

        ' Set when any summary carries the probe context. The loop does not stop at the first
        ' match, so every summary with that context, including ones left by earlier runs, is
        ' checked, and each wrong one adds its own findings.
        Dim matchedProbe As Boolean = False
        For Each faultSummary As DRAVOLIOApplicationDiagnosticsFaultSummary In snapshot.RecentFaults
            If faultSummary Is Nothing Then
                Continue For
            End If

            If String.Equals(faultSummary.Context, ProbeContext, System.StringComparison.Ordinal) Then
                matchedProbe = True

                ' Severity and Category are compared as strings, ordinally, so the projection must
                ' read exactly "Recoverable" and "DiagnosticOnly"; a value of "recoverable" is
                ' reported as incorrect.
                If Not String.Equals(faultSummary.Severity, "Recoverable", System.StringComparison.Ordinal) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        subsystem:="diagnostics",
                        checkName:="PublicFaultSeverity",
                        severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        message:="Public diagnostics snapshot projected the probe severity incorrectly."))
                End If

                If Not String.Equals(faultSummary.Category, "DiagnosticOnly", System.StringComparison.Ordinal) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        subsystem:="diagnostics",
                        checkName:="PublicFaultCategory",
                        severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        message:="Public diagnostics snapshot projected the probe category incorrectly."))
                End If

                ' Both the exception type name and the message must contain non-whitespace text;
                ' either one blank adds a single PublicFaultSummary finding.
                If String.IsNullOrWhiteSpace(faultSummary.ExceptionTypeName) OrElse String.IsNullOrWhiteSpace(faultSummary.Message) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        subsystem:="diagnostics",
                        checkName:="PublicFaultSummary",
                        severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        message:="Public diagnostics snapshot did not expose safe exception summary data."))
                End If
            End If
        Next

        If Not matchedProbe Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="diagnostics",
                checkName:="PublicFaultVisibility",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Public diagnostics snapshot did not include the safe fault probe in its recent window."))
        End If

        ' Both shape checks use reflection on declared types, so their outcome does not depend on
        ' the snapshot's contents; they run only when the runtime checks above reach this point.
        ValidateNoInternalRuntimeRecordLeak(findings)
        ValidateNoSourceLocationLeak(findings)

        Return findings
    End Function

    ''' <summary>
    ''' Looks up RecentFaults by name on the snapshot type, reports PublicSnapshotShape if it is
    ''' absent, and otherwise tests the full name of its declared type for the internal record type.
    ''' </summary>
    Private Shared Sub ValidateNoInternalRuntimeRecordLeak(
        ByVal findings As System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding))
        Dim recentFaultsProperty As PropertyInfo = GetType(DRAVOLIOApplicationDiagnosticsSnapshot).GetProperty("RecentFaults")
        If recentFaultsProperty Is Nothing Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="diagnostics",
                checkName:="PublicSnapshotShape",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Public diagnostics snapshot is missing RecentFaults."))
            Return
        End If

        Dim propertyTypeName As String = recentFaultsProperty.PropertyType.FullName
        ' A closed generic's FullName embeds its type arguments, so a type such as IReadOnlyList`1
        ' over DRAVOLIORuntimeFaultRecord is caught by this substring test.
        If propertyTypeName IsNot Nothing AndAlso propertyTypeName.IndexOf("DRAVOLIORuntimeFaultRecord", System.StringComparison.Ordinal) >= 0 Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="diagnostics",
                checkName:="PublicInternalLeak",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Public diagnostics snapshot exposes DRAVOLIORuntimeFaultRecord in its public shape."))
        End If
    End Sub

    Private Shared Sub ValidateNoSourceLocationLeak(
        ByVal findings As System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding))
        ' Matches public instance property names only, ignoring case, so "sourceLine" is caught
        ' like "SourceLine". Each matching property adds its own finding naming it; property types
        ' are not inspected.
        For Each propertyInfo As PropertyInfo In GetType(DRAVOLIOApplicationDiagnosticsFaultSummary).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            If String.Equals(propertyInfo.Name, "SourceFile", System.StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(propertyInfo.Name, "SourceLine", System.StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(propertyInfo.Name, "FilePath", System.StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(propertyInfo.Name, "LineNumber", System.StringComparison.OrdinalIgnoreCase) Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    subsystem:="diagnostics",
                    checkName:="PublicSourceLocationLeak",
                    severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    message:="Public diagnostics fault summary exposes source-location detail: " & propertyInfo.Name))
            End If
        Next
    End Sub
End Class
End Namespace
