' Summarizes one Quality Orchestrator run by storing a run id, a UTC timestamp and the non-null
' gate results. From those results it derives counts, a one-line summary, problem details and an
' overall certification status. The constructor evaluates ResolveStatusFromGateResults once to
' build the source-only proof matrix, and Status evaluates it again on each read. Both use the
' same read-only list, so they agree. The counting properties rescan the list on every access.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace Certification
	Friend NotInheritable Class DRAVOLIOQualityReport
		Friend Sub New(runId As String, createdUtc As DateTime, gateResults As IEnumerable(Of DRAVOLIOQualityGateResult))
			_RunId = Normalize(runId)
			' SpecifyKind relabels the value as UTC without converting it, so a local time passed
			' in keeps its clock reading.
			_CreatedUtc = DateTime.SpecifyKind(createdUtc, DateTimeKind.Utc)
			_gateResults = New ReadOnlyCollection(Of DRAVOLIOQualityGateResult)(NormalizeGateResults(gateResults))
			_proofMatrix = DRAVOLIOCertificationProofMatrix.SourceOnly(ResolveStatusFromGateResults(_gateResults))
		End Sub

		Friend ReadOnly Property RunId As String

		Friend ReadOnly Property CreatedUtc As DateTime

		Friend ReadOnly Property ProofMatrix As DRAVOLIOCertificationProofMatrix
			Get
				Return _proofMatrix
			End Get
		End Property

		Friend ReadOnly Property GateResults As IReadOnlyList(Of DRAVOLIOQualityGateResult)
			Get
				Return _gateResults
			End Get
		End Property

		Friend ReadOnly Property GateCount As Integer
			Get
				Return GateResults.Count
			End Get
		End Property

		Friend ReadOnly Property PassedGateCount As Integer
			Get
				Dim count As Integer = 0
				For Each gate As DRAVOLIOQualityGateResult In GateResults
					If gate IsNot Nothing AndAlso
					   gate.Status = DRAVOLIOQualityGateStatus.Passed Then
						count += 1
					End If
				Next
				Return count
			End Get
		End Property

		Friend ReadOnly Property MonitoredGateCount As Integer
			Get
				Dim count As Integer = 0
				For Each gate As DRAVOLIOQualityGateResult In GateResults
					If gate IsNot Nothing AndAlso
					   (gate.Status = DRAVOLIOQualityGateStatus.PassedWithWarnings OrElse
						gate.Status = DRAVOLIOQualityGateStatus.Skipped) Then
						count += 1
					End If
				Next
				Return count
			End Get
		End Property

		''' <summary>
		''' Status and IsBlocking are tested separately, so a gate can count as both monitored and
		''' blocking; the passed, monitored and blocking counts need not add up to GateCount.
		''' </summary>
		Friend ReadOnly Property BlockingGateCount As Integer
			Get
				Dim count As Integer = 0
				For Each gate As DRAVOLIOQualityGateResult In GateResults
					If gate Is Nothing OrElse
					   gate.IsBlocking OrElse
					   gate.Status = DRAVOLIOQualityGateStatus.Failed Then
						count += 1
					End If
				Next
				Return count
			End Get
		End Property

		Friend ReadOnly Property TotalErrorCount As Integer
			Get
				Dim count As Integer = 0
				For Each gate As DRAVOLIOQualityGateResult In GateResults
					If gate IsNot Nothing Then
						count += gate.ErrorCount
					End If
				Next
				Return count
			End Get
		End Property

		Friend ReadOnly Property TotalWarningCount As Integer
			Get
				Dim count As Integer = 0
				For Each gate As DRAVOLIOQualityGateResult In GateResults
					If gate IsNot Nothing Then
						count += gate.WarningCount
					End If
				Next
				Return count
			End Get
		End Property

		Friend ReadOnly Property HasBlockingGates As Boolean
			Get
				Return BlockingGateCount > 0
			End Get
		End Property

		Friend ReadOnly Property Status As PrivarexUICertificationStatus
			Get
				Return ResolveStatusFromGateResults(GateResults)
			End Get
		End Property

		Friend ReadOnly Property Summary As String
			Get
				' An empty run returns a fixed sentence rather than "0 gate(s)".
				If GateCount = 0 Then
					Return "Quality Orchestrator produced no gate results."
				End If

				Return "Quality Orchestrator ran " & GateCount.ToString(CultureInfo.InvariantCulture) & " gate(s): " &
					   PassedGateCount.ToString(CultureInfo.InvariantCulture) & " passed, " &
					   MonitoredGateCount.ToString(CultureInfo.InvariantCulture) & " monitored, " &
					   BlockingGateCount.ToString(CultureInfo.InvariantCulture) & " blocking."
			End Get
		End Property

		''' <summary>
		''' Trims the requested key and compares case-insensitively; a blank key returns an empty
		''' list without scanning.
		''' </summary>
		Friend Function FindByCertificationSystemKey(systemKey As String) As IReadOnlyList(Of DRAVOLIOQualityGateResult)
			Dim key As String = Normalize(systemKey)
			If key.Length = 0 Then
				Return New List(Of DRAVOLIOQualityGateResult)()
			End If

			Dim result As New List(Of DRAVOLIOQualityGateResult)()
			For Each gate As DRAVOLIOQualityGateResult In GateResults
				If gate IsNot Nothing AndAlso
				   String.Equals(gate.CertificationSystemKey, key, StringComparison.OrdinalIgnoreCase) Then
					result.Add(gate)
				End If
			Next

			Return New ReadOnlyCollection(Of DRAVOLIOQualityGateResult)(result)
		End Function

		''' <summary>
		''' Each gate with a problem produces a header line "DisplayName: Summary" followed by one
		''' indented "  - detail" line per detail, in gate order.
		''' </summary>
		Friend Function CreateProblemDetails() As IReadOnlyList(Of String)
			Dim lines As New List(Of String)()
			For Each gate As DRAVOLIOQualityGateResult In GateResults
				If gate IsNot Nothing AndAlso
				   gate.HasProblem Then
					lines.Add(gate.DisplayName & ": " & gate.Summary)
					For Each detail As String In gate.Details
						lines.Add("  - " & detail)
					Next
				End If
			Next

			Return New ReadOnlyCollection(Of String)(lines)
		End Function

		''' <summary>
		''' Empty input gives IncompleteGovernance, and the first blocking or failed gate returns
		''' Blocked at once. Otherwise a single PassedWithWarnings or Skipped gate lowers the result
		''' to CertifiedWithMonitoring. Example: Passed, Skipped, Passed gives
		''' CertifiedWithMonitoring, while Passed, Failed gives Blocked whatever follows.
		''' </summary>
		Private Shared Function ResolveStatusFromGateResults(gateResults As IReadOnlyList(Of DRAVOLIOQualityGateResult)) As PrivarexUICertificationStatus
			If gateResults Is Nothing OrElse gateResults.Count = 0 Then
				Return PrivarexUICertificationStatus.IncompleteGovernance
			End If

			Dim hasMonitoring As Boolean = False
			For Each gate As DRAVOLIOQualityGateResult In gateResults
				If gate Is Nothing OrElse
				   gate.IsBlocking OrElse
				   gate.Status = DRAVOLIOQualityGateStatus.Failed Then
					Return PrivarexUICertificationStatus.Blocked
				End If

				If gate.Status = DRAVOLIOQualityGateStatus.PassedWithWarnings OrElse
				   gate.Status = DRAVOLIOQualityGateStatus.Skipped Then
					hasMonitoring = True
				End If
			Next

			If hasMonitoring Then
				Return PrivarexUICertificationStatus.CertifiedWithMonitoring
			End If

			Return PrivarexUICertificationStatus.Certified
		End Function

		''' <summary>
		''' Drops nulls so the stored list holds only real gates, and GateCount therefore excludes
		''' null entries from the input.
		''' </summary>
		Private Shared Function NormalizeGateResults(gateResults As IEnumerable(Of DRAVOLIOQualityGateResult)) As List(Of DRAVOLIOQualityGateResult)
			Dim result As New List(Of DRAVOLIOQualityGateResult)()
			If gateResults Is Nothing Then
				Return result
			End If

			For Each gate As DRAVOLIOQualityGateResult In gateResults
				If gate IsNot Nothing Then
					result.Add(gate)
				End If
			Next

			Return result
		End Function

		Private Shared Function Normalize(value As String) As String
			Return If(value, String.Empty).Trim()
		End Function

		Private ReadOnly _gateResults As IReadOnlyList(Of DRAVOLIOQualityGateResult)
		Private ReadOnly _proofMatrix As DRAVOLIOCertificationProofMatrix
	End Class
End Namespace
