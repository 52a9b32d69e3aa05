' Decides whether Theme Studio is ready. It builds a snapshot, compares its counts and flags with
' fixed thresholds, and records each failed check as a coded finding. The gate's Evaluate drives
' this: it gets the snapshot, adds Error or Warning findings, and wraps the snapshot's counts and
' the findings in a report. The report works out readiness again from its own counts and error
' findings, so its IsReady thresholds must stay in step with the checks in Evaluate. The two
' facade classes only forward to the builder, the gate and the surface catalog.
Imports System.Globalization

Namespace ThemeStudio

    ''' <summary>
    ''' Read-only record of one check result. A null code or message becomes an empty string, and
    ''' both are trimmed, so consumers never see Nothing in these properties.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOThemeStudioReadinessFinding
        Friend Sub New(code As String, message As String, severity As DRAVOLIOThemeStudioReadinessSeverity)
            Me.Code = (If(code, String.Empty)).Trim()
            Me.Message = (If(message, String.Empty)).Trim()
            Me.Severity = severity
        End Sub

        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property Severity As DRAVOLIOThemeStudioReadinessSeverity
    End Class

    ''' <summary>
    ''' Holds the counts and findings that Evaluate passes in. Each count is clamped at zero, so a
    ''' negative input such as -2 is stored as 0.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOThemeStudioReadinessReport
        Friend Sub New(themeCount As Integer,
                       materialCount As Integer,
                       materialProfileCount As Integer,
                       slotCount As Integer,
                       roleCount As Integer,
                       visualStyleCount As Integer,
                       contrastCheckCount As Integer,
                       findings As IEnumerable(Of DRAVOLIOThemeStudioReadinessFinding))
            Me.ThemeCount = Math.Max(0, themeCount)
            Me.MaterialCount = Math.Max(0, materialCount)
            Me.MaterialProfileCount = Math.Max(0, materialProfileCount)
            Me.SlotCount = Math.Max(0, slotCount)
            Me.RoleCount = Math.Max(0, roleCount)
            Me.VisualStyleCount = Math.Max(0, visualStyleCount)
            Me.ContrastCheckCount = Math.Max(0, contrastCheckCount)

            ' The findings are copied into a new list, so later changes to the caller's list do
            ' not alter the report. A Nothing sequence gives an empty list.
            Dim values As New List(Of DRAVOLIOThemeStudioReadinessFinding)()
            If findings IsNot Nothing Then values.AddRange(findings)
            Me.Findings = values.AsReadOnly()
        End Sub

        Friend ReadOnly Property ThemeCount As Integer
        Friend ReadOnly Property MaterialCount As Integer
        Friend ReadOnly Property MaterialProfileCount As Integer
        Friend ReadOnly Property SlotCount As Integer
        Friend ReadOnly Property RoleCount As Integer
        Friend ReadOnly Property VisualStyleCount As Integer
        Friend ReadOnly Property ContrastCheckCount As Integer
        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOThemeStudioReadinessFinding)

        ''' <summary>
        ''' Null findings are skipped, so they count toward neither ErrorCount nor WarningCount.
        ''' </summary>
        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return Findings.Where(Function(finding) finding IsNot Nothing AndAlso finding.Severity = DRAVOLIOThemeStudioReadinessSeverity.Error).Count()
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return Findings.Where(Function(finding) finding IsNot Nothing AndAlso finding.Severity = DRAVOLIOThemeStudioReadinessSeverity.Warning).Count()
            End Get
        End Property

        ''' <summary>
        ''' Warnings never block readiness; only error findings and the count thresholds do.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' These thresholds repeat the ones in Evaluate, so a report with no error findings
                ' but low counts is still not ready. The contrast limit grows with the themes: 3
                ' themes need at least 9 checks, and 4 themes need 12.
                Return ErrorCount = 0 AndAlso
                       ThemeCount >= 3 AndAlso
                       MaterialCount >= 8 AndAlso
                       MaterialProfileCount >= 5 AndAlso
                       SlotCount >= 10 AndAlso
                       RoleCount >= 8 AndAlso
                       VisualStyleCount >= 1 AndAlso
                       ContrastCheckCount >= ThemeCount * 3
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Runs every readiness check against a freshly built snapshot. It has a private constructor
    ''' and is used only through the shared Evaluate.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOThemeStudioReadinessGate
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each check runs on its own and appends a finding, so one report can carry several
        ''' errors. Only a missing snapshot stops the checks early.
        ''' </summary>
        Friend Shared Function Evaluate() As DRAVOLIOThemeStudioReadinessReport
            Dim findings As New List(Of DRAVOLIOThemeStudioReadinessFinding)()
            Dim snapshot = DRAVOLIOThemeStudioSnapshotBuilder.Build()
            If snapshot Is Nothing Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOThemeStudio.MissingSnapshot",
                    "Theme Studio snapshot builder returned Nothing.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
                ' All counts are zero here, so IsReady is false even apart from the single error.
                Return New DRAVOLIOThemeStudioReadinessReport(0, 0, 0, 0, 0, 0, 0, findings)
            End If

            If snapshot.ContractVersion <> 1 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOThemeStudio.ContractVersionMismatch",
                    "Theme Studio snapshot contract version is not current.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            If snapshot.ThemeCount < 3 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOThemeStudio.NotEnoughThemes",
                    "Theme Studio requires the three built-in DRAVOLIOSignature themes to be visible.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            ' Counts the entries flagged as current and accepts exactly one. Zero or two current
            ' entries give the same error.
            If snapshot.Themes.Where(Function(theme) theme IsNot Nothing AndAlso theme.IsCurrent).Count() <> 1 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOThemeStudio.InvalidCurrentTheme",
                    "Exactly one Theme Studio theme entry must be marked as current.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            If snapshot.MaterialCount < 8 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOSurfaceDesigner.NotEnoughMaterials",
                    "Surface Designer must expose all built-in reusable surface materials.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            If snapshot.MaterialProfileCount < 5 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOSurfaceDesigner.NotEnoughMaterialProfiles",
                    "Surface Designer must expose reusable material profiles for generic slot distribution.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            ' Counts the profiles that report native assignments. Fewer than two is an error even
            ' when MaterialProfileCount passes.
            If snapshot.MaterialProfiles.Where(Function(profile) profile IsNot Nothing AndAlso profile.HasNativeAssignments).Count() < 2 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOSurfaceDesigner.MissingNativeMaterialProfiles",
                    "Surface Designer must expose native/identity-preserving material profiles without dissolving them into theme colors.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            If snapshot.SlotCount < 10 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOSurfaceDesigner.NotEnoughSlots",
                    "Surface Designer must expose the reusable generic surface slot matrix.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            If snapshot.RoleCount < 8 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOSurfaceDesigner.NotEnoughRoles",
                    "Surface Designer must expose the reusable surface role matrix.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            If snapshot.VisualStyleCount < 1 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOSurfaceDesigner.MissingVisualStyles",
                    "Surface Designer must expose at least one reusable surface visual style.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            ' Uses the snapshot's own ThemeCount, so with no themes the requirement drops to zero
            ' and this check passes.
            If snapshot.ContrastCheckCount < snapshot.ThemeCount * 3 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOThemeStudio.MissingContrastChecks",
                    "Theme Studio must produce the minimum contrast matrix for every theme.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            ' Failed contrast checks raise only a warning. The count is written in invariant form,
            ' so 4 failures give "4 contrast checks are below their target ratio."
            Dim failedContrasts = snapshot.ContrastChecks.Where(Function(check) check IsNot Nothing AndAlso Not check.Passes).Count()
            If failedContrasts > 0 Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOThemeStudio.ContrastWarning",
                    failedContrasts.ToString(CultureInfo.InvariantCulture) & " contrast checks are below their target ratio.",
                    DRAVOLIOThemeStudioReadinessSeverity.Warning))
            End If

            ' The report's IsReady does not read this snapshot flag directly. It affects readiness
            ' only through the error added here, which raises ErrorCount.
            If Not snapshot.ReadyForDesignerPreview Then
                findings.Add(New DRAVOLIOThemeStudioReadinessFinding(
                    "DRAVOLIOThemeStudio.SnapshotNotPreviewReady",
                    "The snapshot is missing required designer preview facts.",
                    DRAVOLIOThemeStudioReadinessSeverity.Error))
            End If

            Return New DRAVOLIOThemeStudioReadinessReport(
                snapshot.ThemeCount,
                snapshot.MaterialCount,
                snapshot.MaterialProfileCount,
                snapshot.SlotCount,
                snapshot.RoleCount,
                snapshot.VisualStyleCount,
                snapshot.ContrastCheckCount,
                findings)
        End Function
    End Class

    ''' <summary>
    ''' Entry points that forward to the builder and the gate. EvaluateReadiness builds its own
    ''' snapshot, so calling both methods builds two separate snapshots.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOThemeStudio
        Private Sub New()
        End Sub

        Friend Shared Function CreateSnapshot() As DRAVOLIOThemeStudioSnapshot
            Return DRAVOLIOThemeStudioSnapshotBuilder.Build()
        End Function

        Friend Shared Function EvaluateReadiness() As DRAVOLIOThemeStudioReadinessReport
            Return DRAVOLIOThemeStudioReadinessGate.Evaluate()
        End Function
    End Class

    ''' <summary>
    ''' Read-only access to the surface catalog. Each call forwards to the same catalog factory the
    ''' snapshot builder uses.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceDesigner
        Private Sub New()
        End Sub

        Friend Shared Function GetMaterials() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialEntry)
            Return DRAVOLIOSurfaceDesignerCatalog.CreateMaterialEntries()
        End Function

        Friend Shared Function GetMaterialProfiles() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)
            Return DRAVOLIOSurfaceDesignerCatalog.CreateMaterialProfileEntries()
        End Function

        Friend Shared Function GetSlots() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerSlotEntry)
            Return DRAVOLIOSurfaceDesignerCatalog.CreateSlotEntries()
        End Function

        Friend Shared Function GetRoles() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerRoleEntry)
            Return DRAVOLIOSurfaceDesignerCatalog.CreateRoleEntries()
        End Function

        Friend Shared Function GetVisualStyles() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)
            Return DRAVOLIOSurfaceDesignerCatalog.CreateVisualStyleEntries()
        End Function
    End Class

End Namespace
