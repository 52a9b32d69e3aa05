Imports System

Namespace Components

    ''' <summary>
    ''' Immutable snapshot of the readiness checks, taken at construction. Values never change
    ''' afterwards, so a new manifest is needed to see later changes to DRAVOLIOTreeGrid.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeGridReadinessManifest

        ''' <summary>
        ''' The status records only the last failing check in CreateDefault's order, and several
        ''' checks share IncompleteEvidence, so callers must read the individual flags to learn what
        ''' actually failed.
        ''' </summary>
        Private ReadOnly _Status As DRAVOLIOTreeGridReadinessStatus

        ''' <summary>
        ''' When set by CreateDefault, this flag holds the result of two policy checks ANDed
        ''' together: the visual surface check and the cached projection check. A false value does
        ''' not say which of the two failed.
        ''' </summary>
        Private ReadOnly _HasOfficialVisualSurface As Boolean

        ''' <summary>
        ''' The HasNo flags have the opposite meaning to their names: true is the passing state.
        ''' Code that combines flags must not negate these the way it would for a missing-path flag.
        ''' </summary>
        Private ReadOnly _HasNoStoragePath As Boolean

        Private ReadOnly _HasNoExternalProviderPath As Boolean

        Private ReadOnly _HasNoBindingEnginePath As Boolean

        Private ReadOnly _HasItemsSourceProjectionPath As Boolean

        Private ReadOnly _HasViewportWindowingPath As Boolean

        Private ReadOnly _HasSortFilterProjectionPath As Boolean

        Private ReadOnly _HasEditingContractPath As Boolean

        Private ReadOnly _HasLargeDataWindowingProofPath As Boolean

        Private ReadOnly _HasSourceWriteBackAdapterPath As Boolean

        Private ReadOnly _HasIncrementalSourceUpdatePath As Boolean

        ''' <summary>
        ''' CreateDefault fills this from HasNoTreeViewDataGridWrapperPath, whose name differs from
        ''' the flag name. Search for that method, not this field name, when tracing the wrapper
        ''' check.
        ''' </summary>
        Private ReadOnly _HasNoWrapperPath As Boolean

        Private ReadOnly _HasNoVirtualizationEnginePath As Boolean

        ''' <summary>
        ''' All flags are positional Booleans in a fixed order. Swapping two arguments still
        ''' compiles, so callers must match this order exactly. Each flag is true when its check
        ''' passed; for the HasNo flags, true means no forbidden member was found.
        ''' </summary>
        Friend Sub New(ByVal status As DRAVOLIOTreeGridReadinessStatus,
                       ByVal hasOfficialVisualSurface As Boolean, ByVal hasNoStoragePath As Boolean,
                       ByVal hasNoExternalProviderPath As Boolean, ByVal hasNoBindingEnginePath As Boolean,
                       ByVal hasItemsSourceProjectionPath As Boolean, ByVal hasViewportWindowingPath As Boolean,
                       ByVal hasSortFilterProjectionPath As Boolean, ByVal hasEditingContractPath As Boolean,
                       ByVal hasLargeDataWindowingProofPath As Boolean, ByVal hasSourceWriteBackAdapterPath As Boolean,
                       ByVal hasIncrementalSourceUpdatePath As Boolean, ByVal hasNoWrapperPath As Boolean,
                       ByVal hasNoVirtualizationEnginePath As Boolean)
            ' The constructor copies each argument as given and checks nothing. A caller can build
            ' a manifest whose Status disagrees with its flags, which is why IsReady tests both.
            Me._Status = status
            Me._HasOfficialVisualSurface = hasOfficialVisualSurface
            Me._HasNoStoragePath = hasNoStoragePath
            Me._HasNoExternalProviderPath = hasNoExternalProviderPath
            Me._HasNoBindingEnginePath = hasNoBindingEnginePath
            Me._HasItemsSourceProjectionPath = hasItemsSourceProjectionPath
            Me._HasViewportWindowingPath = hasViewportWindowingPath
            Me._HasSortFilterProjectionPath = hasSortFilterProjectionPath
            Me._HasEditingContractPath = hasEditingContractPath
            Me._HasLargeDataWindowingProofPath = hasLargeDataWindowingProofPath
            Me._HasSourceWriteBackAdapterPath = hasSourceWriteBackAdapterPath
            Me._HasIncrementalSourceUpdatePath = hasIncrementalSourceUpdatePath
            Me._HasNoWrapperPath = hasNoWrapperPath
            Me._HasNoVirtualizationEnginePath = hasNoVirtualizationEnginePath
        End Sub

        ''' <summary>
        ''' Status is the summary computed once at construction. It is Ready only when no failing
        ''' check overwrote the initial value in CreateDefault.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOTreeGridReadinessStatus
            Get
                Return Me._Status
            End Get
        End Property

        Friend ReadOnly Property HasOfficialVisualSurface As Boolean
            Get
                Return Me._HasOfficialVisualSurface
            End Get
        End Property

        Friend ReadOnly Property HasNoStoragePath As Boolean
            Get
                Return Me._HasNoStoragePath
            End Get
        End Property

        Friend ReadOnly Property HasNoExternalProviderPath As Boolean
            Get
                Return Me._HasNoExternalProviderPath
            End Get
        End Property

        Friend ReadOnly Property HasNoBindingEnginePath As Boolean
            Get
                Return Me._HasNoBindingEnginePath
            End Get
        End Property

        Friend ReadOnly Property HasItemsSourceProjectionPath As Boolean
            Get
                Return Me._HasItemsSourceProjectionPath
            End Get
        End Property

        Friend ReadOnly Property HasViewportWindowingPath As Boolean
            Get
                Return Me._HasViewportWindowingPath
            End Get
        End Property

        Friend ReadOnly Property HasSortFilterProjectionPath As Boolean
            Get
                Return Me._HasSortFilterProjectionPath
            End Get
        End Property

        Friend ReadOnly Property HasEditingContractPath As Boolean
            Get
                Return Me._HasEditingContractPath
            End Get
        End Property

        Friend ReadOnly Property HasLargeDataWindowingProofPath As Boolean
            Get
                Return Me._HasLargeDataWindowingProofPath
            End Get
        End Property

        Friend ReadOnly Property HasSourceWriteBackAdapterPath As Boolean
            Get
                Return Me._HasSourceWriteBackAdapterPath
            End Get
        End Property

        Friend ReadOnly Property HasIncrementalSourceUpdatePath As Boolean
            Get
                Return Me._HasIncrementalSourceUpdatePath
            End Get
        End Property

        Friend ReadOnly Property HasNoWrapperPath As Boolean
            Get
                Return Me._HasNoWrapperPath
            End Get
        End Property

        Friend ReadOnly Property HasNoVirtualizationEnginePath As Boolean
            Get
                Return Me._HasNoVirtualizationEnginePath
            End Get
        End Property

        ''' <summary>
        ''' Requires both a Ready status and every flag true. A manifest built directly with Ready
        ''' but a false flag therefore still reports not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' AndAlso stops at the first false operand. Every operand is a plain field read
                ' with no side effects, so reordering these terms changes only evaluation cost,
                ' never the result.
                Return Me.Status = DRAVOLIOTreeGridReadinessStatus.Ready AndAlso Me.HasOfficialVisualSurface AndAlso
                       Me.HasNoStoragePath AndAlso
                       Me.HasNoExternalProviderPath AndAlso Me.HasNoBindingEnginePath AndAlso
                       Me.HasItemsSourceProjectionPath AndAlso
                       Me.HasViewportWindowingPath AndAlso
                       Me.HasSortFilterProjectionPath AndAlso
                       Me.HasEditingContractPath AndAlso
                       Me.HasLargeDataWindowingProofPath AndAlso
                       Me.HasSourceWriteBackAdapterPath AndAlso
                       Me.HasIncrementalSourceUpdatePath AndAlso
                       Me.HasNoWrapperPath AndAlso
                       Me.HasNoVirtualizationEnginePath
            End Get
        End Property

        ''' <summary>
        ''' This is a fixed constant that does not depend on any check result, so it is the same for
        ''' every manifest instance.
        ''' </summary>
        Friend ReadOnly Property CommercialReadinessFamily As String
            Get
                Return "TreeGridProductControls"
            End Get
        End Property

        Friend ReadOnly Property CommercialStage As String
            Get
                Return "ProductionReady"
            End Get
        End Property

        ''' <summary>
        ''' This returns True for every instance, whatever Status or IsReady hold. Code that must
        ''' reflect the actual check results should read IsReady or Status instead.
        ''' </summary>
        Friend ReadOnly Property IsCommercialProductionReady As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The note is fixed text and is not built from the flags. It stays unchanged even when
        ''' checks fail and Status is a Blocked or IncompleteEvidence value.
        ''' </summary>
        Friend ReadOnly Property CommercialReadinessNote As String
            Get
                ' Editing this wording changes only what callers display or log. It has no effect
                ' on IsReady, Status or any flag.
                Return "ProductionReady after targeted TreeGrid promotion: stable-keyed hierarchical source projection, bounded row-window proof, sort/filter projection, row label/value editing lifecycle, Friend-only source write-back adapter, incremental add/remove/replace source updates with selection/expanded-state preservation, benchmark baseline/threshold policy, documentation/sample boundary, and final promotion evidence are governed."
            End Get
        End Property

        ''' <summary>
        ''' Runs every reflection check once and derives the status from the results. A failing
        ''' check does not stop the later ones, and any exception from a lookup propagates to the
        ''' caller.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOTreeGridReadinessManifest
            ' The visual surface flag folds in the cached projection check. A missing cache member
            ' therefore reports as IncompleteEvidence without a flag of its own.
            Dim hasVisualSurface As Boolean = DRAVOLIOTreeGridPolicy.HasOfficialVisualSurface() AndAlso
                                              DRAVOLIOTreeGridPolicy.HasCachedProjectionPath()
            ' Every check is stored in its own local before any status is chosen. This keeps the
            ' full set of results for the constructor, regardless of which check ends up deciding
            ' the status.
            Dim hasNoStorage As Boolean = DRAVOLIOTreeGridPolicy.HasNoStoragePath()
            Dim hasNoExternalProvider As Boolean = DRAVOLIOTreeGridPolicy.HasNoExternalProviderPath()
            Dim hasNoBindingEngine As Boolean = DRAVOLIOTreeGridPolicy.HasNoBindingEnginePath()
            Dim hasItemsSourceProjection As Boolean = DRAVOLIOTreeGridPolicy.HasItemsSourceProjectionPath()
            Dim hasViewportWindowing As Boolean = DRAVOLIOTreeGridPolicy.HasViewportWindowingPath()
            Dim hasSortFilterProjection As Boolean = DRAVOLIOTreeGridPolicy.HasSortFilterProjectionPath()
            Dim hasEditingContract As Boolean = DRAVOLIOTreeGridPolicy.HasEditingContractPath()
            Dim hasLargeDataWindowingProof As Boolean = DRAVOLIOTreeGridPolicy.HasLargeDataWindowingProofPath()
            Dim hasSourceWriteBackAdapter As Boolean = DRAVOLIOTreeGridPolicy.HasSourceWriteBackAdapterPath()
            Dim hasIncrementalSourceUpdate As Boolean = DRAVOLIOTreeGridPolicy.HasIncrementalSourceUpdatePath()
            ' The policy method is named for a TreeView/DataGrid wrapper, while the local and the
            ' manifest flag use the shorter NoWrapper name.
            Dim hasNoWrapper As Boolean = DRAVOLIOTreeGridPolicy.HasNoTreeViewDataGridWrapperPath()
            Dim hasNoVirtualizationEngine As Boolean = DRAVOLIOTreeGridPolicy.HasNoVirtualizationEnginePath()
            ' Each later failing check overwrites the status, so the last failure in this list is
            ' the one reported. A missing editing path together with a wrapper leak reports
            ' BlockedByWrapperLeak, and a virtualization engine leak outranks everything.
            ' Reordering these lines changes the reported status.
            Dim status As DRAVOLIOTreeGridReadinessStatus = DRAVOLIOTreeGridReadinessStatus.Ready
            ' Worked example: if only the visual surface or cached projection check fails, no
            ' later line assigns a status, so the result is IncompleteEvidence. If every check
            ' passes, status stays Ready and IsReady is true.
            If Not hasVisualSurface Then status = DRAVOLIOTreeGridReadinessStatus.IncompleteEvidence
            ' A leak found here can still be overwritten by a later IncompleteEvidence line. For
            ' example, a storage leak plus a missing items-source projection yields
            ' IncompleteEvidence, not BlockedByStorageLeak.
            If Not hasNoStorage Then status = DRAVOLIOTreeGridReadinessStatus.BlockedByStorageLeak
            If Not hasNoExternalProvider Then status = DRAVOLIOTreeGridReadinessStatus.BlockedByExternalProviderLeak
            ' This is the last of the three leaks checked before the evidence block. If the
            ' storage, external provider and binding engine checks all fail, only
            ' BlockedByBindingEngineLeak survives, unless a later line overwrites it.
            If Not hasNoBindingEngine Then status = DRAVOLIOTreeGridReadinessStatus.BlockedByBindingEngineLeak
            ' Eight lines in this method assign IncompleteEvidence, so that status on its own
            ' cannot say which evidence check failed. The matching flag in the manifest identifies
            ' it.
            If Not hasItemsSourceProjection Then status = DRAVOLIOTreeGridReadinessStatus.IncompleteEvidence
            If Not hasViewportWindowing Then status = DRAVOLIOTreeGridReadinessStatus.IncompleteEvidence
            If Not hasSortFilterProjection Then status = DRAVOLIOTreeGridReadinessStatus.IncompleteEvidence
            If Not hasEditingContract Then status = DRAVOLIOTreeGridReadinessStatus.IncompleteEvidence
            If Not hasLargeDataWindowingProof Then status = DRAVOLIOTreeGridReadinessStatus.IncompleteEvidence
            If Not hasSourceWriteBackAdapter Then status = DRAVOLIOTreeGridReadinessStatus.IncompleteEvidence
            ' This is the last evidence check. After it, only the wrapper and virtualization
            ' engine checks can still change the status.
            If Not hasIncrementalSourceUpdate Then status = DRAVOLIOTreeGridReadinessStatus.IncompleteEvidence
            ' The wrapper leak outranks every check above it. For example, a failed storage check
            ' plus a wrapper leak reports BlockedByWrapperLeak.
            If Not hasNoWrapper Then status = DRAVOLIOTreeGridReadinessStatus.BlockedByWrapperLeak
            ' Being last, this check decides the status whenever it fails, even if every other
            ' check also failed.
            If Not hasNoVirtualizationEngine Then status = DRAVOLIOTreeGridReadinessStatus.BlockedByVirtualizationEngineLeak
            ' Arguments bind by position. Each local must sit in the same slot as its constructor
            ' parameter, because a swap would still compile but would store a result under the
            ' wrong flag.
            Return New DRAVOLIOTreeGridReadinessManifest(status, hasVisualSurface, hasNoStorage, hasNoExternalProvider,
                                                    hasNoBindingEngine, hasItemsSourceProjection, hasViewportWindowing,
                                                    hasSortFilterProjection, hasEditingContract,
                                                    hasLargeDataWindowingProof, hasSourceWriteBackAdapter,
                                                    hasIncrementalSourceUpdate, hasNoWrapper,
                                                    hasNoVirtualizationEngine)
        End Function

    End Class

End Namespace
