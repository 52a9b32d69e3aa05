' Holds one record of whether a control-based system flow closes through a single owner gateway,
' and grades that record into a closure status. The constructor null-guards and trims every text
' input once, so the read-only properties and the Status check can test string lengths without
' null checks. No field is written after construction. Status runs its checks in a fixed order and
' returns the first failure it finds. IsClosed is derived from Status.
Option Strict On
Option Explicit On

Namespace Foundation

    ''' <summary>
    ''' Control-based system flow kapanışının tek owner-system girişi ile bağlandığını kanıtlayan kayıt.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOControlSystemFlowClosureEntry

        Private _SystemName As String
        Private _OwnerGateway As String
        Private _PrimaryElement As String
        Private _SecondaryElement As String
        Private _RoutesThroughOwnerSystem As Boolean
        Private _HasTwoOrMoreConsumerElements As Boolean
        Private _HasNoParallelPath As Boolean
        Private _Evidence As String

        Friend Sub New(systemName As String,
                       ownerGateway As String,
                       primaryElement As String,
                       secondaryElement As String,
                       routesThroughOwnerSystem As Boolean,
                       hasTwoOrMoreConsumerElements As Boolean,
                       hasNoParallelPath As Boolean,
                       evidence As String)

            ' Normalizing here makes whitespace-only input count as missing. For example, "  " is
            ' stored as an empty string and later fails the Length = 0 checks in Status.
            _SystemName = Normalize(systemName)
            _OwnerGateway = Normalize(ownerGateway)
            _PrimaryElement = Normalize(primaryElement)
            _SecondaryElement = Normalize(secondaryElement)
            _RoutesThroughOwnerSystem = routesThroughOwnerSystem
            _HasTwoOrMoreConsumerElements = hasTwoOrMoreConsumerElements
            _HasNoParallelPath = hasNoParallelPath
            _Evidence = Normalize(evidence)
        End Sub

        Friend ReadOnly Property SystemName As String
            Get
                Return _SystemName
            End Get
        End Property

        Friend ReadOnly Property OwnerGateway As String
            Get
                Return _OwnerGateway
            End Get
        End Property

        Friend ReadOnly Property PrimaryElement As String
            Get
                Return _PrimaryElement
            End Get
        End Property

        Friend ReadOnly Property SecondaryElement As String
            Get
                Return _SecondaryElement
            End Get
        End Property

        Friend ReadOnly Property RoutesThroughOwnerSystem As Boolean
            Get
                Return _RoutesThroughOwnerSystem
            End Get
        End Property

        Friend ReadOnly Property HasTwoOrMoreConsumerElements As Boolean
            Get
                Return _HasTwoOrMoreConsumerElements
            End Get
        End Property

        Friend ReadOnly Property HasNoParallelPath As Boolean
            Get
                Return _HasNoParallelPath
            End Get
        End Property

        Friend ReadOnly Property Evidence As String
            Get
                Return _Evidence
            End Get
        End Property

        ''' <summary>
        ''' Status is recomputed on every read from the stored values. Because each check returns
        ''' early, a record with RoutesThroughOwnerSystem False and an empty Evidence reports
        ''' MissingOwnerGateway, not IncompleteEvidence.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOControlSystemFlowClosureStatus
            Get
                If Not RoutesThroughOwnerSystem OrElse OwnerGateway.Length = 0 Then
                    Return DRAVOLIOControlSystemFlowClosureStatus.MissingOwnerGateway
                End If

                ' The flag and both element names must all be present.
                ' HasTwoOrMoreConsumerElements True with an empty SecondaryElement still yields
                ' MissingConsumerFlow.
                If Not HasTwoOrMoreConsumerElements OrElse PrimaryElement.Length = 0 OrElse SecondaryElement.Length = 0 Then
                    Return DRAVOLIOControlSystemFlowClosureStatus.MissingConsumerFlow
                End If

                If Not HasNoParallelPath Then
                    Return DRAVOLIOControlSystemFlowClosureStatus.ParallelPathDetected
                End If

                ' Evidence is checked last, so it only decides the result once the routing,
                ' consumer and parallel-path checks have all passed.
                If Evidence.Length = 0 Then
                    Return DRAVOLIOControlSystemFlowClosureStatus.IncompleteEvidence
                End If

                Return DRAVOLIOControlSystemFlowClosureStatus.Closed
            End Get
        End Property

        ''' <summary>
        ''' True exactly when Status reaches the final Closed branch, so it is False for each of the
        ''' four failure statuses.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return Status = DRAVOLIOControlSystemFlowClosureStatus.Closed
            End Get
        End Property

        ''' <summary>
        ''' Maps Nothing to an empty string and strips surrounding whitespace, so every stored
        ''' string is non-null and Length can be read directly.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
