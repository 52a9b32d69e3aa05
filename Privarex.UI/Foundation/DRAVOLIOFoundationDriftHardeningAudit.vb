Option Strict On
Option Explicit On

Namespace Foundation

    ''' <summary>
    ''' Drift check of the foundation layer: owner types must stay internal, every evidence
    ''' report must be a named Markdown document and the gate chain must keep the quality runner, test suite and SDK harness.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationDriftHardeningReport

        ''' <summary>
        ''' Null findings give an empty list. The sequence is copied into a new read-only list, so
        ''' later changes to the caller's list do not reach the report.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOFoundationDriftHardeningStatus, findings As IEnumerable(Of String))
            Me.Status = status
            Me.Findings = If(findings, Enumerable.Empty(Of String)()).ToList().AsReadOnly()
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOFoundationDriftHardeningStatus
        Friend ReadOnly Property Findings As IReadOnlyList(Of String)

        Friend ReadOnly Property ReadyForDriftHardening As Boolean
            Get
                ' Only Closed counts as ready; any other status gives False.
                Return Status = DRAVOLIOFoundationDriftHardeningStatus.Closed
            End Get
        End Property

    End Class

    Friend NotInheritable Class DRAVOLIOFoundationDriftHardeningAudit

        ''' <summary>
        ''' The private constructor prevents instances, so the audit is used only through its shared
        ''' BuildCurrent.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The first kind of drift found sets the status; every finding is listed.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOFoundationDriftHardeningReport
            ' Every check reads this one inventory snapshot, so all findings refer to the same
            ' entries and gate names.
            Dim inventory = DRAVOLIOFoundationSystemInventoryAudit.BuildCurrent()
            Dim findings As New List(Of String)()
            Dim status As DRAVOLIOFoundationDriftHardeningStatus = DRAVOLIOFoundationDriftHardeningStatus.Closed

            For Each entry In inventory.Entries
                ' A missing owner type counts as drift in the same way as a public one.
                If entry.OwnerType Is Nothing OrElse entry.OwnerType.IsPublic Then
                    findings.Add("Foundation owner of " & entry.SystemName & " is public or missing.")
                    ' The order of the loops sets precedence. An owner finding outranks later
                    ' Markdown and gate findings, but those still add their text. Example: a
                    ' public owner plus a report named notes.txt gives two findings and status
                    ' PublicApiDrift.
                    If status = DRAVOLIOFoundationDriftHardeningStatus.Closed Then status = DRAVOLIOFoundationDriftHardeningStatus.PublicApiDrift
                End If
            Next

            For Each entry In inventory.Entries
                ' The suffix test ignores case, so a name ending in .MD passes. Entry names are
                ' trimmed and never null, so a blank name fails here and is reported.
                If Not entry.EvidenceReportName.EndsWith(".md", StringComparison.OrdinalIgnoreCase) Then
                    findings.Add("Evidence report of " & entry.SystemName & " is not a Markdown document: '" & entry.EvidenceReportName & "'.")
                    If status = DRAVOLIOFoundationDriftHardeningStatus.Closed Then status = DRAVOLIOFoundationDriftHardeningStatus.DocumentationDrift
                End If
            Next

            For Each gate In {"tools/quality/Run-PrivarexUIQuality.ps1", "eng/tests/Run-PrivarexUITestSuite.ps1", "eng/tests/Run-PrivarexUISdkHarness.ps1"}
                ' List Contains uses default string equality. A gate name that differs only in
                ' case or slash direction is therefore reported as missing.
                If Not inventory.RequiredGateNames.Contains(gate) Then
                    findings.Add("Gate chain is missing " & gate & ".")
                    If status = DRAVOLIOFoundationDriftHardeningStatus.Closed Then status = DRAVOLIOFoundationDriftHardeningStatus.GateDrift
                End If
            Next

            ' An empty inventory passes both entry loops without findings. It is reported only
            ' when no other check set the status, so if a gate is also missing, GateDrift stands
            ' and no empty-inventory finding is added.
            If inventory.Entries.Count = 0 AndAlso status = DRAVOLIOFoundationDriftHardeningStatus.Closed Then
                findings.Add("Foundation inventory is empty.")
                status = DRAVOLIOFoundationDriftHardeningStatus.Incomplete
            End If

            Return New DRAVOLIOFoundationDriftHardeningReport(status, findings)
        End Function

    End Class

End Namespace
