Option Strict On
Option Explicit On
Option Infer Off

Namespace Components

    ''' <summary>
    ''' Immutable record of the filter builder's capability flags and the status derived from them.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilterBuilderReadinessManifest

        ''' <summary>
        ''' Values are stored as given, with no check that status agrees with the flags.
        ''' CreateDefault is where status is derived.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOFilterBuilderReadinessStatus,
                       hasOfficialControlSurface As Boolean,
                       hasNoQueryExecutionPath As Boolean,
                       hasNoSqlOrLinqTranslatorPath As Boolean,
                       hasNoDataBindingEnginePath As Boolean,
                       hasNoProviderSyncPath As Boolean,
                       hasNoDataGridWrapperPath As Boolean)

            ' Only the constructor writes these fields, and no member of the class assigns them
            ' afterwards, which is what keeps an instance unchanged once built.
            Me._Status = status
            Me._HasOfficialControlSurface = hasOfficialControlSurface
            Me._HasNoQueryExecutionPath = hasNoQueryExecutionPath
            Me._HasNoSqlOrLinqTranslatorPath = hasNoSqlOrLinqTranslatorPath
            Me._HasNoDataBindingEnginePath = hasNoDataBindingEnginePath
            Me._HasNoProviderSyncPath = hasNoProviderSyncPath
            Me._HasNoDataGridWrapperPath = hasNoDataGridWrapperPath
        End Sub

        ''' <summary>
        ''' When the manifest comes from CreateDefault, this holds only the last failing check's
        ''' status, so a caller that needs every failure must read the individual flags as well.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOFilterBuilderReadinessStatus
            Get
                Return Me._Status
            End Get
        End Property

        ''' <summary>
        ''' Every manifest produced by CreateDefault has this set to True, because that method sets
        ''' the value directly instead of calling a policy check.
        ''' </summary>
        Friend ReadOnly Property HasOfficialControlSurface As Boolean
            Get
                Return Me._HasOfficialControlSurface
            End Get
        End Property

        ''' <summary>
        ''' The HasNo flags are worded so that True means the check passed; a False value is what
        ''' moves CreateDefault away from Ready to a Blocked status.
        ''' </summary>
        Friend ReadOnly Property HasNoQueryExecutionPath As Boolean
            Get
                Return Me._HasNoQueryExecutionPath
            End Get
        End Property

        Friend ReadOnly Property HasNoSqlOrLinqTranslatorPath As Boolean
            Get
                Return Me._HasNoSqlOrLinqTranslatorPath
            End Get
        End Property

        Friend ReadOnly Property HasNoDataBindingEnginePath As Boolean
            Get
                Return Me._HasNoDataBindingEnginePath
            End Get
        End Property

        Friend ReadOnly Property HasNoProviderSyncPath As Boolean
            Get
                Return Me._HasNoProviderSyncPath
            End Get
        End Property

        Friend ReadOnly Property HasNoDataGridWrapperPath As Boolean
            Get
                Return Me._HasNoDataGridWrapperPath
            End Get
        End Property

        ''' <summary>
        ''' These fields are Private but not ReadOnly, so the unchanged state rests only on the rule
        ''' that nothing outside the constructor assigns them; adding a setter would make the type
        ''' mutable.
        ''' </summary>
        Private _Status As DRAVOLIOFilterBuilderReadinessStatus
        Private _HasOfficialControlSurface As Boolean
        Private _HasNoQueryExecutionPath As Boolean
        Private _HasNoSqlOrLinqTranslatorPath As Boolean
        Private _HasNoDataBindingEnginePath As Boolean
        Private _HasNoProviderSyncPath As Boolean
        Private _HasNoDataGridWrapperPath As Boolean

        ''' <summary>
        ''' Each failing check overwrites status, so the last failing check in this order wins. If
        ''' both the query-execution and data-grid-wrapper checks fail, the result is
        ''' BlockedByDataGridWrapperLeak. Reordering these checks changes which status is reported.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOFilterBuilderReadinessManifest
            ' This is always True here, so this method never yields IncompleteEvidence.
            Dim hasOfficialControlSurface As Boolean = True
            ' Each policy check is called once, in this order, and its result is used both to
            ' choose the status and as the stored flag, so the status and the flags in one
            ' manifest come from the same evaluation.
            Dim hasNoQueryExecutionPath As Boolean = DRAVOLIOFilterBuilderPolicy.HasNoQueryExecutionPath()
            Dim hasNoSqlOrLinqTranslatorPath As Boolean = DRAVOLIOFilterBuilderPolicy.HasNoSqlOrLinqTranslatorPath()
            Dim hasNoDataBindingEnginePath As Boolean = DRAVOLIOFilterBuilderPolicy.HasNoDataBindingEnginePath()
            Dim hasNoProviderSyncPath As Boolean = DRAVOLIOFilterBuilderPolicy.HasNoProviderSyncPath()
            Dim hasNoDataGridWrapperPath As Boolean = DRAVOLIOFilterBuilderPolicy.HasNoDataGridWrapperPath()
            ' Ready survives only when every flag below holds.
            Dim status As DRAVOLIOFilterBuilderReadinessStatus = DRAVOLIOFilterBuilderReadinessStatus.Ready

            ' IncompleteEvidence has the lowest precedence because it is checked first; any later
            ' failing check replaces it.
            If Not hasOfficialControlSurface Then
                status = DRAVOLIOFilterBuilderReadinessStatus.IncompleteEvidence
            End If
            ' For example, if only the query-execution and SQL/LINQ checks fail, status becomes
            ' BlockedByQueryExecutionLeak here and then BlockedBySqlOrLinqTranslatorLeak just
            ' below, and the second one is returned.
            If Not hasNoQueryExecutionPath Then
                status = DRAVOLIOFilterBuilderReadinessStatus.BlockedByQueryExecutionLeak
            End If
            If Not hasNoSqlOrLinqTranslatorPath Then
                status = DRAVOLIOFilterBuilderReadinessStatus.BlockedBySqlOrLinqTranslatorLeak
            End If
            If Not hasNoDataBindingEnginePath Then
                status = DRAVOLIOFilterBuilderReadinessStatus.BlockedByDataBindingEngineLeak
            End If
            If Not hasNoProviderSyncPath Then
                status = DRAVOLIOFilterBuilderReadinessStatus.BlockedByProviderSyncLeak
            End If
            ' This check runs last, so a data-grid-wrapper failure takes precedence over every
            ' other failing check.
            If Not hasNoDataGridWrapperPath Then
                status = DRAVOLIOFilterBuilderReadinessStatus.BlockedByDataGridWrapperLeak
            End If

            ' Arguments are positional and must follow the constructor's order; the six Boolean
            ' parameters share one type, so swapping two of them still compiles and silently
            ' reports the wrong flag.
            Return New DRAVOLIOFilterBuilderReadinessManifest(
                status,
                hasOfficialControlSurface,
                hasNoQueryExecutionPath,
                hasNoSqlOrLinqTranslatorPath,
                hasNoDataBindingEnginePath,
                hasNoProviderSyncPath,
                hasNoDataGridWrapperPath)
        End Function

    End Class

End Namespace
