' Checks that two diagnostics failures stay contained yet remain visible as DiagnosticOnly faults:
' a failed release diagnostic write, and an exception thrown by a FaultRecorded subscriber. Each
' validation first triggers its failure. It then searches for the resulting record twice, once in
' the raw list from DRAVOLIORuntimeFaultChannel and once in the public snapshot from
' DRAVOLIOApplication.Diagnostics. Records are matched by exact context plus a fragment of the
' probe exception's message, so the trigger step must run before both searches. Both validations
' append to one findings list, and Passes succeeds only when it stays empty.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Application
Imports Privarex.UI.Diagnostics

Namespace Quality
''' <summary>
''' Runtime-fault validation for diagnostics logging and subscriber failures.
''' Diagnostics probes must stay non-fatal while still entering the retained runtime-fault channel.
'''
''' Runtime fault record example:
''' context=Privarex.UI.Diagnostics.LoggingFailure.ReleaseDiagnosticWrite,
''' category=DiagnosticOnly.
'''
''' Release out-of-gate handling:
''' Leave this gate enabled permanently in release regression runs to prove that
''' diagnostics access required by out-of-gate faults/recovery/state does not collapse
''' back into silent catch-all handling.
''' </summary>
Friend NotInheritable Class DRAVOLIORuntimeDiagnosticsFailureChannelGate
    ''' <summary>
    ''' The trigger record uses this context, while the checks below look for
    ''' "Privarex.UI.Diagnostics.SubscriberFailure", so the trigger record alone can never satisfy
    ''' them.
    ''' </summary>
    Private Const SubscriberTriggerContext As String = "DRAVOLIORuntimeDiagnosticsFailureChannelGate.SubscriberTrigger"
    ''' <summary>
    ''' These texts serve as the probe exceptions' messages and as the fragments searched for
    ''' afterwards, so the checks pass only if the text survives into the recorded Message.
    ''' </summary>
    Private Const LoggingFailureProbeMessage As String = "Simulated release diagnostics write failure."
    Private Const SubscriberFailureProbeMessage As String = "Simulated diagnostics subscriber failure."

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Return EvaluateFindings().Count = 0
    End Function

    ''' <summary>
    ''' The two validations are independent: findings from the logging proof do not stop the
    ''' subscriber proof from running.
    ''' </summary>
    Friend Shared Function EvaluateFindings() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
        Dim findings As New System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding)()

        ValidateLoggingFailureVisibility(findings)
        ValidateSubscriberFailureVisibility(findings)

        Return findings
    End Function

    ''' <summary>
    ''' If the proof call itself throws, there is nothing to look for, so
    ''' DiagnosticsLoggingFailureProbe is reported and both visibility checks are skipped.
    ''' </summary>
    Private Shared Sub ValidateLoggingFailureVisibility(ByVal findings As System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding))
        Try
            DRAVOLIOExceptionSilencer.RecordReleaseDiagnosticWriteFailureForProof(New System.IO.IOException(LoggingFailureProbeMessage))
        Catch ex As System.Exception
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="DiagnosticsLoggingFailureProbe",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Diagnostics logging-failure proof threw unexpectedly: " & ex.GetType().FullName))
            Return
        End Try

        AssertRuntimeRecordVisible(
            expectedContext:="Privarex.UI.Diagnostics.LoggingFailure.ReleaseDiagnosticWrite",
            expectedMessageFragment:=LoggingFailureProbeMessage,
            findings:=findings)
        AssertPublicSnapshotVisible(
            expectedContext:="Privarex.UI.Diagnostics.LoggingFailure.ReleaseDiagnosticWrite",
            expectedMessageFragment:=LoggingFailureProbeMessage,
            findings:=findings)
    End Sub

    Private Shared Sub ValidateSubscriberFailureVisibility(ByVal findings As System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding))
        ' The handler is kept in a local so that RemoveHandler receives the same delegate
        ' instance. A second lambda with identical code would be a different delegate and would
        ' leave this throwing handler attached.
        Dim handler As System.EventHandler(Of DRAVOLIORuntimeFaultEventArgs) =
            Sub(sender As Object, args As DRAVOLIORuntimeFaultEventArgs)
                Throw New System.InvalidOperationException(SubscriberFailureProbeMessage)
            End Sub

        AddHandler DRAVOLIORuntimeFaultChannel.FaultRecorded, handler
        Try
            ' Publish has to absorb the handler's InvalidOperationException. Any exception
            ' arriving in this catch means the failure escaped, and the visibility checks are
            ' skipped.
            DRAVOLIORuntimeFaultChannel.Publish(New DRAVOLIORuntimeFaultRecord(
                timestampUtc:=Privarex.UI.Timing.DRAVOLIOTimeProvider.UtcNowOffset(),
                severity:=DRAVOLIOExceptionSeverity.Recoverable,
                category:=DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                context:=SubscriberTriggerContext,
                sourceFile:="<Privarex.UI.Diagnostics.Proof>",
                sourceLine:=0,
                exceptionTypeName:=GetType(System.ApplicationException).FullName,
                message:="Triggering diagnostics subscriber failure proof.",
                occurrenceCount:=1,
                isFirstOccurrence:=True))
        Catch ex As System.Exception
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="DiagnosticsSubscriberFailureProbe",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Diagnostics subscriber-failure proof escaped the diagnostics boundary: " & ex.GetType().FullName))
            Return
        Finally
            ' Finally also runs on the Return in the catch, so the throwing handler is detached on
            ' every path and cannot fire for faults published later.
            RemoveHandler DRAVOLIORuntimeFaultChannel.FaultRecorded, handler
        End Try

        ' Passes only if the channel turned the handler's own exception into a record under the
        ' SubscriberFailure context with that handler's message.
        AssertRuntimeRecordVisible(
            expectedContext:="Privarex.UI.Diagnostics.SubscriberFailure",
            expectedMessageFragment:=SubscriberFailureProbeMessage,
            findings:=findings)
        AssertPublicSnapshotVisible(
            expectedContext:="Privarex.UI.Diagnostics.SubscriberFailure",
            expectedMessageFragment:=SubscriberFailureProbeMessage,
            findings:=findings)
    End Sub

    ''' <summary>
    ''' Reads the channel's retained list once and reports DiagnosticsFailureRuntimeVisibility
    ''' whenever ContainsRuntimeRecord returns False. That covers both a missing record and a latest
    ''' match whose category is not DiagnosticOnly.
    ''' </summary>
    Private Shared Sub AssertRuntimeRecordVisible(
        ByVal expectedContext As String,
        ByVal expectedMessageFragment As String,
        ByVal findings As System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding))
        Dim records As System.Collections.Generic.IReadOnlyList(Of DRAVOLIORuntimeFaultRecord) = DRAVOLIORuntimeFaultChannel.GetRecentFaultsSnapshot()
        If Not ContainsRuntimeRecord(records, expectedContext, expectedMessageFragment) Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="DiagnosticsFailureRuntimeVisibility",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Diagnostics failure context " & expectedContext & " did not reach the retained runtime-fault channel."))
        End If
    End Sub

    Private Shared Sub AssertPublicSnapshotVisible(
        ByVal expectedContext As String,
        ByVal expectedMessageFragment As String,
        ByVal findings As System.Collections.Generic.List(Of DRAVOLIOCommercialReadinessFinding))
        ' Searches RecentFaults in the order returned. A missing snapshot or collection is
        ' reported under the same check name as a missing match.
        Dim snapshot As DRAVOLIOApplicationDiagnosticsSnapshot = DRAVOLIOApplication.Diagnostics.GetSnapshot(256)
        If snapshot Is Nothing OrElse snapshot.RecentFaults Is Nothing Then
            findings.Add(New DRAVOLIOCommercialReadinessFinding(
                subsystem:="runtime-faults",
                checkName:="DiagnosticsFailurePublicSnapshot",
                severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                message:="Public diagnostics snapshot was not available while validating diagnostics failure visibility."))
            Return
        End If

        For Each faultSummary As DRAVOLIOApplicationDiagnosticsFaultSummary In snapshot.RecentFaults
            If faultSummary Is Nothing Then
                Continue For
            End If

            ' The first summary with the exact context and the message fragment decides the
            ' outcome; later duplicates are not examined.
            If String.Equals(faultSummary.Context, expectedContext, System.StringComparison.Ordinal) AndAlso
               faultSummary.Message IsNot Nothing AndAlso
               faultSummary.Message.IndexOf(expectedMessageFragment, System.StringComparison.Ordinal) >= 0 Then

                ' The category text is compared with the enum member's name, so the projection
                ' must expose it as, for example, "DiagnosticOnly". A mismatch is reported, but
                ' the record still counts as visible, so the method returns here without the
                ' not-visible finding.
                If Not String.Equals(faultSummary.Category, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly.ToString(), System.StringComparison.Ordinal) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        subsystem:="runtime-faults",
                        checkName:="DiagnosticsFailurePublicClassification",
                        severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        message:="Public diagnostics snapshot exposed diagnostics failure " & expectedContext & " with category " & faultSummary.Category & " instead of DiagnosticOnly."))
                End If

                Return
            End If
        Next

        findings.Add(New DRAVOLIOCommercialReadinessFinding(
            subsystem:="runtime-faults",
            checkName:="DiagnosticsFailurePublicSnapshot",
            severity:=DRAVOLIOCommercialReadinessFindingSeverity.Error,
            message:="Diagnostics failure context " & expectedContext & " was not visible through DRAVOLIOApplication.Diagnostics.GetSnapshot."))
    End Sub

    ''' <summary>
    ''' Walks the list from the last index to the first and stops at the first record whose context
    ''' matches exactly and whose message contains the fragment; the answer depends on that record's
    ''' category alone. For example, if an earlier matching record is DiagnosticOnly but the last
    ''' one is InputBoundary, the result is False. A Nothing list returns False.
    ''' </summary>
    Private Shared Function ContainsRuntimeRecord(
        ByVal records As System.Collections.Generic.IReadOnlyList(Of DRAVOLIORuntimeFaultRecord),
        ByVal expectedContext As String,
        ByVal expectedMessageFragment As String) As Boolean
        If records Is Nothing Then
            Return False
        End If

        For index As Integer = records.Count - 1 To 0 Step -1
            Dim record As DRAVOLIORuntimeFaultRecord = records(index)
            If record Is Nothing Then
                Continue For
            End If

            If String.Equals(record.Context, expectedContext, System.StringComparison.Ordinal) AndAlso
               record.Message IsNot Nothing AndAlso
               record.Message.IndexOf(expectedMessageFragment, System.StringComparison.Ordinal) >= 0 Then

                Return record.Category = DRAVOLIOExceptionHandlingCategory.DiagnosticOnly
            End If
        Next

        Return False
    End Function
End Class
End Namespace
