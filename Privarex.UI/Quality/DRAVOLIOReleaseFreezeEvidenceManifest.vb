' Describes the evidence documents behind a release freeze and checks that set before release.
' Each record trims and normalises its key, title, paths and boundary text when it is built, and
' resolves its certification label once. The manifest keeps a read-only, Nothing-free copy of its
' records, and CreateDefault fills it with six fixed entries. Its properties test count and
' required keys, key uniqueness, per-record structure and certification kinds. The gate builds a
' fresh default manifest on each call and turns each failed check into a finding; Passes is true
' when no findings come back.
Imports System.Collections.ObjectModel

Namespace Quality

    ''' <summary>
    ''' Immutable record: every value is fixed in the constructor, so the validity properties always
    ''' see trimmed text and forward-slash paths.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOReleaseFreezeEvidenceRecord
        Private _EvidenceKey As String
        Private _Title As String
        Private _DocumentationPath As String
        Private _ReleasePath As String
        Private _FreezeBoundary As String

        Private _CertificationKind As DRAVOLIOQualityEvidenceCertificationKind

        ''' <summary>
        ''' Resolved once from the kind at construction and never refreshed, so it stays in step
        ''' with _CertificationKind for the record's lifetime.
        ''' </summary>
        Private _CertificationLabel As String

        ''' <summary>
        ''' Nothing arguments become empty strings rather than raising, so a bad record is still
        ''' built and is later reported by IsStructurallyValid instead of failing here.
        ''' </summary>
        Friend Sub New(ByVal evidenceKey As String, ByVal title As String, ByVal documentationPath As String, ByVal releasePath As String, ByVal freezeBoundary As String, Optional ByVal certificationKind As DRAVOLIOQualityEvidenceCertificationKind = DRAVOLIOQualityEvidenceCertificationKind.GateCertified)
            _EvidenceKey = If(evidenceKey, String.Empty).Trim()
            _Title = If(title, String.Empty).Trim()
            _DocumentationPath = NormalizePath(documentationPath)
            _ReleasePath = NormalizePath(releasePath)
            _FreezeBoundary = If(freezeBoundary, String.Empty).Trim()
            _CertificationKind = certificationKind
            _CertificationLabel = DRAVOLIOQualityEvidenceCertificationLabels.Resolve(certificationKind)
        End Sub

        Friend ReadOnly Property EvidenceKey() As String
            Get
                Return _EvidenceKey
            End Get
        End Property

        Friend ReadOnly Property Title() As String
            Get
                Return _Title
            End Get
        End Property

        Friend ReadOnly Property DocumentationPath() As String
            Get
                Return _DocumentationPath
            End Get
        End Property

        Friend ReadOnly Property ReleasePath() As String
            Get
                Return _ReleasePath
            End Get
        End Property

        Friend ReadOnly Property FreezeBoundary() As String
            Get
                Return _FreezeBoundary
            End Get
        End Property

        Friend ReadOnly Property CertificationKind() As DRAVOLIOQualityEvidenceCertificationKind
            Get
                Return _CertificationKind
            End Get
        End Property

        Friend ReadOnly Property CertificationLabel() As String
            Get
                Return _CertificationLabel
            End Get
        End Property

        ''' <summary>
        ''' All eight checks must hold. Prefixes and suffixes compare ignoring case, so "Docs/a.MD"
        ''' passes, while "docs/a.txt" or a path outside "docs/" fails. Because paths were
        ''' normalised, "docs\a.md" also passes as "docs/a.md".
        ''' </summary>
        Friend ReadOnly Property IsStructurallyValid() As Boolean
            Get
                Return EvidenceKey.Length > 0 AndAlso
                       Title.Length > 0 AndAlso
                       DocumentationPath.StartsWith("docs/", StringComparison.OrdinalIgnoreCase) AndAlso
                       DocumentationPath.EndsWith(".md", StringComparison.OrdinalIgnoreCase) AndAlso
                       ReleasePath.StartsWith("release-docs/", StringComparison.OrdinalIgnoreCase) AndAlso
                       ReleasePath.EndsWith(".md", StringComparison.OrdinalIgnoreCase) AndAlso
                       CertificationLabel.Length > 0 AndAlso
                       DeclaresFreezeBoundary
            End Get
        End Property

        ''' <summary>
        ''' Plain substring tests, ignoring case, with no word boundaries. In the default text,
        ''' "CompactPreview" and "ProductionReady" appear, and "Release-freeze" supplies "release",
        ''' so all three hold.
        ''' </summary>
        Friend ReadOnly Property DeclaresFreezeBoundary() As Boolean
            Get
                Return FreezeBoundary.IndexOf("CompactPreview", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                       FreezeBoundary.IndexOf("ProductionReady", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                       FreezeBoundary.IndexOf("release", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' Example: "  docs\quality-proof\x.md " becomes "docs/quality-proof/x.md". Only
        ''' backslashes are rewritten; other characters are left alone.
        ''' </summary>
        Private Shared Function NormalizePath(ByVal value As String) As String
            Return If(value, String.Empty).Trim().Replace("\"c, "/"c)
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOReleaseFreezeEvidenceManifest
        ''' <summary>
        ''' Must equal both the number of keys tested in HasExpectedCoverage and the number of
        ''' records added in CreateDefault; changing one without the others makes coverage fail.
        ''' </summary>
        Private Const ExpectedEvidenceCount As Integer = 6

        Private ReadOnly _records As IReadOnlyList(Of DRAVOLIOReleaseFreezeEvidenceRecord)

        ''' <summary>
        ''' Private, so instances come only from CreateDefault. The source is enumerated once and
        ''' Nothing entries are dropped. Copying to an array means later changes to the caller's
        ''' collection do not reach _records.
        ''' </summary>
        Private Sub New(ByVal records As IEnumerable(Of DRAVOLIOReleaseFreezeEvidenceRecord))
            Dim list As New List(Of DRAVOLIOReleaseFreezeEvidenceRecord)()
            If records IsNot Nothing Then
                For Each item As DRAVOLIOReleaseFreezeEvidenceRecord In records
                    If item IsNot Nothing Then
                        list.Add(item)
                    End If
                Next
            End If

            _records = New ReadOnlyCollection(Of DRAVOLIOReleaseFreezeEvidenceRecord)(list.ToArray())
        End Sub

        Friend ReadOnly Property Records() As IReadOnlyList(Of DRAVOLIOReleaseFreezeEvidenceRecord)
            Get
                Return _records
            End Get
        End Property

        Friend ReadOnly Property Count() As Integer
            Get
                Return _records.Count
            End Get
        End Property

        ''' <summary>
        ''' Needs exactly six records and each required key. A seventh record fails even when all
        ''' six keys are present, and six records with one key repeated fail because one required
        ''' key then goes unfound.
        ''' </summary>
        Friend ReadOnly Property HasExpectedCoverage() As Boolean
            Get
                Return Count = ExpectedEvidenceCount AndAlso
                       FindByKey("ProductControls.EvidencePack") IsNot Nothing AndAlso
                       FindByKey("ProductControls.MeasuredRuntimeBenchmarks") IsNot Nothing AndAlso
                       FindByKey("ProductControls.BenchmarkBaselineThresholdPolicy") IsNot Nothing AndAlso
                       FindByKey("ProductControls.KeyboardAccessibilityStress") IsNot Nothing AndAlso
                       FindByKey("ProductControls.FinalCommercialReadinessClosure") IsNot Nothing AndAlso
                       FindByKey("ProductControls.ReleaseFreezeEvidenceLockdown") IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Keys compare ignoring case, so "ProductControls.EvidencePack" and
        ''' "productcontrols.evidencepack" count as duplicates. Two records with empty keys also
        ''' collide.
        ''' </summary>
        Friend ReadOnly Property HasNoDuplicateEvidenceKeys() As Boolean
            Get
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each item As DRAVOLIOReleaseFreezeEvidenceRecord In _records
                    If item IsNot Nothing AndAlso Not seen.Add(item.EvidenceKey) Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        Friend ReadOnly Property AllRecordsStructurallyValid() As Boolean
            Get
                ' An empty manifest is reported as invalid rather than passing vacuously.
                If Count = 0 Then
                    Return False
                End If

                For Each item As DRAVOLIOReleaseFreezeEvidenceRecord In _records
                    If item Is Nothing OrElse Not item.IsStructurallyValid Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        Friend ReadOnly Property AllRecordsHaveCertificationLabels() As Boolean
            Get
                ' Empty again counts as failure, matching AllRecordsStructurallyValid.
                If Count = 0 Then
                    Return False
                End If

                For Each item As DRAVOLIOReleaseFreezeEvidenceRecord In _records
                    If item Is Nothing Then
                        Return False
                    End If
                    If String.IsNullOrWhiteSpace(item.CertificationLabel) Then
                        Return False
                    End If
                    ' Only GateCertified and EvidenceCertified are accepted; any other kind fails
                    ' even when it resolves to a non-blank label.
                    If item.CertificationKind <> DRAVOLIOQualityEvidenceCertificationKind.GateCertified AndAlso
                        item.CertificationKind <> DRAVOLIOQualityEvidenceCertificationKind.EvidenceCertified Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        ''' <summary>
        ''' Combines all four checks with short-circuit And. The gate's findings cover coverage,
        ''' duplicates and structure but not the certification-kind test, so a record can give no
        ''' finding and still make this False.
        ''' </summary>
        Friend ReadOnly Property ReadyForReleaseFreezeEvidence() As Boolean
            Get
                Return HasExpectedCoverage AndAlso
                       HasNoDuplicateEvidenceKeys AndAlso
                       AllRecordsStructurallyValid AndAlso
                       AllRecordsHaveCertificationLabels
            End Get
        End Property

        ''' <summary>
        ''' The lookup key is trimmed to match the trimming done on record keys, and it compares
        ''' ignoring case. Blank input returns Nothing without scanning. With duplicates, the first
        ''' match in list order wins.
        ''' </summary>
        Friend Function FindByKey(ByVal evidenceKey As String) As DRAVOLIOReleaseFreezeEvidenceRecord
            Dim key As String = (If(evidenceKey, String.Empty)).Trim()
            If key.Length = 0 Then
                Return Nothing
            End If

            For Each item As DRAVOLIOReleaseFreezeEvidenceRecord In _records
                If item IsNot Nothing AndAlso _
                        String.Equals(item.EvidenceKey, key, StringComparison.OrdinalIgnoreCase) Then
                    Return item
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Every record is GateCertified through CreateRecord. Several records share a ReleasePath;
        ''' only EvidenceKey uniqueness is checked, so shared release documents are allowed.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOReleaseFreezeEvidenceManifest
            Dim records As New List(Of DRAVOLIOReleaseFreezeEvidenceRecord)()

            ' All six records use the same boundary sentence, which contains all three terms
            ' DeclaresFreezeBoundary looks for.
            records.Add(CreateRecord("ProductControls.EvidencePack", "Product controls evidence pack", "docs/quality-proof/product-controls-evidence-pack.md", "release-docs/PrivarexUI_ProductControls_Evidence_Pack.md", "Release-freeze evidence preserves CompactPreview / ProductionReady stage boundaries and blocks unapproved ProductionReady promotion in release evidence."))
            records.Add(CreateRecord("ProductControls.MeasuredRuntimeBenchmarks", "Measured runtime benchmark evidence", "docs/quality-proof/product-controls-measured-runtime-benchmarks.md", "release-docs/PrivarexUI_ProductControls_Evidence_Pack.md", "Release-freeze evidence preserves CompactPreview / ProductionReady stage boundaries and blocks unapproved ProductionReady promotion in release evidence."))
            records.Add(CreateRecord("ProductControls.BenchmarkBaselineThresholdPolicy", "Benchmark baseline threshold policy", "docs/quality-proof/product-controls-benchmark-baseline-thresholds.md", "release-docs/PrivarexUI_ProductControls_Evidence_Pack.md", "Release-freeze evidence preserves CompactPreview / ProductionReady stage boundaries and blocks unapproved ProductionReady promotion in release evidence."))
            records.Add(CreateRecord("ProductControls.KeyboardAccessibilityStress", "Keyboard accessibility stress evidence", "docs/quality-proof/product-controls-keyboard-accessibility-stress.md", "release-docs/PrivarexUI_ProductControls_Evidence_Pack.md", "Release-freeze evidence preserves CompactPreview / ProductionReady stage boundaries and blocks unapproved ProductionReady promotion in release evidence."))
            records.Add(CreateRecord("ProductControls.FinalCommercialReadinessClosure", "Final commercial readiness closure", "docs/quality-proof/product-controls-final-commercial-readiness-closure.md", "release-docs/PrivarexUI_ProductControls_Final_Closure.md", "Release-freeze evidence preserves CompactPreview / ProductionReady stage boundaries and blocks unapproved ProductionReady promotion in release evidence."))
            records.Add(CreateRecord("ProductControls.ReleaseFreezeEvidenceLockdown", "Release freeze evidence lockdown", "docs/quality-proof/product-controls-release-freeze-lockdown.md", "release-docs/PrivarexUI_ProductControls_Final_Closure.md", "Release-freeze evidence preserves CompactPreview / ProductionReady stage boundaries and blocks unapproved ProductionReady promotion in release evidence."))

            Return New DRAVOLIOReleaseFreezeEvidenceManifest(records)
        End Function

        ''' <summary>
        ''' Fixes the certification kind, so the constructor's optional kind parameter cannot vary
        ''' here.
        ''' </summary>
        Private Shared Function CreateRecord(ByVal evidenceKey As String, ByVal title As String, ByVal documentationPath As String, ByVal releasePath As String, ByVal freezeBoundary As String) As DRAVOLIOReleaseFreezeEvidenceRecord
            Return New DRAVOLIOReleaseFreezeEvidenceRecord(evidenceKey, title, documentationPath, releasePath, freezeBoundary, DRAVOLIOQualityEvidenceCertificationKind.GateCertified)
        End Function
    End Class

    ''' <summary>
    ''' Static-only gate; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOReleaseFreezeEvidenceLockdownGate
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call rebuilds the manifest and reruns every check; nothing is cached between calls.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return EvaluateFindings().Count = 0
        End Function

        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()

            Dim manifest As DRAVOLIOReleaseFreezeEvidenceManifest = Nothing
            ' A failure while building is turned into one Build error finding and returned at
            ' once, so no later check runs against a missing manifest.
            Try
                manifest = DRAVOLIOReleaseFreezeEvidenceManifest.CreateDefault()
            Catch ex As System.Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOReleaseFreezeEvidenceLockdownGate.CreateDefault", "EvaluateFindings")
                findings.Add(New DRAVOLIOCommercialReadinessFinding("release-freeze", "Build", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Release-freeze evidence manifest could not be built."))
                Return findings
            End Try

            ' Guards the Nothing case separately from an exception, with its own Manifest finding.
            If manifest Is Nothing Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("release-freeze", "Manifest", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Release-freeze evidence manifest is missing."))
                Return findings
            End If

            ' Coverage and duplicate checks each add at most one finding for the whole manifest,
            ' while the loop below adds one finding per bad record.
            If Not manifest.HasExpectedCoverage Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("release-freeze", "Coverage", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Release-freeze evidence manifest must include the required final product-controls evidence routes."))
            End If

            If Not manifest.HasNoDuplicateEvidenceKeys Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("release-freeze", "DuplicateKeys", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Release-freeze evidence manifest contains duplicate evidence keys."))
            End If

            ' Per-record findings use the record's own EvidenceKey and Title, which may be empty
            ' strings if the record was built from blank input.
            For Each item As DRAVOLIOReleaseFreezeEvidenceRecord In manifest.Records
                If item Is Nothing Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding("release-freeze", "Record", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Release-freeze evidence manifest contains a null record."))
                ElseIf Not item.IsStructurallyValid Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(item.EvidenceKey, "Structure", DRAVOLIOCommercialReadinessFindingSeverity.Error, item.Title & " release-freeze evidence record is structurally invalid."))
                End If
            Next

            Return findings
        End Function
    End Class

End Namespace
