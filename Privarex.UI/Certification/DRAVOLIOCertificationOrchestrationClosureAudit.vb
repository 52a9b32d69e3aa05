' Checks whether Quality Orchestrator gate results line up with the declared Certification
' manifest, and records each mismatch as a readable finding. Verify first cleans the incoming
' gates and then builds a list of declared system keys with duplicates removed. It then checks the
' manifest itself and matches each gate's key against that list. The findings list is passed into
' the key builder, so every problem ends up in one place. The resulting report counts as closed
' only when at least one gate ran and no finding was recorded, and key matching is trimmed and
' case-insensitive throughout.
Imports System.Collections.ObjectModel

Namespace Certification
	Friend NotInheritable Class DRAVOLIOCertificationOrchestrationClosureAudit
		Private Sub New()
		End Sub

		''' <summary>
		''' Findings are added in a fixed order: empty gate input, manifest entry problems, the
		''' missing self-entry, manifest availability and state, then per-gate key problems. A null
		''' manifest still produces a report: its entry list is empty, so both the self-entry
		''' finding and the unavailable finding are added.
		''' </summary>
		Friend Shared Function Verify(gateResults As IEnumerable(Of DRAVOLIOQualityGateResult)) As DRAVOLIOCertificationOrchestrationClosureReport
			Dim orchestratedResults As IReadOnlyList(Of DRAVOLIOQualityGateResult) = NormalizeGateResults(gateResults)
			Dim findings As New List(Of String)()
			If orchestratedResults.Count = 0 Then
				findings.Add("Quality Orchestrator produced no gate results for Certification closure validation.")
			End If

			Dim manifest As PrivarexUICertificationManifest = PrivarexUICertificationManifest.CreateDeclaredCurrent()

			Dim declaredEntries As IReadOnlyList(Of PrivarexUICertificationEntry)
			If manifest Is Nothing Then
				declaredEntries = New ReadOnlyCollection(Of PrivarexUICertificationEntry)(New List(Of PrivarexUICertificationEntry)())
			Else
				declaredEntries = manifest.Entries
			End If

			' Built before any gate is checked because the per-gate loop below matches against
			' these keys; null, blank and duplicate entries are recorded into the same findings
			' list on the way.
			Dim declaredSystemKeys As List(Of String) = CreateDeclaredSystemKeys(declaredEntries, findings)

			If Not ContainsKey(declaredSystemKeys, "certification-orchestration-closure") Then
				findings.Add("Declared Certification Manifest has no entry for the Certification Orchestration Closure Gate itself.")
			End If

			If manifest Is Nothing Then
				findings.Add("Declared Certification Manifest is not available.")
			Else
				If Not manifest.HasCompleteCommercialEvidenceSurface Then
					findings.Add("Declared Certification Manifest does not have a complete commercial evidence surface.")
				End If

				If manifest.HasCertificationBlocker Then
					findings.Add("Declared Certification Manifest contains at least one blocker before Quality Orchestrator results are applied.")
				End If
			End If

			For Each gate As DRAVOLIOQualityGateResult In orchestratedResults
				If gate Is Nothing Then
					Continue For
				End If

				' Gate keys are trimmed before matching, so " audit " and "AUDIT" both match a
				' declared "audit"; blank keys get their own finding because ContainsKey rejects
				' them.
				Dim systemKey As String = Normalize(gate.CertificationSystemKey)
				If systemKey.Length = 0 Then
					findings.Add("Gate '" & Normalize(gate.GateKey) & "' has no Certification system key.")
				ElseIf Not ContainsKey(declaredSystemKeys, systemKey) Then
					findings.Add("Gate '" & Normalize(gate.GateKey) & "' maps to Certification system key '" & systemKey & "', but no declared Certification entry owns that key.")
				End If
			Next

			Return New DRAVOLIOCertificationOrchestrationClosureReport(
				orchestratedResults.Count,
				declaredEntries.Count,
				findings)
		End Function

		''' <summary>
		''' Drops null gates and treats a null sequence as empty, so Verify can count and iterate
		''' freely; a null input leads to the no-results finding.
		''' </summary>
		Private Shared Function NormalizeGateResults(gateResults As IEnumerable(Of DRAVOLIOQualityGateResult)) As IReadOnlyList(Of DRAVOLIOQualityGateResult)
			Dim values As New List(Of DRAVOLIOQualityGateResult)()
			If gateResults IsNot Nothing Then
				For Each gate As DRAVOLIOQualityGateResult In gateResults
					If gate IsNot Nothing Then
						values.Add(gate)
					End If
				Next
			End If

			Return New ReadOnlyCollection(Of DRAVOLIOQualityGateResult)(values)
		End Function

		''' <summary>
		''' Keeps the first occurrence of each key; a later entry whose key differs only by case or
		''' surrounding spaces is reported as a duplicate and not added.
		''' </summary>
		Private Shared Function CreateDeclaredSystemKeys(entries As IEnumerable(Of PrivarexUICertificationEntry), findings As List(Of String)) As List(Of String)
			Dim values As New List(Of String)()
			If entries Is Nothing Then
				Return values
			End If

			For Each entry As PrivarexUICertificationEntry In entries
				If entry Is Nothing Then
					findings.Add("Declared Certification Manifest contains a null entry.")
					Continue For
				End If

				Dim systemKey As String = Normalize(entry.SystemKey)
				If systemKey.Length = 0 Then
					findings.Add("Declared Certification entry '" & Normalize(entry.DisplayName) & "' has no system key.")
				ElseIf ContainsKey(values, systemKey) Then
					findings.Add("Declared Certification system key '" & systemKey & "' is registered more than once.")
				Else
					values.Add(systemKey)
				End If
			Next

			Return values
		End Function

		''' <summary>
		''' Returns False for a blank key before scanning, so an empty key can never count as
		''' declared; candidates are normalized as well, so stored keys need not be pre-trimmed.
		''' </summary>
		Private Shared Function ContainsKey(keys As IEnumerable(Of String), key As String) As Boolean
			Dim normalizedKey As String = Normalize(key)
			If normalizedKey.Length = 0 Then
				Return False
			End If

			If keys Is Nothing Then
				Return False
			End If

			For Each candidate As String In keys
				If String.Equals(Normalize(candidate), normalizedKey, StringComparison.OrdinalIgnoreCase) Then
					Return True
				End If
			Next

			Return False
		End Function

		Private Shared Function Normalize(value As String) As String
			Return If(value, String.Empty).Trim()
		End Function
	End Class

	''' <summary>
	''' Counts are clamped to zero or more, and findings are trimmed with blank ones dropped, so
	''' FindingCount can be smaller than the list passed in.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOCertificationOrchestrationClosureReport
		Friend Sub New(orchestratedGateCount As Integer,
					   declaredCertificationEntryCount As Integer,
					   findings As IEnumerable(Of String))
			_OrchestratedGateCount = Math.Max(0, orchestratedGateCount)
			_DeclaredCertificationEntryCount = Math.Max(0, declaredCertificationEntryCount)
			_findings = New ReadOnlyCollection(Of String)(NormalizeFindings(findings))
		End Sub

		Friend ReadOnly Property OrchestratedGateCount As Integer

		Friend ReadOnly Property DeclaredCertificationEntryCount As Integer

		Friend ReadOnly Property Findings As IReadOnlyList(Of String)
			Get
				Return _findings
			End Get
		End Property

		Friend ReadOnly Property FindingCount As Integer
			Get
				Return Findings.Count
			End Get
		End Property

		''' <summary>
		''' Requires at least one gate: a report with zero gates and no findings is still open.
		''' </summary>
		Friend ReadOnly Property IsClosed As Boolean
			Get
				Return OrchestratedGateCount > 0 AndAlso FindingCount = 0
			End Get
		End Property

		''' <summary>
		''' Example: 3 gates, 5 entries and no findings give "3 orchestrated gate(s), 5 declared
		''' Certification entrie(s), 0 closure finding(s)."; invariant culture keeps the digits the
		''' same under any UI locale.
		''' </summary>
		Friend ReadOnly Property Summary As String
			Get
				Return OrchestratedGateCount.ToString(System.Globalization.CultureInfo.InvariantCulture) & " orchestrated gate(s), " &
					   DeclaredCertificationEntryCount.ToString(System.Globalization.CultureInfo.InvariantCulture) & " declared Certification entrie(s), " &
					   FindingCount.ToString(System.Globalization.CultureInfo.InvariantCulture) & " closure finding(s)."
			End Get
		End Property

		''' <summary>
		''' Returns findings in order up to maxCount, with any value below 1 raised to 1, so 0 or -5
		''' still returns the first finding when one exists; an empty report returns an empty list.
		''' </summary>
		Friend Function CreateFindingDetails(maxCount As Integer) As IReadOnlyList(Of String)
			Dim values As New List(Of String)()
			Dim limit As Integer = Math.Max(1, maxCount)
			For Each finding As String In Findings
				values.Add(finding)
				If values.Count >= limit Then
					Exit For
				End If
			Next

			Return New ReadOnlyCollection(Of String)(values)
		End Function

		Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
			Return New ReadOnlyCollection(Of String)(New List(Of String) From {
				"Orchestrated gate count: " & OrchestratedGateCount.ToString(System.Globalization.CultureInfo.InvariantCulture),
				"Declared Certification entry count: " & DeclaredCertificationEntryCount.ToString(System.Globalization.CultureInfo.InvariantCulture),
				"Closure finding count: " & FindingCount.ToString(System.Globalization.CultureInfo.InvariantCulture)
			})
		End Function

		Private Shared Function NormalizeFindings(findings As IEnumerable(Of String)) As List(Of String)
			Dim values As New List(Of String)()
			If findings Is Nothing Then
				Return values
			End If

			For Each finding As String In findings
				Dim normalized As String = If(finding, String.Empty).Trim()
				If normalized.Length > 0 Then
					values.Add(normalized)
				End If
			Next

			Return values
		End Function

		Private ReadOnly _findings As IReadOnlyList(Of String)
	End Class
End Namespace
