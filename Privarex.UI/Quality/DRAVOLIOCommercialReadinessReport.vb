' Combines a readiness matrix, evidence counts and findings into one immutable report that grades
' readiness in tiers. Construction clamps the counts and filters the findings, and every later
' property is recomputed from those stored values on each read. The tiers build on each other:
' governance readiness needs no error findings and complete evidence, and production marketing
' also needs a non-empty matrix with no blocked records. Summary picks its text from the highest
' tier reached.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace Quality

   ''' <summary>
   ''' Informe inmutable que resume madurez comercial y evidencias pendientes.
   ''' </summary>
   Friend NotInheritable Class DRAVOLIOCommercialReadinessReport
      Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)

      Friend Sub New(matrix As DRAVOLIOCommercialReadinessMatrix,
                     requiredEvidenceCount As Integer,
                     passingEvidenceCount As Integer,
                     findings As IEnumerable(Of DRAVOLIOCommercialReadinessFinding))
         ' A missing matrix becomes an empty one, so later properties can read it without null
         ' checks. The counts are clamped so that 0 <= passing <= required; for example, required
         ' 5 with passing 7 stores 5, and required -3 stores 0 with passing also 0.
         Me.Matrix = If(matrix, New DRAVOLIOCommercialReadinessMatrix({}))
         Me.RequiredEvidenceCount = Math.Max(0, requiredEvidenceCount)
         Me.PassingEvidenceCount = Math.Max(0, Math.Min(Me.RequiredEvidenceCount, passingEvidenceCount))
         ' A Nothing sequence and Nothing entries are both dropped, and the remaining findings are
         ' copied into a fixed read-only list.
         Me._findings = New ReadOnlyCollection(Of DRAVOLIOCommercialReadinessFinding)(NormalizeFindings(findings).ToArray())
      End Sub

      Friend ReadOnly Property Matrix As DRAVOLIOCommercialReadinessMatrix
      Friend ReadOnly Property RequiredEvidenceCount As Integer
      Friend ReadOnly Property PassingEvidenceCount As Integer
      Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
         Get
            Return Me._findings
         End Get
      End Property

      ''' <summary>
      ''' Recounted by scanning the findings on every read. Warnings are tallied separately by
      ''' WarningCount and have no effect on any readiness tier.
      ''' </summary>
      Friend ReadOnly Property ErrorCount As Integer
         Get
            Dim count = 0
            For Each finding In Me._findings
               If finding IsNot Nothing AndAlso finding.IsError Then
                  count += 1
               End If
            Next
            Return count
         End Get
      End Property

      Friend ReadOnly Property WarningCount As Integer
         Get
            Dim count = 0
            For Each finding In Me._findings
               If finding IsNot Nothing AndAlso finding.IsWarning Then
                  count += 1
               End If
            Next
            Return count
         End Get
      End Property

      Friend ReadOnly Property EvidencePassRatio As Double
         Get
            ' With no required evidence, the ratio reports 1.0 instead of dividing by zero;
            ' otherwise, for example, 3 passing of 4 required gives 0.75.
            If Me.RequiredEvidenceCount <= 0 Then
               Return 1.0R
            End If

            Return CDbl(Me.PassingEvidenceCount) / CDbl(Me.RequiredEvidenceCount)
         End Get
      End Property

      Friend ReadOnly Property HasBlockingFailures As Boolean
         Get
            Return Me.ErrorCount > 0
         End Get
      End Property

      Friend ReadOnly Property IsPreviewGovernanceReady As Boolean
         Get
            ' The check required > 0 stops an empty evidence set from passing, even though its
            ' ratio reads 1.0.
            Return Not Me.HasBlockingFailures AndAlso
                   Me.RequiredEvidenceCount > 0 AndAlso
                   Me.PassingEvidenceCount = Me.RequiredEvidenceCount
         End Get
      End Property

      Friend ReadOnly Property IsProductionMarketingReady As Boolean
         Get
            ' Depends on the matrix's per-record verdicts, so a single blocked record keeps the
            ' report out of this tier even when every piece of evidence passes.
            Return Me.IsPreviewGovernanceReady AndAlso
                   Me.Matrix IsNot Nothing AndAlso
                   Me.Matrix.Count > 0 AndAlso
                   Not Me.Matrix.HasCommercialBlockers
         End Get
      End Property

      Friend ReadOnly Property Summary As String
         Get
            ' Branch order matters, because each later branch is reached only when the stricter
            ' ones before it fail. For example, governance ready with 3 of 8 records ready gives
            ' the mixed-stage text, governance ready with 0 ready gives the preview-only text, and
            ' any error finding gives the failure text.
            If Me.IsProductionMarketingReady Then
               Return "Commercial product-control matrix is production-ready."
            ElseIf Me.IsPreviewGovernanceReady AndAlso Me.Matrix IsNot Nothing AndAlso Me.Matrix.ProductionReadyCount > 0 Then
               Return "Commercial product-control matrix is coherent for mixed-stage marketing; targeted ProductionReady controls and remaining blockers are declared."
            ElseIf Me.IsPreviewGovernanceReady Then
               Return "Commercial product-control matrix is coherent for preview-only marketing; production blockers remain declared."
            Else
               Return "Commercial product-control matrix has blocking governance or evidence failures."
            End If
         End Get
      End Property

      Private Shared Function NormalizeFindings(findings As IEnumerable(Of DRAVOLIOCommercialReadinessFinding)) As List(Of DRAVOLIOCommercialReadinessFinding)
         Dim normalized As New List(Of DRAVOLIOCommercialReadinessFinding)()
         If findings Is Nothing Then
            Return normalized
         End If

         For Each finding In findings
            If finding IsNot Nothing Then
               normalized.Add(finding)
            End If
         Next

         Return normalized
      End Function
   End Class
End Namespace
