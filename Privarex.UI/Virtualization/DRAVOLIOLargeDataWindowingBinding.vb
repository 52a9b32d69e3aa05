' Describes each large-data UI surface and how it windows its data, and lists the current surfaces
' in one fixed table. Each binding gets one of two mutually exclusive classifications,
' shared-controller or domain-specific, from its two proof flags and its strategy.
' IsStructurallyValid requires one of these classifications, non-empty text, a class surface type
' and all three ownership flags set. ExecuteProof then answers True outright for shared-controller
' surfaces and otherwise runs the supplied delegate, while the catalog builds its bindings once
' during type initialization and hands the same read-only list to every caller.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Components
Imports Privarex.UI.Components.ListPopup

Namespace Virtualization

    ''' <summary>
    ''' Fields are assigned only in the constructor and exposed through read-only properties, so a
    ''' binding's classification cannot change between validation and ExecuteProof.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLargeDataWindowingBinding
        ''' <summary>
        ''' May be Nothing, as in the catalog's shared-controller entries, because ExecuteProof
        ''' never invokes the delegate for those surfaces.
        ''' </summary>
        Private ReadOnly _proof As System.Func(Of Boolean)
        Private _Id As String
        Private _DisplayName As String
        Private _SurfaceType As System.Type
        Private _Strategy As DRAVOLIOLargeDataWindowingStrategy
        Private _ProofName As String
        Private _UsesSharedVirtualizationController As Boolean
        Private _HasDomainSpecificWindowingProof As Boolean
        Private _SourceProjectionRemainsSurfaceOwned As Boolean
        Private _LayoutRemainsSurfaceOwned As Boolean
        Private _InputRemainsSurfaceOwned As Boolean

        ''' <summary>
        ''' Text arguments are null-coalesced and trimmed, so Id, DisplayName and ProofName are
        ''' never Nothing, and a whitespace-only value becomes empty and later fails
        ''' IsStructurallyValid. SurfaceType, Strategy and the delegate are stored unchecked, so an
        ''' undefined enum value or a null type is accepted here and rejected only by
        ''' IsStructurallyValid.
        ''' </summary>
        Friend Sub New(ByVal id As System.String, ByVal displayName As System.String, ByVal surfaceType As System.Type, ByVal strategy As DRAVOLIOLargeDataWindowingStrategy, ByVal proofName As System.String, ByVal proof As System.Func(Of System.Boolean), ByVal usesSharedVirtualizationController As System.Boolean, ByVal hasDomainSpecificWindowingProof As System.Boolean, ByVal sourceProjectionRemainsSurfaceOwned As System.Boolean, ByVal layoutRemainsSurfaceOwned As System.Boolean, ByVal inputRemainsSurfaceOwned As System.Boolean)
            Me._Id = (If(id, String.Empty)).Trim()
            Me._DisplayName = (If(displayName, String.Empty)).Trim()
            Me._SurfaceType = surfaceType
            Me._Strategy = strategy
            Me._ProofName = (If(proofName, String.Empty)).Trim()
            Me._proof = proof
            Me._UsesSharedVirtualizationController = usesSharedVirtualizationController
            Me._HasDomainSpecificWindowingProof = hasDomainSpecificWindowingProof
            Me._SourceProjectionRemainsSurfaceOwned = sourceProjectionRemainsSurfaceOwned
            Me._LayoutRemainsSurfaceOwned = layoutRemainsSurfaceOwned
            Me._InputRemainsSurfaceOwned = inputRemainsSurfaceOwned
        End Sub

        Friend ReadOnly Property Id As System.String
            Get
                Return Me._Id
            End Get
        End Property

        Friend ReadOnly Property DisplayName As System.String
            Get
                Return Me._DisplayName
            End Get
        End Property

        Friend ReadOnly Property SurfaceType As System.Type
            Get
                Return Me._SurfaceType
            End Get
        End Property

        Friend ReadOnly Property Strategy As DRAVOLIOLargeDataWindowingStrategy
            Get
                Return Me._Strategy
            End Get
        End Property

        Friend ReadOnly Property ProofName As System.String
            Get
                Return Me._ProofName
            End Get
        End Property

        Friend ReadOnly Property UsesSharedVirtualizationController As System.Boolean
            Get
                Return Me._UsesSharedVirtualizationController
            End Get
        End Property

        Friend ReadOnly Property HasDomainSpecificWindowingProof As System.Boolean
            Get
                Return Me._HasDomainSpecificWindowingProof
            End Get
        End Property

        Friend ReadOnly Property SourceProjectionRemainsSurfaceOwned As System.Boolean
            Get
                Return Me._SourceProjectionRemainsSurfaceOwned
            End Get
        End Property

        Friend ReadOnly Property LayoutRemainsSurfaceOwned As System.Boolean
            Get
                Return Me._LayoutRemainsSurfaceOwned
            End Get
        End Property

        Friend ReadOnly Property InputRemainsSurfaceOwned As System.Boolean
            Get
                Return Me._InputRemainsSurfaceOwned
            End Get
        End Property

        ''' <summary>
        ''' True only when the flags say the surface uses the shared controller without a
        ''' domain-specific proof and the strategy agrees. For example, DRAVOLIOFileExplorerView
        ''' (True, False, ComposedSharedVirtualizationController) qualifies, while a binding flagged
        ''' shared but given a domain-specific strategy is neither this nor a domain-specific
        ''' surface.
        ''' </summary>
        Friend ReadOnly Property IsSharedControllerSurface As System.Boolean
            Get
                Return Me.UsesSharedVirtualizationController AndAlso Not Me.HasDomainSpecificWindowingProof AndAlso ((Me.Strategy = DRAVOLIOLargeDataWindowingStrategy.SharedVirtualizationController) OrElse (Me.Strategy = DRAVOLIOLargeDataWindowingStrategy.ComposedSharedVirtualizationController))
            End Get
        End Property

        ''' <summary>
        ''' Mirrors IsSharedControllerSurface with both flags inverted and the strategy required to
        ''' be neither shared-controller value, so the two classifications can never both be true.
        ''' DRAVOLIOTreeGrid (False, True, DomainSpecificRowWindow) is one such surface.
        ''' </summary>
        Friend ReadOnly Property IsDomainSpecificWindowingSurface As System.Boolean
            Get
                Return ((Me.HasDomainSpecificWindowingProof AndAlso Not Me.UsesSharedVirtualizationController) AndAlso ((Me.Strategy <> DRAVOLIOLargeDataWindowingStrategy.SharedVirtualizationController) AndAlso (Me.Strategy <> DRAVOLIOLargeDataWindowingStrategy.ComposedSharedVirtualizationController)))
            End Get
        End Property

        ''' <summary>
        ''' Requires all three ownership flags and one of the two classifications. Shared-controller
        ''' surfaces pass without a delegate, which keeps the catalog entries built with Nothing
        ''' valid, while a domain-specific surface also needs a non-empty ProofName and a delegate.
        ''' SurfaceType is tested for Nothing before IsClass so the short-circuiting AndAlso never
        ''' dereferences a null type.
        ''' </summary>
        Friend ReadOnly Property IsStructurallyValid As System.Boolean
            Get
                Return (Me.Id.Length > 0) AndAlso (Me.DisplayName.Length > 0) AndAlso (Me.SurfaceType IsNot Nothing) AndAlso Me.SurfaceType.IsClass AndAlso System.Enum.IsDefined(GetType(DRAVOLIOLargeDataWindowingStrategy), CObj(Me.Strategy)) AndAlso Me.SourceProjectionRemainsSurfaceOwned AndAlso Me.LayoutRemainsSurfaceOwned AndAlso Me.InputRemainsSurfaceOwned AndAlso (Me.IsSharedControllerSurface OrElse (Me.IsDomainSpecificWindowingSurface AndAlso (Me.ProofName.Length > 0) AndAlso (Me._proof IsNot Nothing)))
            End Get
        End Property

        ''' <summary>
        ''' Shared-controller surfaces return True without calling the delegate, even if one was
        ''' supplied. Any other binding, including one with neither classification, runs the
        ''' delegate when present and returns False when it is Nothing, and exceptions thrown by the
        ''' delegate reach the caller.
        ''' </summary>
        Friend Function ExecuteProof() As System.Boolean
            Return If(Me.IsSharedControllerSurface, True, If(Me._proof Is Nothing, False, Me._proof()))
        End Function

    End Class

    ''' <summary>
    ''' Static-only holder, with a private constructor, for the fixed table of windowed surfaces.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLargeDataWindowingCatalog
        ''' <summary>
        ''' Twelve entries: six SharedVirtualizationController surfaces, one
        ''' ComposedSharedVirtualizationController surface and five domain-specific surfaces whose
        ''' proofs point at each gate's Passes method. The seven shared-controller ids are the same
        ''' ids listed in the lifecycle table of DRAVOLIOVirtualizationConsumerLifecycleGate.
        ''' Wrapping the array in a ReadOnlyCollection stops callers from adding, removing or
        ''' replacing entries.
        ''' </summary>
        Private Shared ReadOnly CurrentWindowedSurfaces As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOLargeDataWindowingBinding) = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOLargeDataWindowingBinding)(New DRAVOLIOLargeDataWindowingBinding() {New DRAVOLIOLargeDataWindowingBinding("DRAVOLIOListBox", "DRAVOLIOListBox shared virtualization list", GetType(DRAVOLIOListBox), DRAVOLIOLargeDataWindowingStrategy.SharedVirtualizationController, "DRAVOLIOVirtualizationConsumerBehaviorGate", Nothing, True, False, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIOListView", "DRAVOLIOListView shared virtualization list", GetType(DRAVOLIOListView), DRAVOLIOLargeDataWindowingStrategy.SharedVirtualizationController, "DRAVOLIOVirtualizationConsumerBehaviorGate", Nothing, True, False, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIODataGrid", "DRAVOLIODataGrid shared virtualization grid", GetType(DRAVOLIODataGrid), DRAVOLIOLargeDataWindowingStrategy.SharedVirtualizationController, "DRAVOLIOVirtualizationConsumerBehaviorGate", Nothing, True, False, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIOTreeView", "DRAVOLIOTreeView shared virtualization tree", GetType(DRAVOLIOTreeView), DRAVOLIOLargeDataWindowingStrategy.SharedVirtualizationController, "DRAVOLIOVirtualizationConsumerBehaviorGate", Nothing, True, False, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIOTileBox", "DRAVOLIOTileBox shared virtualization tile grid", GetType(DRAVOLIOTileBox), DRAVOLIOLargeDataWindowingStrategy.SharedVirtualizationController, "DRAVOLIOVirtualizationConsumerBehaviorGate", Nothing, True, False, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent shared virtualization popup list", GetType(DRAVOLIODropDownListFloatContent), DRAVOLIOLargeDataWindowingStrategy.SharedVirtualizationController, "DRAVOLIOVirtualizationConsumerBehaviorGate", Nothing, True, False, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIOFileExplorerView", "DRAVOLIOFileExplorerView composed shared virtualization surface", GetType(DRAVOLIOFileExplorerView), DRAVOLIOLargeDataWindowingStrategy.ComposedSharedVirtualizationController, "DRAVOLIOVirtualizationConsumerBehaviorGate", Nothing, True, False, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIOTreeGrid", "DRAVOLIOTreeGrid domain row-window surface", GetType(DRAVOLIOTreeGrid), DRAVOLIOLargeDataWindowingStrategy.DomainSpecificRowWindow, "DRAVOLIOTreeGridLargeDataWindowingGate.Passes", AddressOf DRAVOLIOTreeGridLargeDataWindowingGate.Passes, False, True, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIOPivotTable", "DRAVOLIOPivotTable domain matrix-window surface", GetType(DRAVOLIOPivotTable), DRAVOLIOLargeDataWindowingStrategy.DomainSpecificMatrixWindow, "DRAVOLIOPivotTableMatrixWindowingGate.Passes", AddressOf DRAVOLIOPivotTableMatrixWindowingGate.Passes, False, True, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIOKanbanBoard", "DRAVOLIOKanbanBoard domain board-window surface", GetType(DRAVOLIOKanbanBoard), DRAVOLIOLargeDataWindowingStrategy.DomainSpecificBoardWindow, "DRAVOLIOKanbanBoardLargeBoardWindowingGate.Passes", AddressOf DRAVOLIOKanbanBoardLargeBoardWindowingGate.Passes, False, True, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIOAgendaView", "DRAVOLIOAgendaView domain visible-range window surface", GetType(DRAVOLIOAgendaView), DRAVOLIOLargeDataWindowingStrategy.DomainSpecificVisibleRangeWindow, "DRAVOLIOAgendaViewSourceRangeWindowingGate.Passes", AddressOf DRAVOLIOAgendaViewSourceRangeWindowingGate.Passes, False, True, True, True, True), New DRAVOLIOLargeDataWindowingBinding("DRAVOLIODashboardGrid", "DRAVOLIODashboardGrid domain layout-window surface", GetType(DRAVOLIODashboardGrid), DRAVOLIOLargeDataWindowingStrategy.DomainSpecificLayoutWindow, "DRAVOLIODashboardGridLargeLayoutWindowingGate.Passes", AddressOf DRAVOLIODashboardGridLargeLayoutWindowingGate.Passes, False, True, True, True, True)})

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the same shared instance on every call rather than a copy.
        ''' </summary>
        Friend Shared Function GetCurrentWindowedSurfaces() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOLargeDataWindowingBinding)
            Return DRAVOLIOLargeDataWindowingCatalog.CurrentWindowedSurfaces
        End Function

    End Class

End Namespace
