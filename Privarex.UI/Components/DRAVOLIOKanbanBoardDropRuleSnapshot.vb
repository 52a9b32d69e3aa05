' Holds the fixed result of checking one card drop: the card, the source and target columns, the
' requested index and the resolved index, plus flags for legality, no-op and detaching the source,
' and an optional rejection message. The constructor sets every value and the properties only read
' them. HasRejectedDropFeedback combines legality with the message.
Namespace Components
    Friend NotInheritable Class DRAVOLIOKanbanBoardDropRuleSnapshot
        Private _CardKey As String
        Private _SourceColumnKey As String
        Private _TargetColumnKey As String
        Private _RequestedTargetCardIndex As Integer
        Private _ResolvedTargetCardIndex As Integer
        Private _IsLegalTarget As Boolean
        Private _IsNoOp As Boolean
        Private _WouldDetachSource As Boolean
        Private _RejectReason As String

        Friend Sub New(cardKey As String,
                       sourceColumnKey As String,
                       targetColumnKey As String,
                       requestedTargetCardIndex As Integer,
                       resolvedTargetCardIndex As Integer,
                       isLegalTarget As Boolean,
                       isNoOp As Boolean,
                       wouldDetachSource As Boolean,
                       rejectReason As String)
            _CardKey = If(cardKey, String.Empty).Trim()
            _SourceColumnKey = If(sourceColumnKey, String.Empty).Trim()
            _TargetColumnKey = If(targetColumnKey, String.Empty).Trim()
            ' The requested index is kept as passed, negatives included. The resolved index is
            ' floored at 0, so a resolved -3 is stored as 0.
            _RequestedTargetCardIndex = requestedTargetCardIndex
            _ResolvedTargetCardIndex = Math.Max(0, resolvedTargetCardIndex)
            _IsLegalTarget = isLegalTarget
            _IsNoOp = isNoOp
            _WouldDetachSource = wouldDetachSource
            _RejectReason = If(rejectReason, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property CardKey As String
            Get
                Return _CardKey
            End Get
        End Property

        Friend ReadOnly Property SourceColumnKey As String
            Get
                Return _SourceColumnKey
            End Get
        End Property

        Friend ReadOnly Property TargetColumnKey As String
            Get
                Return _TargetColumnKey
            End Get
        End Property

        Friend ReadOnly Property RequestedTargetCardIndex As Integer
            Get
                Return _RequestedTargetCardIndex
            End Get
        End Property

        Friend ReadOnly Property ResolvedTargetCardIndex As Integer
            Get
                Return _ResolvedTargetCardIndex
            End Get
        End Property

        Friend ReadOnly Property IsLegalTarget As Boolean
            Get
                Return _IsLegalTarget
            End Get
        End Property

        Friend ReadOnly Property IsNoOp As Boolean
            Get
                Return _IsNoOp
            End Get
        End Property

        Friend ReadOnly Property WouldDetachSource As Boolean
            Get
                Return _WouldDetachSource
            End Get
        End Property

        Friend ReadOnly Property RejectReason As String
            Get
                Return _RejectReason
            End Get
        End Property

        ''' <summary>
        ''' True when the target is illegal or any reason text is present, so a legal target that
        ''' still carries a reason also reports rejection. Blank reasons were trimmed to empty and
        ''' do not count.
        ''' </summary>
        Friend ReadOnly Property HasRejectedDropFeedback As Boolean
            Get
                Return Not IsLegalTarget OrElse RejectReason.Length > 0
            End Get
        End Property
    End Class
End Namespace
