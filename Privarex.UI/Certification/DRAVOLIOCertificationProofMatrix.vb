' Defines two immutable certification records: a proof matrix that grades four scopes (source,
' runtime, package, consumer) together with a run mode and a list of non-releaseable conditions,
' and a per-system entry that pairs a platform status with the names of its evidence. Both
' constructors trim their text inputs and turn Nothing into an empty string, so every flag is
' computed on each read from already-clean values. The matrix's SourceOnly factory translates an
' entry-style PrivarexUICertificationStatus into a scope status through ConvertPlatformStatus and
' leaves the other three scopes NotRun. Neither factory on the matrix can produce full commercial
' proof, because each one leaves at least one scope NotRun and attaches at least one condition.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Certification

	''' <summary>
	''' Immutable snapshot of proof results. Every derived property reads only the four scope
	''' statuses and the condition list, so instances can be shared freely once built.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOCertificationProofMatrix

		''' <summary>
		''' Holds trimmed, non-empty, de-duplicated condition texts in the order they first
		''' appeared.
		''' </summary>
		Private ReadOnly _nonReleaseableConditions As IReadOnlyList(Of String)

		Friend Sub New(sourceStatus As DRAVOLIOCertificationProofScopeStatus,
					   runtimeStatus As DRAVOLIOCertificationProofScopeStatus,
					   packageStatus As DRAVOLIOCertificationProofScopeStatus,
					   consumerStatus As DRAVOLIOCertificationProofScopeStatus,
					   runMode As String,
					   nonReleaseableConditions As IEnumerable(Of String))
			Me.SourceStatus = sourceStatus
			Me.RuntimeStatus = runtimeStatus
			Me.PackageStatus = packageStatus
			Me.ConsumerStatus = consumerStatus
			' A Nothing run mode becomes an empty string here, and Summary then prints it as
			' "Unknown".
			Me.RunMode = Normalize(runMode)
			' NormalizeConditions builds a new list that nothing else references, so the read-only
			' view cannot change after construction.
			_nonReleaseableConditions = New ReadOnlyCollection(Of String)(NormalizeConditions(nonReleaseableConditions))
		End Sub

		Friend ReadOnly Property SourceStatus As DRAVOLIOCertificationProofScopeStatus
		Friend ReadOnly Property RuntimeStatus As DRAVOLIOCertificationProofScopeStatus
		Friend ReadOnly Property PackageStatus As DRAVOLIOCertificationProofScopeStatus
		Friend ReadOnly Property ConsumerStatus As DRAVOLIOCertificationProofScopeStatus
		Friend ReadOnly Property RunMode As String

		Friend ReadOnly Property NonReleaseableConditions As IReadOnlyList(Of String)
			Get
				Return _nonReleaseableConditions
			End Get
		End Property

		''' <summary>
		''' Counts CertifiedWithMonitoring as positive, which is looser than HasFullCommercialProof;
		''' the same applies to the three scope properties that follow.
		''' </summary>
		Friend ReadOnly Property SourceCertified As Boolean
			Get
				Return IsPositive(SourceStatus)
			End Get
		End Property

		Friend ReadOnly Property RuntimeCertified As Boolean
			Get
				Return IsPositive(RuntimeStatus)
			End Get
		End Property

		Friend ReadOnly Property PackageCertified As Boolean
			Get
				Return IsPositive(PackageStatus)
			End Get
		End Property

		Friend ReadOnly Property ConsumerCertified As Boolean
			Get
				Return IsPositive(ConsumerStatus)
			End Get
		End Property

		''' <summary>
		''' True as soon as any scope has a result other than NotRun, including Blocked. A matrix
		''' from DeclaredOnly returns False.
		''' </summary>
		Friend ReadOnly Property HasAnyProof As Boolean
			Get
				Return SourceStatus <> DRAVOLIOCertificationProofScopeStatus.NotRun OrElse
					   RuntimeStatus <> DRAVOLIOCertificationProofScopeStatus.NotRun OrElse
					   PackageStatus <> DRAVOLIOCertificationProofScopeStatus.NotRun OrElse
					   ConsumerStatus <> DRAVOLIOCertificationProofScopeStatus.NotRun
			End Get
		End Property

		Friend ReadOnly Property HasBlockingProof As Boolean
			Get
				Return SourceStatus = DRAVOLIOCertificationProofScopeStatus.Blocked OrElse
					   RuntimeStatus = DRAVOLIOCertificationProofScopeStatus.Blocked OrElse
					   PackageStatus = DRAVOLIOCertificationProofScopeStatus.Blocked OrElse
					   ConsumerStatus = DRAVOLIOCertificationProofScopeStatus.Blocked
			End Get
		End Property

		''' <summary>
		''' The source scope is deliberately left out, so a matrix from SourceOnly always returns
		''' True here.
		''' </summary>
		Friend ReadOnly Property HasMissingRuntimePackageOrConsumerProof As Boolean
			Get
				Return RuntimeStatus = DRAVOLIOCertificationProofScopeStatus.NotRun OrElse
					   PackageStatus = DRAVOLIOCertificationProofScopeStatus.NotRun OrElse
					   ConsumerStatus = DRAVOLIOCertificationProofScopeStatus.NotRun
			End Get
		End Property

		''' <summary>
		''' Only plain Certified counts here. For example, all scopes Certified except Runtime =
		''' CertifiedWithMonitoring returns False, even though RuntimeCertified is True. Any
		''' recorded condition also forces False.
		''' </summary>
		Friend ReadOnly Property HasFullCommercialProof As Boolean
			Get
				Return SourceStatus = DRAVOLIOCertificationProofScopeStatus.Certified AndAlso
					   RuntimeStatus = DRAVOLIOCertificationProofScopeStatus.Certified AndAlso
					   PackageStatus = DRAVOLIOCertificationProofScopeStatus.Certified AndAlso
					   ConsumerStatus = DRAVOLIOCertificationProofScopeStatus.Certified AndAlso
					   NonReleaseableConditions.Count = 0
			End Get
		End Property

		Friend ReadOnly Property Summary As String
			Get
				' Enum values are interpolated by name, for example "Proof scopes:
				' Source=Certified, Runtime=NotRun, Package=NotRun, Consumer=NotRun;
				' RunMode=SourceOrchestratorOnly."
				Dim value = $"Proof scopes: Source={SourceStatus}, Runtime={RuntimeStatus}, Package={PackageStatus}, Consumer={ConsumerStatus}; RunMode={If(String.IsNullOrWhiteSpace(RunMode), "Unknown", RunMode)}."
				If NonReleaseableConditions.Count > 0 Then
					' Only the number of conditions is appended, formatted with the invariant
					' culture, and never their text.
					value &= $" Non-releaseable condition(s): {NonReleaseableConditions.Count.ToString(Globalization.CultureInfo.InvariantCulture)}."
				End If

				Return value
			End Get
		End Property

		''' <summary>
		''' Builds a matrix in which every scope is NotRun and one condition is recorded, so
		''' HasAnyProof, HasBlockingProof and HasFullCommercialProof are all False.
		''' </summary>
		Friend Shared Function DeclaredOnly() As DRAVOLIOCertificationProofMatrix
			Return New DRAVOLIOCertificationProofMatrix(DRAVOLIOCertificationProofScopeStatus.NotRun,
												   DRAVOLIOCertificationProofScopeStatus.NotRun,
												   DRAVOLIOCertificationProofScopeStatus.NotRun,
												   DRAVOLIOCertificationProofScopeStatus.NotRun,
												   "DeclaredOnly",
												   New String() {"No executable quality proof scope was attached to this manifest."})
		End Function

		''' <summary>
		''' Only the source scope comes from the caller; the two fixed conditions keep
		''' HasFullCommercialProof False. For example, SourceCertifiedOnly maps to
		''' CertifiedWithMonitoring, which makes SourceCertified True while
		''' HasMissingRuntimePackageOrConsumerProof stays True.
		''' </summary>
		Friend Shared Function SourceOnly(sourceStatus As PrivarexUICertificationStatus) As DRAVOLIOCertificationProofMatrix
			Dim conditions As New List(Of String) From {
				"Quality Orchestrator is a lightweight source/governance proof only.",
				"Runtime, package, and packed-consumer proofs must come from the quality runner full release path."}
			Return New DRAVOLIOCertificationProofMatrix(ConvertPlatformStatus(sourceStatus),
												   DRAVOLIOCertificationProofScopeStatus.NotRun,
												   DRAVOLIOCertificationProofScopeStatus.NotRun,
												   DRAVOLIOCertificationProofScopeStatus.NotRun,
												   "SourceOrchestratorOnly",
												   conditions)
		End Function

		''' <summary>
		''' Collapses platform statuses onto scope statuses. Three statuses become
		''' CertifiedWithMonitoring and two become Blocked. Any value not listed, including an
		''' undefined one, falls through to NotRun rather than failing.
		''' </summary>
		Private Shared Function ConvertPlatformStatus(status As PrivarexUICertificationStatus) As DRAVOLIOCertificationProofScopeStatus
			Select Case status
				Case PrivarexUICertificationStatus.Certified
					Return DRAVOLIOCertificationProofScopeStatus.Certified
				Case PrivarexUICertificationStatus.CertifiedWithMonitoring,
					 PrivarexUICertificationStatus.EvidenceDeclared,
					 PrivarexUICertificationStatus.SourceCertifiedOnly
					Return DRAVOLIOCertificationProofScopeStatus.CertifiedWithMonitoring
				Case PrivarexUICertificationStatus.Blocked,
					 PrivarexUICertificationStatus.IncompleteGovernance
					Return DRAVOLIOCertificationProofScopeStatus.Blocked
				Case Else
					Return DRAVOLIOCertificationProofScopeStatus.NotRun
			End Select
		End Function

		Private Shared Function IsPositive(status As DRAVOLIOCertificationProofScopeStatus) As Boolean
			Return status = DRAVOLIOCertificationProofScopeStatus.Certified OrElse
				   status = DRAVOLIOCertificationProofScopeStatus.CertifiedWithMonitoring
		End Function

		''' <summary>
		''' A Nothing sequence yields an empty list. Each element is trimmed first, so Nothing and
		''' blank elements are dropped. Duplicates are detected after trimming with case-sensitive
		''' comparison, so {" A", "A ", "a", ""} becomes {"A", "a"}.
		''' </summary>
		Private Shared Function NormalizeConditions(conditions As IEnumerable(Of String)) As List(Of String)
			Dim normalized As New List(Of String)
			If conditions Is Nothing Then
				Return normalized
			End If

			For Each condition In conditions
				Dim value = Normalize(condition)
				If value.Length > 0 AndAlso Not normalized.Contains(value) Then
					normalized.Add(value)
				End If
			Next

			Return normalized
		End Function

		Private Shared Function Normalize(value As String) As String
			Return If(value, String.Empty).Trim()
		End Function

	End Class

	''' <summary>
	''' Evidence record for one system. Its status and evidence names together decide the
	''' IsCertified and HasBlocker flags.
	''' </summary>
	Friend NotInheritable Class PrivarexUICertificationEntry

		Friend Sub New(systemKey As String,
					   displayName As String,
					   status As PrivarexUICertificationStatus,
					   closureContractName As String,
					   closureGateName As String,
					   evidenceReportName As String,
					   summary As String)
			' Every text field is trimmed and Nothing becomes an empty string, so the properties
			' never return Nothing.
			Me.SystemKey = NormalizeText(systemKey)
			Me.DisplayName = NormalizeText(displayName)
			Me.Status = status
			Me.ClosureContractName = NormalizeText(closureContractName)
			Me.ClosureGateName = NormalizeText(closureGateName)
			Me.EvidenceReportName = NormalizeText(evidenceReportName)
			Me.Summary = NormalizeText(summary)
		End Sub

		Friend ReadOnly Property SystemKey As String
		Friend ReadOnly Property DisplayName As String
		Friend ReadOnly Property Status As PrivarexUICertificationStatus
		Friend ReadOnly Property ClosureContractName As String
		Friend ReadOnly Property ClosureGateName As String
		Friend ReadOnly Property EvidenceReportName As String
		Friend ReadOnly Property Summary As String

		''' <summary>
		''' Requires five of the six text fields to be non-blank; Summary is not checked, and Status
		''' plays no part.
		''' </summary>
		Friend ReadOnly Property HasCompleteEvidencePointer As Boolean
			Get
				Return Not String.IsNullOrWhiteSpace(SystemKey) AndAlso
					   Not String.IsNullOrWhiteSpace(DisplayName) AndAlso
					   Not String.IsNullOrWhiteSpace(ClosureContractName) AndAlso
					   Not String.IsNullOrWhiteSpace(ClosureGateName) AndAlso
					   Not String.IsNullOrWhiteSpace(EvidenceReportName)
			End Get
		End Property

		''' <summary>
		''' EvidenceDeclared and SourceCertifiedOnly do not count as certified here, even though
		''' ConvertPlatformStatus treats them as positive scope results.
		''' </summary>
		Friend ReadOnly Property IsCertified As Boolean
			Get
				Return Status = PrivarexUICertificationStatus.Certified OrElse
					   Status = PrivarexUICertificationStatus.CertifiedWithMonitoring
			End Get
		End Property

		''' <summary>
		''' A missing evidence name is also a blocker, so an entry built by Certified with a blank
		''' gate name reports both IsCertified and HasBlocker as True.
		''' </summary>
		Friend ReadOnly Property HasBlocker As Boolean
			Get
				Return Status = PrivarexUICertificationStatus.Blocked OrElse
					   Status = PrivarexUICertificationStatus.IncompleteGovernance OrElse
					   Not HasCompleteEvidencePointer
			End Get
		End Property

		''' <summary>
		''' The five factories differ only in the status they pass to the constructor; Incomplete
		''' maps to IncompleteGovernance.
		''' </summary>
		Friend Shared Function Certified(systemKey As String,
										 displayName As String,
										 closureContractName As String,
										 closureGateName As String,
										 evidenceReportName As String,
										 summary As String) As PrivarexUICertificationEntry
			Return New PrivarexUICertificationEntry(systemKey,
												   displayName,
												   PrivarexUICertificationStatus.Certified,
												   closureContractName,
												   closureGateName,
												   evidenceReportName,
												   summary)
		End Function

		Friend Shared Function CertifiedWithMonitoring(systemKey As String,
													   displayName As String,
													   closureContractName As String,
													   closureGateName As String,
													   evidenceReportName As String,
													   summary As String) As PrivarexUICertificationEntry
			Return New PrivarexUICertificationEntry(systemKey,
												   displayName,
												   PrivarexUICertificationStatus.CertifiedWithMonitoring,
												   closureContractName,
												   closureGateName,
												   evidenceReportName,
												   summary)
		End Function

		Friend Shared Function EvidenceDeclared(systemKey As String,
												displayName As String,
												closureContractName As String,
												closureGateName As String,
												evidenceReportName As String,
												summary As String) As PrivarexUICertificationEntry
			Return New PrivarexUICertificationEntry(systemKey,
												   displayName,
												   PrivarexUICertificationStatus.EvidenceDeclared,
												   closureContractName,
												   closureGateName,
												   evidenceReportName,
												   summary)
		End Function

		Friend Shared Function Blocked(systemKey As String,
									   displayName As String,
									   closureContractName As String,
									   closureGateName As String,
									   evidenceReportName As String,
									   summary As String) As PrivarexUICertificationEntry
			Return New PrivarexUICertificationEntry(systemKey,
												   displayName,
												   PrivarexUICertificationStatus.Blocked,
												   closureContractName,
												   closureGateName,
												   evidenceReportName,
												   summary)
		End Function

		Friend Shared Function Incomplete(systemKey As String,
										  displayName As String,
										  closureContractName As String,
										  closureGateName As String,
										  evidenceReportName As String,
										  summary As String) As PrivarexUICertificationEntry
			Return New PrivarexUICertificationEntry(systemKey,
												   displayName,
												   PrivarexUICertificationStatus.IncompleteGovernance,
												   closureContractName,
												   closureGateName,
												   evidenceReportName,
												   summary)
		End Function

		''' <summary>
		''' Same trimming rule as Normalize in the matrix class, so both records treat Nothing and
		''' whitespace alike.
		''' </summary>
		Private Shared Function NormalizeText(value As String) As String
			Return If(value, String.Empty).Trim()
		End Function

	End Class

End Namespace
