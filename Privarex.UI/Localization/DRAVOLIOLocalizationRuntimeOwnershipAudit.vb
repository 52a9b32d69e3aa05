' Audits the localization runtime with four probes and packs the results into an immutable report.
' The probes cover readiness, text resolution for each catalog entry, RTL culture facts, and the
' public methods of DRAVOLIOLocalizationRtl. VerifyCurrent takes one snapshot up front, then
' passes a shared findings list and a ByRef probe counter through each probe in turn. It hands the
' counts and findings to the report constructor. The report derives error and warning totals, a
' closed verdict and text summaries from that fixed list, so every read of one report gives the
' same answers.
Imports System.Collections.ObjectModel

Namespace Localization
    ''' <summary>
    ''' Runtime-inspectable ownership report for the Localization / RTL
    ''' foundation. The report is local value data so production code,
    ''' page-level tests, and future enterprise verification screens can read
    ''' the same findings without querying UI state.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationRuntimeOwnershipReport
        ''' <summary>
        ''' Built once in the constructor from a private copy of the caller's findings, so later
        ''' changes to the source sequence do not show up here; it is never Nothing and holds no
        ''' Nothing items.
        ''' </summary>
        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOLocalizationRuntimeOwnershipFinding)

        ''' <summary>
        ''' Negative counts are clamped to zero, a Nothing findings sequence gives an empty report,
        ''' and Nothing items are dropped, so the derived properties can walk the list without
        ''' checking the list itself.
        ''' </summary>
        Friend Sub New(cultureCount As Integer, stringCount As Integer, probeCount As Integer, publicGatewayMethodCount As Integer, findings As IEnumerable(Of DRAVOLIOLocalizationRuntimeOwnershipFinding))
            _CultureCount = Math.Max(0, cultureCount)
            _StringCount = Math.Max(0, stringCount)
            _ProbeCount = Math.Max(0, probeCount)
            _PublicGatewayMethodCount = Math.Max(0, publicGatewayMethodCount)
            Dim values As New List(Of DRAVOLIOLocalizationRuntimeOwnershipFinding)()
            If findings IsNot Nothing Then
                For Each item As DRAVOLIOLocalizationRuntimeOwnershipFinding In findings
                    If item IsNot Nothing Then
                        values.Add(item)
                    End If
                Next
            End If

            _findings = New ReadOnlyCollection(Of DRAVOLIOLocalizationRuntimeOwnershipFinding)(values)
        End Sub

        Friend ReadOnly Property CultureCount As Integer
        Friend ReadOnly Property StringCount As Integer
        Friend ReadOnly Property ProbeCount As Integer
        Friend ReadOnly Property PublicGatewayMethodCount As Integer

        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOLocalizationRuntimeOwnershipFinding)
            Get
                Return _findings
            End Get
        End Property

        ''' <summary>
        ''' Recomputed on each read by scanning the findings; Info findings count toward neither
        ''' this nor WarningCount.
        ''' </summary>
        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Warning)
            End Get
        End Property

        Friend ReadOnly Property IsClosed As Boolean
            Get
                ' Warnings never block closure; only errors do. Example: 3 cultures, 12 strings, 4
                ' probes, 0 errors and 2 warnings gives True, while 2 cultures with no errors
                ' gives False.
                Return ProbeCount > 0 AndAlso CultureCount >= 3 AndAlso StringCount >= 3 AndAlso ErrorCount = 0
            End Get
        End Property

        ''' <summary>
        ''' All numbers use the invariant culture so the text does not change with the thread's
        ''' culture, e.g. "... 3 culture(s), 12 localizable string(s), 4 probe(s), 0 error(s), 1
        ''' warning(s)."
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                Return "Localization / RTL runtime ownership: " & CultureCount.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                    " culture(s), " & StringCount.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                    " localizable string(s), " & ProbeCount.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                    " probe(s), " & ErrorCount.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                    " error(s), " & WarningCount.ToString(System.Globalization.CultureInfo.InvariantCulture) & " warning(s)."
            End Get
        End Property

        ''' <summary>
        ''' Returns findings in stored order, Info findings included, and stops once the limit is
        ''' reached. A maxItems of zero or less is treated as 1, so a report with findings always
        ''' yields at least one line, and a report with none yields an empty list.
        ''' </summary>
        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            Dim values As New List(Of String)()
            Dim limit As Integer = Math.Max(1, maxItems)
            For Each finding As DRAVOLIOLocalizationRuntimeOwnershipFinding In _findings
                If finding IsNot Nothing Then
                    values.Add(finding.ToString())
                    If values.Count >= limit Then Exit For
                End If
            Next

            Return New ReadOnlyCollection(Of String)(values)
        End Function

        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            ' Starts with the summary plus four fixed route statements, then appends only warning
            ' and error findings. The 18-entry cap leaves room for at most 13 findings after the
            ' five fixed lines; later ones are skipped silently.
            Dim values As New List(Of String) From {
                Summary,
                "Runtime text route: DRAVOLIOLocalization.ResolveText is the Friend-owned resolver for product strings.",
                "Catalog route: DRAVOLIOLocalization.GetStrings exposes the current Friend-owned catalog without opening a public translation API.",
                "RTL route: DRAVOLIOLocalization.ResolveCulture owns direction and mirrored-layout facts; DRAVOLIOLocalizationRtl only attaches the product page.",
                "Fallback route: unknown keys return a caller fallback or the key without throwing or mutating thread culture."
            }

            For Each finding As DRAVOLIOLocalizationRuntimeOwnershipFinding In _findings
                If finding IsNot Nothing AndAlso finding.Severity <> DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Info AndAlso values.Count < 18 Then
                    values.Add(finding.ToString())
                End If
            Next

            Return New ReadOnlyCollection(Of String)(values)
        End Function

        ''' <summary>
        ''' Linear scan matching severity exactly; ErrorCount and WarningCount both call it, so each
        ''' read of either walks the whole list.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity) As Integer
            Dim count As Integer = 0
            For Each finding As DRAVOLIOLocalizationRuntimeOwnershipFinding In _findings
                If finding IsNot Nothing AndAlso finding.Severity = severity Then
                    count += 1
                End If
            Next

            Return count
        End Function
    End Class

    ''' <summary>
    ''' Audits that the current localization runtime has a deterministic owner
    ''' before installed customers depend on it for product-wide language and
    ''' RTL behavior.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationRuntimeOwnershipAudit
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs the probes in a fixed order against live localization state and returns a new
        ''' report on each call. Each of the four probes increments probeCount once before doing
        ''' anything else, so a completed run reports exactly 4 probes even when a probe exits
        ''' early.
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOLocalizationRuntimeOwnershipReport
            Dim findings As New List(Of DRAVOLIOLocalizationRuntimeOwnershipFinding)()
            Dim probeCount As Integer = 0
            ' The snapshot is taken once and reused for both the counts and the text-resolver
            ' probe, so both see the same catalog; a Nothing snapshot gives zero counts here and a
            ' SnapshotMissing error later.
            Dim snapshot As DRAVOLIOLocalizationSnapshot = DRAVOLIOLocalization.CreateSnapshot()
            Dim cultureCount As Integer = If(snapshot Is Nothing, 0, snapshot.CultureCount)
            Dim stringCount As Integer = If(snapshot Is Nothing, 0, snapshot.LocalizedStringCount)

            VerifyReadiness(findings, probeCount)
            VerifyRuntimeTextResolver(snapshot, findings, probeCount)
            VerifyRtlCultureFacts(findings, probeCount)
            ' The gateway probe returns the number of public static methods it found, not a count
            ' of findings.
            Dim publicGatewayMethodCount As Integer = VerifyPublicBoundary(findings, probeCount)

            ' An Info finding is added only when no probe reported anything, so Findings is never
            ' empty. It affects neither ErrorCount nor WarningCount and is left out of
            ' CreateSummaryDetails.
            If findings.Count = 0 Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Info(
                    "DRAVOLIOLocalizationRuntimeOwnership.NoFindings",
                    "LocalizationSystem",
                    "Localization / RTL runtime ownership probes completed without warning or error findings."))
            End If

            Return New DRAVOLIOLocalizationRuntimeOwnershipReport(cultureCount, stringCount, probeCount, publicGatewayMethodCount, findings)
        End Function

        ''' <summary>
        ''' Turns the readiness gate's report into ownership findings, keeping each readiness
        ''' finding's own code and message but attributing it to the readiness gate.
        ''' </summary>
        Private Shared Sub VerifyReadiness(findings As IList(Of DRAVOLIOLocalizationRuntimeOwnershipFinding), ByRef probeCount As Integer)
            probeCount += 1
            Dim report As DRAVOLIOLocalizationReadinessReport = DRAVOLIOLocalization.EvaluateReadiness()
            If report Is Nothing Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    "DRAVOLIOLocalizationRuntimeOwnership.ReadinessMissing",
                    "DRAVOLIOLocalization.EvaluateReadiness",
                    "Localization readiness returned no report, so runtime ownership cannot be trusted."))
                Return
            End If

            ' A not-ready report adds its own error but still falls through, so the individual
            ' readiness findings that explain why are forwarded as well.
            If Not report.IsReady Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    "DRAVOLIOLocalizationRuntimeOwnership.ReadinessBlocked",
                    "DRAVOLIOLocalizationReadinessGate",
                    "Localization readiness is not complete enough for runtime text and RTL ownership."))
            End If

            ' Only Error and Warning severities are forwarded; any other readiness severity is
            ' dropped rather than mapped to Info.
            For Each finding As DRAVOLIOLocalizationReadinessFinding In report.Findings
                If finding IsNot Nothing Then
                    If finding.Severity = DRAVOLIOLocalizationReadinessSeverity.Error Then
                        findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                            finding.Code,
                            "DRAVOLIOLocalizationReadinessGate",
                            finding.Message))
                    ElseIf finding.Severity = DRAVOLIOLocalizationReadinessSeverity.Warning Then
                        findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Warning(
                            finding.Code,
                            "DRAVOLIOLocalizationReadinessGate",
                            finding.Message))
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Checks every catalog entry against the resolver in four cultures, flags duplicate keys,
        ''' and finally probes the fallback path with a key expected to be unknown.
        ''' </summary>
        Private Shared Sub VerifyRuntimeTextResolver(snapshot As DRAVOLIOLocalizationSnapshot, findings As IList(Of DRAVOLIOLocalizationRuntimeOwnershipFinding), ByRef probeCount As Integer)
            probeCount += 1
            If snapshot Is Nothing Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    "DRAVOLIOLocalizationRuntimeOwnership.SnapshotMissing",
                    "DRAVOLIOLocalization.CreateSnapshot",
                    "Localization snapshot is required before runtime text lookup can be verified."))
                Return
            End If

            ' The comparison ignores case, so keys such as Home.Title and home.title count as
            ' duplicates even though they differ ordinally.
            Dim seenKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each entry As DRAVOLIOLocalizationStringEntry In snapshot.LocalizedStrings
                If entry IsNot Nothing Then
                    ' A duplicate still has its text checked below, so one duplicated key can also
                    ' produce TextMismatch errors when the resolver returns the other entry's
                    ' text.
                    If Not seenKeys.Add(entry.Key) Then
                        findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                            "DRAVOLIOLocalizationRuntimeOwnership.DuplicateKey",
                            entry.Key,
                            "Localization string keys must be unique so runtime lookup has one owner."))
                    End If

                    AssertResolvedText(findings, entry.Key, "en-US", entry.EnglishText)
                    AssertResolvedText(findings, entry.Key, "de-DE", entry.GermanText)
                    ' Both Arabic cultures are expected to resolve to the same ArabicText value,
                    ' since each entry carries only one Arabic string.
                    AssertResolvedText(findings, entry.Key, "ar-SY", entry.ArabicText)
                    AssertResolvedText(findings, entry.Key, "ar-SA", entry.ArabicText)
                End If
            Next

            ' The result must match the supplied fallback exactly under ordinal comparison;
            ' returning the key itself fails this check.
            If Not String.Equals(DRAVOLIOLocalization.ResolveText("Product.Unknown.Key", "de-DE", "Fallback text"), "Fallback text", StringComparison.Ordinal) Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    "DRAVOLIOLocalizationRuntimeOwnership.FallbackBroken",
                    "DRAVOLIOLocalization.ResolveText",
                    "Unknown localization keys must return caller fallback text before returning the key."))
            End If
        End Sub

        ''' <summary>
        ''' Adds a TextMismatch error whose subject reads "key @ culture" (e.g. "Home.Title @
        ''' de-DE") when the resolver output differs from the catalog text. The comparison is
        ''' ordinal, so differences in case or whitespace also count as mismatches.
        ''' </summary>
        Private Shared Sub AssertResolvedText(findings As IList(Of DRAVOLIOLocalizationRuntimeOwnershipFinding), key As String, cultureName As String, expectedText As String)
            If Not String.Equals(DRAVOLIOLocalization.ResolveText(key, cultureName, String.Empty), expectedText, StringComparison.Ordinal) Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    "DRAVOLIOLocalizationRuntimeOwnership.TextMismatch",
                    key & " @ " & cultureName,
                    "Runtime text resolver returned a value different from the catalog-owned localized string."))
            End If
        End Sub

        ''' <summary>
        ''' Checks that ar-SY resolves as right-to-left with a mirrored layout, and that an
        ''' unrecognised culture name falls back to en-US.
        ''' </summary>
        Private Shared Sub VerifyRtlCultureFacts(findings As IList(Of DRAVOLIOLocalizationRuntimeOwnershipFinding), ByRef probeCount As Integer)
            probeCount += 1
            Dim arabicProfile As DRAVOLIOLocalizationCultureEntry = DRAVOLIOLocalization.ResolveCulture("ar-SY")
            ' A Nothing profile fails both this check and the mirrored-layout check, producing two
            ' errors for one cause.
            If arabicProfile Is Nothing OrElse Not arabicProfile.IsRightToLeft Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    "DRAVOLIOLocalizationRuntimeOwnership.RtlCultureMissing",
                    "ar-SY",
                    "Arabic product culture must resolve as right-to-left."))
            End If

            If arabicProfile Is Nothing OrElse Not arabicProfile.UsesMirroredLayout Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    "DRAVOLIOLocalizationRuntimeOwnership.MirroredLayoutMissing",
                    "ar-SY",
                    "Arabic product culture must request mirrored layout facts."))
            End If

            Dim fallbackProfile As DRAVOLIOLocalizationCultureEntry = DRAVOLIOLocalization.ResolveCulture("unknown-culture")
            ' The culture name is compared ignoring case, so en-us also passes.
            If fallbackProfile Is Nothing OrElse Not String.Equals(fallbackProfile.CultureName, "en-US", StringComparison.OrdinalIgnoreCase) Then
                findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                    "DRAVOLIOLocalizationRuntimeOwnership.CultureFallbackBroken",
                    "DRAVOLIOLocalization.ResolveCulture",
                    "Unknown cultures must resolve to the English product profile without throwing."))
            End If
        End Sub

        ''' <summary>
        ''' Counts the public static methods on DRAVOLIOLocalizationRtl and flags each one not named
        ''' AttachPage. Example: if the type declared AttachPage and ResolveText as public static,
        ''' the result is 2 with one PublicBoundaryLeak error. Instance methods are not requested by
        ''' the binding flags, and AttachPage overloads each count without raising an error.
        ''' </summary>
        Private Shared Function VerifyPublicBoundary(findings As IList(Of DRAVOLIOLocalizationRuntimeOwnershipFinding), ByRef probeCount As Integer) As Integer
            probeCount += 1
            ' Only public static methods declared on DRAVOLIOLocalizationRtl itself are examined.
            ' Property accessors and operators are excluded by IsSpecialName.
            Dim methods As System.Reflection.MethodInfo() = GetType(DRAVOLIOLocalizationRtl).GetMethods(System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public)
            Dim publicMethodCount As Integer = 0

            For Each methodItem As System.Reflection.MethodInfo In methods
                If methodItem IsNot Nothing AndAlso Not methodItem.IsSpecialName AndAlso methodItem.DeclaringType Is GetType(DRAVOLIOLocalizationRtl) Then
                    publicMethodCount += 1
                    Dim name As String = methodItem.Name
                    ' The name match is ordinal, so attachPage would be reported as a leak.
                    If Not String.Equals(name, "AttachPage", StringComparison.Ordinal) Then
                        findings.Add(DRAVOLIOLocalizationRuntimeOwnershipFinding.Error(
                            "DRAVOLIOLocalizationRuntimeOwnership.PublicBoundaryLeak",
                            "DRAVOLIOLocalizationRtl." & name,
                            "The public Localization / RTL gateway may expose host attachment only; runtime text lookup and catalogs must remain Friend-owned."))
                    End If
                End If
            Next

            ' The count includes AttachPage, so it is not the number of leaks.
            Return publicMethodCount
        End Function
    End Class
End Namespace
