' Builds a fixed table of product-control readiness records and wraps it in a read-only, queryable
' collection. For each control, the builder supplies a name, an add-method name, a stage and
' declared evidence flags, then derives three more flags through reflection and registry lookups
' before it constructs the record. Each record decides its own production readiness from its
' flags, and the matrix counts, filters and looks up records from that per-record verdict. Records
' and the matrix trim or copy their inputs at construction and never change afterwards, so results
' stay stable for the life of an instance.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace Quality

   ''' <summary>
   ''' Registro inmutable que resume las evidencias comerciales exigidas.
   ''' </summary>
   Friend NotInheritable Class DRAVOLIOCommercialReadinessRecord
      ''' <summary>
      ''' Text arguments are null-coalesced and trimmed, so Id, DisplayName and BlockerSummary are
      ''' never Nothing. componentType and stage are stored as given and only judged later by
      ''' IsStructurallyValid.
      ''' </summary>
      Friend Sub New(id As String,
                     displayName As String,
                     componentType As Type,
                     stage As DRAVOLIOCommercialReadinessStage,
                     hasArchitectureRegistration As Boolean,
                     hasPublicAddGateway As Boolean,
                     hasRelationCoverage As Boolean,
                     hasDedicatedRenderCoverage As Boolean,
                     hasDataSourceContract As Boolean,
                     hasHostingContract As Boolean,
                     hasVirtualizationContract As Boolean,
                     hasPersistenceContract As Boolean,
                     hasPerformanceProof As Boolean,
                     blockerSummary As String)
         Me.Id = (If(id, String.Empty)).Trim()
         Me.DisplayName = (If(displayName, String.Empty)).Trim()
         Me.ComponentType = componentType
         Me.Stage = stage
         Me.HasArchitectureRegistration = hasArchitectureRegistration
         Me.HasPublicAddGateway = hasPublicAddGateway
         Me.HasRelationCoverage = hasRelationCoverage
         Me.HasDedicatedRenderCoverage = hasDedicatedRenderCoverage
         Me.HasDataSourceContract = hasDataSourceContract
         Me.HasHostingContract = hasHostingContract
         Me.HasVirtualizationContract = hasVirtualizationContract
         Me.HasPersistenceContract = hasPersistenceContract
         Me.HasPerformanceProof = hasPerformanceProof
         Me.BlockerSummary = (If(blockerSummary, String.Empty)).Trim()
      End Sub

      Friend ReadOnly Property Id As String
      Friend ReadOnly Property DisplayName As String
      Friend ReadOnly Property ComponentType As Type
      Friend ReadOnly Property Stage As DRAVOLIOCommercialReadinessStage
      ''' <summary>
      ''' When a record comes from the matrix builder, the builder computes
      ''' HasArchitectureRegistration, HasPublicAddGateway and HasRelationCoverage, while the caller
      ''' of its factory methods declares the remaining flags.
      ''' </summary>
      Friend ReadOnly Property HasArchitectureRegistration As Boolean
      Friend ReadOnly Property HasPublicAddGateway As Boolean
      Friend ReadOnly Property HasRelationCoverage As Boolean
      Friend ReadOnly Property HasDedicatedRenderCoverage As Boolean
      Friend ReadOnly Property HasDataSourceContract As Boolean
      Friend ReadOnly Property HasHostingContract As Boolean
      Friend ReadOnly Property HasVirtualizationContract As Boolean
      Friend ReadOnly Property HasPersistenceContract As Boolean
      Friend ReadOnly Property HasPerformanceProof As Boolean
      Friend ReadOnly Property BlockerSummary As String

      ''' <summary>
      ''' Indica si el componente ya supera el listón comercial con evidencias reales.
      ''' </summary>
      Friend ReadOnly Property IsCommercialProductionReady As Boolean
         Get
            ' Every flag must be True except two: a data-source contract and a hosting contract
            ' are alternatives, and HasPersistenceContract plays no part. For example,
            ' DashboardGrid passes the OR with data source False and hosting True, and TreeGrid
            ' can be ready with persistence False. A record whose stage is not ProductionReady is
            ' never ready, whatever its flags.
            Return Me.Stage = DRAVOLIOCommercialReadinessStage.ProductionReady AndAlso
                   Me.HasArchitectureRegistration AndAlso
                   Me.HasPublicAddGateway AndAlso
                   Me.HasRelationCoverage AndAlso
                   Me.HasDedicatedRenderCoverage AndAlso
                   (Me.HasDataSourceContract OrElse Me.HasHostingContract) AndAlso
                   Me.HasVirtualizationContract AndAlso
                   Me.HasPerformanceProof
         End Get
      End Property

      Friend ReadOnly Property IsStructurallyValid As Boolean
         Get
            ' Checks shape only, not readiness. It returns False for an empty trimmed Id or
            ' DisplayName, a missing type, or a stage value outside the declared enum members,
            ' such as an arbitrary integer cast to the enum.
            Return Me.Id.Length > 0 AndAlso
                   Me.DisplayName.Length > 0 AndAlso
                   Me.ComponentType IsNot Nothing AndAlso
                   [Enum].IsDefined(GetType(DRAVOLIOCommercialReadinessStage), Me.Stage)
         End Get
      End Property
   End Class

   ''' <summary>
   ''' Colección consultable de registros de madurez comercial.
   ''' </summary>
   Friend NotInheritable Class DRAVOLIOCommercialReadinessMatrix
      ''' <summary>
      ''' Holds a snapshot array built in the constructor, so later changes to the caller's source
      ''' sequence do not reach the matrix.
      ''' </summary>
      Private ReadOnly _records As IReadOnlyList(Of DRAVOLIOCommercialReadinessRecord)

      ''' <summary>
      ''' Passing Nothing as the whole sequence yields an empty matrix, and Nothing entries are
      ''' skipped, so Count reflects only real records. Records that share an Id are kept as
      ''' separate entries.
      ''' </summary>
      Friend Sub New(records As IEnumerable(Of DRAVOLIOCommercialReadinessRecord))
         Dim normalized As New List(Of DRAVOLIOCommercialReadinessRecord)()
         If records IsNot Nothing Then
            For Each item In records
               If item IsNot Nothing Then
                  normalized.Add(item)
               End If
            Next
         End If

         Me._records = New ReadOnlyCollection(Of DRAVOLIOCommercialReadinessRecord)(normalized.ToArray())
      End Sub

      ''' <summary>
      ''' Returns the same read-only collection held internally; callers cannot add or remove
      ''' records through it.
      ''' </summary>
      Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOCommercialReadinessRecord)
         Get
            Return Me._records
         End Get
      End Property

      Friend ReadOnly Property Count As Integer
         Get
            Return Me._records.Count
         End Get
      End Property

      ''' <summary>
      ''' Counts records that pass the full readiness rule, not merely those staged ProductionReady.
      ''' A ProductionReady record whose derived checks failed is left out here but is still counted
      ''' by CountByStage.
      ''' </summary>
      Friend ReadOnly Property ProductionReadyCount As Integer
         Get
            Return Me._records.Where(Function(item) item IsNot Nothing AndAlso item.IsCommercialProductionReady).Count()
         End Get
      End Property

      Friend ReadOnly Property PreviewCount As Integer
         Get
            ' Counts by declared stage alone; evidence flags have no effect on this number.
            Return Me._records.Where(Function(item) item IsNot Nothing AndAlso item.Stage = DRAVOLIOCommercialReadinessStage.CompactPreview).Count()
         End Get
      End Property

      ''' <summary>
      ''' True as soon as any one record fails the readiness rule. An empty matrix reports no
      ''' blockers, which is why the report's production tier also requires Count &gt; 0.
      ''' </summary>
      Friend ReadOnly Property HasCommercialBlockers As Boolean
         Get
            Return Me._records.Any(Function(item) item IsNot Nothing AndAlso Not item.IsCommercialProductionReady)
         End Get
      End Property

      ''' <summary>
      ''' Returns a fresh read-only copy on each call. It holds the records that fail
      ''' IsCommercialProductionReady, in their original order, which makes it the complement of the
      ''' set counted by ProductionReadyCount.
      ''' </summary>
      Friend Function GetBlockedRecords() As IReadOnlyList(Of DRAVOLIOCommercialReadinessRecord)
         Dim blocked = Me._records.
            Where(Function(item) item IsNot Nothing AndAlso Not item.IsCommercialProductionReady).
            ToArray()
         Return New ReadOnlyCollection(Of DRAVOLIOCommercialReadinessRecord)(blocked)
      End Function

      ''' <summary>
      ''' The id is trimmed and compared without regard to case, so " TreeGrid " finds the record
      ''' stored as "treegrid". A blank or Nothing id returns Nothing without scanning, and when ids
      ''' are duplicated the first record in insertion order wins.
      ''' </summary>
      Friend Function FindById(id As String) As DRAVOLIOCommercialReadinessRecord
         Dim normalizedId = (If(id, String.Empty)).Trim()
         If normalizedId.Length = 0 Then
            Return Nothing
         End If

         Return Me._records.FirstOrDefault(
            Function(item)
               Return item IsNot Nothing AndAlso
                      String.Equals(item.Id, normalizedId, StringComparison.OrdinalIgnoreCase)
            End Function)
      End Function

      ''' <summary>
      ''' Matches the stage exactly and, unlike ProductionReadyCount, ignores all evidence flags.
      ''' </summary>
      Friend Function CountByStage(stage As DRAVOLIOCommercialReadinessStage) As Integer
         Return Me._records.Where(Function(item) item IsNot Nothing AndAlso item.Stage = stage).Count()
      End Function
   End Class

   ''' <summary>
   ''' Construcción canónica de la madurez comercial de los componentes frontales.
   ''' </summary>
   Friend NotInheritable Class DRAVOLIOCommercialReadinessMatrixBuilder
      ''' <summary>
      ''' The private constructor leaves the type as a holder for its shared factory methods.
      ''' </summary>
      Private Sub New()
      End Sub

      ''' <summary>
      ''' Each call rebuilds every record and reruns the reflection and registry checks, so the
      ''' result reflects the types as loaded at call time. All eight entries go through
      ''' CreateProductionRecord with render, virtualization and performance set True, and each
      ''' declares either a data-source or a hosting contract. Whether an entry counts as ready
      ''' therefore rests only on the three derived flags: architecture registration, add gateway
      ''' and relation coverage.
      ''' </summary>
      Friend Shared Function BuildProductControlsMatrix() As DRAVOLIOCommercialReadinessMatrix
         Dim records As New List(Of DRAVOLIOCommercialReadinessRecord)()

         ' The id is the key FindById searches for. The addGatewayName must match a method name
         ' exactly, including case, and a misspelled name silently turns HasPublicAddGateway False
         ' and the record into a blocker.
         records.Add(CreateProductionRecord(
            id:="treegrid",
            displayName:="TreeGrid",
            componentType:=GetType(Components.DRAVOLIOTreeGrid),
            addGatewayName:="AddTreeGrid",
            blockerSummary:=String.Empty,
            hasDedicatedRenderCoverage:=True,
            hasDataSourceContract:=True,
            hasHostingContract:=False,
            hasVirtualizationContract:=True,
            hasPersistenceContract:=False,
            hasPerformanceProof:=True))
         records.Add(CreateProductionRecord(
            id:="pivottable",
            displayName:="PivotTable",
            componentType:=GetType(Components.DRAVOLIOPivotTable),
            addGatewayName:="AddPivotTable",
            blockerSummary:=String.Empty,
            hasDedicatedRenderCoverage:=True,
            hasDataSourceContract:=True,
            hasHostingContract:=False,
            hasVirtualizationContract:=True,
            hasPersistenceContract:=False,
            hasPerformanceProof:=True))
         records.Add(CreateProductionRecord(
            id:="kanban",
            displayName:="KanbanBoard",
            componentType:=GetType(Components.DRAVOLIOKanbanBoard),
            addGatewayName:="AddKanbanBoard",
            blockerSummary:=String.Empty,
            hasDedicatedRenderCoverage:=True,
            hasDataSourceContract:=True,
            hasHostingContract:=False,
            hasVirtualizationContract:=True,
            hasPersistenceContract:=True,
            hasPerformanceProof:=True))
         records.Add(CreateProductionRecord(
            id:="agenda",
            displayName:="AgendaView",
            componentType:=GetType(Components.DRAVOLIOAgendaView),
            addGatewayName:="AddAgendaView",
            blockerSummary:=String.Empty,
            hasDedicatedRenderCoverage:=True,
            hasDataSourceContract:=True,
            hasHostingContract:=False,
            hasVirtualizationContract:=True,
            hasPersistenceContract:=False,
            hasPerformanceProof:=True))
         ' DashboardGrid, AppLayout and SplitView declare a hosting contract instead of a
         ' data-source contract, which the readiness rule accepts as an alternative.
         records.Add(CreateProductionRecord(
            id:="dashboardgrid",
            displayName:="DashboardGrid",
            componentType:=GetType(Components.DRAVOLIODashboardGrid),
            addGatewayName:="AddDashboardGrid",
            blockerSummary:=String.Empty,
            hasDedicatedRenderCoverage:=True,
            hasDataSourceContract:=False,
            hasHostingContract:=True,
            hasVirtualizationContract:=True,
            hasPersistenceContract:=True,
            hasPerformanceProof:=True))
         ' MasterDetailView declares both the data-source and the hosting contract; either one
         ' alone would satisfy that part of the readiness rule.
         records.Add(CreateProductionRecord(
            id:="masterdetail",
            displayName:="MasterDetailView",
            componentType:=GetType(Components.DRAVOLIOMasterDetailView),
            addGatewayName:="AddMasterDetailView",
            blockerSummary:=String.Empty,
            hasDedicatedRenderCoverage:=True,
            hasDataSourceContract:=True,
            hasHostingContract:=True,
            hasVirtualizationContract:=True,
            hasPersistenceContract:=True,
            hasPerformanceProof:=True))
         records.Add(CreateProductionRecord(
            id:="applayout",
            displayName:="AppLayout",
            componentType:=GetType(Components.DRAVOLIOAppLayout),
            addGatewayName:="AddAppLayout",
            blockerSummary:=String.Empty,
            hasDedicatedRenderCoverage:=True,
            hasDataSourceContract:=False,
            hasHostingContract:=True,
            hasVirtualizationContract:=True,
            hasPersistenceContract:=True,
            hasPerformanceProof:=True))
         records.Add(CreateProductionRecord(
            id:="splitview",
            displayName:="SplitView",
            componentType:=GetType(Components.DRAVOLIOSplitView),
            addGatewayName:="AddSplitView",
            blockerSummary:=String.Empty,
            hasDedicatedRenderCoverage:=True,
            hasDataSourceContract:=False,
            hasHostingContract:=True,
            hasVirtualizationContract:=True,
            hasPersistenceContract:=True,
            hasPerformanceProof:=True))

         ' The matrix constructor copies this list into its own array, so the local list is not
         ' shared once it is returned.
         Return New DRAVOLIOCommercialReadinessMatrix(records)
      End Function

      ''' <summary>
      ''' Has the same shape as CreateProductionRecord but fixes the stage to CompactPreview. Any
      ''' record made here is therefore counted by PreviewCount and can never satisfy
      ''' IsCommercialProductionReady, whatever flags it declares.
      ''' </summary>
      Private Shared Function CreatePreviewRecord(id As String,
                                                  displayName As String,
                                                  componentType As Type,
                                                  addGatewayName As String,
                                                  blockerSummary As String,
                                                  Optional hasDedicatedRenderCoverage As Boolean = False,
                                                  Optional hasDataSourceContract As Boolean = False,
                                                  Optional hasHostingContract As Boolean = False,
                                                  Optional hasVirtualizationContract As Boolean = False,
                                                  Optional hasPersistenceContract As Boolean = False,
                                                  Optional hasPerformanceProof As Boolean = False) As DRAVOLIOCommercialReadinessRecord
         Return CreateRecord(id, displayName, componentType, addGatewayName, DRAVOLIOCommercialReadinessStage.CompactPreview, blockerSummary, hasDedicatedRenderCoverage, hasDataSourceContract, hasHostingContract, hasVirtualizationContract, hasPersistenceContract, hasPerformanceProof)
      End Function

      ''' <summary>
      ''' The optional evidence flags default to False, so an entry that omits a flag is recorded as
      ''' lacking that evidence rather than assumed to have it.
      ''' </summary>
      Private Shared Function CreateProductionRecord(id As String,
                                                     displayName As String,
                                                     componentType As Type,
                                                     addGatewayName As String,
                                                     blockerSummary As String,
                                                     Optional hasDedicatedRenderCoverage As Boolean = False,
                                                     Optional hasDataSourceContract As Boolean = False,
                                                     Optional hasHostingContract As Boolean = False,
                                                     Optional hasVirtualizationContract As Boolean = False,
                                                     Optional hasPersistenceContract As Boolean = False,
                                                     Optional hasPerformanceProof As Boolean = False) As DRAVOLIOCommercialReadinessRecord
         Return CreateRecord(id, displayName, componentType, addGatewayName, DRAVOLIOCommercialReadinessStage.ProductionReady, blockerSummary, hasDedicatedRenderCoverage, hasDataSourceContract, hasHostingContract, hasVirtualizationContract, hasPersistenceContract, hasPerformanceProof)
      End Function

      ''' <summary>
      ''' Caller-declared flags pass through unchanged, while the architecture, gateway and relation
      ''' flags are computed here from the component type. A caller of the factories therefore
      ''' cannot assert those three.
      ''' </summary>
      Private Shared Function CreateRecord(id As String,
                                           displayName As String,
                                           componentType As Type,
                                           addGatewayName As String,
                                           stage As DRAVOLIOCommercialReadinessStage,
                                           blockerSummary As String,
                                           hasDedicatedRenderCoverage As Boolean,
                                           hasDataSourceContract As Boolean,
                                           hasHostingContract As Boolean,
                                           hasVirtualizationContract As Boolean,
                                           hasPersistenceContract As Boolean,
                                           hasPerformanceProof As Boolean) As DRAVOLIOCommercialReadinessRecord
         Return New DRAVOLIOCommercialReadinessRecord(
            id:=id,
            displayName:=displayName,
            componentType:=componentType,
            stage:=stage,
            hasArchitectureRegistration:=HasArchitectureRegistration(componentType),
            hasPublicAddGateway:=HasPublicAddGateway(addGatewayName, componentType),
            hasRelationCoverage:=HasRelationCoverage(componentType),
            hasDedicatedRenderCoverage:=hasDedicatedRenderCoverage,
            hasDataSourceContract:=hasDataSourceContract,
            hasHostingContract:=hasHostingContract,
            hasVirtualizationContract:=hasVirtualizationContract,
            hasPersistenceContract:=hasPersistenceContract,
            hasPerformanceProof:=hasPerformanceProof,
            blockerSummary:=blockerSummary)
      End Function

      ''' <summary>
      ''' Registration means the architecture runtime returns a descriptor for this exact type. A
      ''' Nothing type short-circuits to False without a lookup.
      ''' </summary>
      Private Shared Function HasArchitectureRegistration(componentType As Type) As Boolean
         If componentType Is Nothing Then
            Return False
         End If

         Try
            Return Architecture.DRAVOLIOArchitectureRuntime.GetDescriptor(componentType) IsNot Nothing
         Catch ex As Exception
            ' Any lookup exception is handed to the diagnostics silencer and turned into False. A
            ' single failing component then reads as unregistered instead of aborting the whole
            ' matrix build.
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOCommercialReadinessMatrixBuilder) & "." & NameOf(HasArchitectureRegistration), NameOf(HasArchitectureRegistration), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOCommercialReadinessMatrixBuilder.vb", 121)
            Return False
         End Try
      End Function

      ''' <summary>
      ''' True only if DRAVOLIOApplicationWindowControls has a public instance method with exactly this
      ''' name (case-sensitive) whose return type is the component type or a subtype of it. If any
      ''' overload with that name matches, this passes. Example: "AddTreeGrid" must return
      ''' DRAVOLIOTreeGrid or a type derived from it.
      ''' </summary>
      Private Shared Function HasPublicAddGateway(addGatewayName As String,
                                                  componentType As Type) As Boolean
         Dim normalizedName = (If(addGatewayName, String.Empty)).Trim()
         If normalizedName.Length = 0 OrElse componentType Is Nothing Then
            Return False
         End If

         Try
            ' Inherited public instance methods are included because DeclaredOnly is not set, so a
            ' gateway declared on a base class also counts. Static and non-public methods are not
            ' considered.
            Dim methods = GetType(Application.DRAVOLIOApplicationWindowControls).GetMethods(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
            For Each method In methods
               If method Is Nothing Then
                  Continue For
               End If

               ' IsAssignableFrom is called on the component type, so a gateway whose return type
               ' is more general, such as a shared base control type, does not satisfy the check.
               If String.Equals(method.Name, normalizedName, StringComparison.Ordinal) AndAlso
                  componentType.IsAssignableFrom(method.ReturnType) Then
                  Return True
               End If
            Next
         Catch ex As Exception
            ' A reflection failure is logged through the silencer and then falls through to the
            ' final False.
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOCommercialReadinessMatrixBuilder) & "." & NameOf(HasPublicAddGateway), NameOf(HasPublicAddGateway), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOCommercialReadinessMatrixBuilder.vb", 139)
         End Try

         Return False
      End Function

      ''' <summary>
      ''' Relation coverage is delegated to the coverage gate for the given type. A Nothing type and
      ''' a gate exception both yield False, the same as the other two derived checks.
      ''' </summary>
      Private Shared Function HasRelationCoverage(componentType As Type) As Boolean
         If componentType Is Nothing Then
            Return False
         End If

         Try
            Return DRAVOLIOProductControlRelationCoverageGate.HasCoverageFor(componentType)
         Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOCommercialReadinessMatrixBuilder) & "." & NameOf(HasRelationCoverage), NameOf(HasRelationCoverage), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOCommercialReadinessMatrixBuilder.vb", 150)
            Return False
         End Try
      End Function
   End Class
End Namespace
