' Holds one immutable record of a missing production capability for a control. The constructor
' turns every text field into a non-null, trimmed string, so later checks can rely on those
' values. The derived properties then report closure, evidence presence and structural
' completeness from the stored values alone.
Namespace Quality

    '''<summary>
    ''' One inspectable missing production capability for a controlled control.
    '''</summary>
    Friend NotInheritable Class DRAVOLIOControlProductionGapRecord

        ''' <summary>
        ''' Each string argument becomes a non-null trimmed value: Nothing becomes an empty string
        ''' and " G-1 " becomes "G-1". A whitespace-only argument therefore ends up empty and later
        ''' fails the length checks. Category, status and priority are stored exactly as given.
        ''' </summary>
        Friend Sub New(componentId As String,
                       componentName As String,
                       gapId As String,
                       category As DRAVOLIOControlProductionGapCategory,
                       status As DRAVOLIOControlProductionGapStatus,
                       title As String,
                       closureCondition As String,
                       evidenceKey As String,
                       priority As Integer)
            _ComponentId = If(componentId, String.Empty).Trim()
            _ComponentName = If(componentName, String.Empty).Trim()
            _GapId = If(gapId, String.Empty).Trim()
            _Category = category
            _Status = status
            _Title = If(title, String.Empty).Trim()
            _ClosureCondition = If(closureCondition, String.Empty).Trim()
            _EvidenceKey = If(evidenceKey, String.Empty).Trim()
            _Priority = priority
        End Sub

        Friend ReadOnly Property ComponentId As String

        Friend ReadOnly Property ComponentName As String
        Friend ReadOnly Property GapId As String
        Friend ReadOnly Property Category As DRAVOLIOControlProductionGapCategory
        Friend ReadOnly Property Status As DRAVOLIOControlProductionGapStatus
        Friend ReadOnly Property Title As String
        Friend ReadOnly Property ClosureCondition As String
        Friend ReadOnly Property EvidenceKey As String

        ''' <summary>
        ''' Stored as given, with no range check here; a record with a priority of 0 or below is
        ''' only rejected by IsStructurallyValid.
        ''' </summary>
        Friend ReadOnly Property Priority As Integer

        '''<summary>
        ''' Gets whether the gap is closed.
        '''</summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return Me.Status = DRAVOLIOControlProductionGapStatus.Closed
            End Get
        End Property

        '''<summary>
        ''' Gets whether the record has evidence to inspect.
        '''</summary>
        Friend ReadOnly Property HasClosureEvidence As Boolean
            Get
                ' This depends on the constructor's trimming: an evidence key of "   " is stored
                ' as empty and reports no evidence.
                Return Me.EvidenceKey.Length > 0
            End Get
        End Property

        '''<summary>
        ''' Gets whether the gap record is structurally complete.
        '''</summary>
        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                ' EvidenceKey is not part of this check, so a record can be valid with no
                ' evidence. A Category or Status equal to the enum's zero value fails, as does any
                ' text field that is empty after trimming.
                Return Me.ComponentId.Length > 0 AndAlso
                       Me.ComponentName.Length > 0 AndAlso
                       Me.GapId.Length > 0 AndAlso
                       Me.Category <> 0 AndAlso
                       Me.Status <> 0 AndAlso
                       Me.Title.Length > 0 AndAlso
                       Me.ClosureCondition.Length > 0 AndAlso
                       Me.Priority > 0
            End Get
        End Property

    End Class

End Namespace
