' Immutable record of one change to a bound item source: the change kind, the positions involved,
' an item count, a stable key and a free-text reason. All inputs are normalized once in the
' constructor, so readers never see a negative count or a null key or reason.
Namespace DataBinding
    Friend NotInheritable Class DRAVOLIODataSourceChangeRecord
        Private ReadOnly _Kind As DRAVOLIODataSourceChangeKind
        Private ReadOnly _Index As Integer
        Private ReadOnly _OldIndex As Integer
        Private ReadOnly _Count As Integer
        Private ReadOnly _StableKey As String
        Private ReadOnly _Reason As String

        ''' <summary>
        ''' Unspecified positions default to -1 and the count to 0. A negative count is clamped, so
        ''' count -3 becomes 0. A null key or reason becomes an empty string and padding is trimmed,
        ''' so " row7 " becomes "row7".
        ''' </summary>
        Friend Sub New(kind As DRAVOLIODataSourceChangeKind,
                       Optional index As Integer = -1,
                       Optional oldIndex As Integer = -1,
                       Optional count As Integer = 0,
                       Optional stableKey As String = "",
                       Optional reason As String = "")
            _Kind = kind
            _Index = index
            _OldIndex = oldIndex
            _Count = Math.Max(0, count)
            _StableKey = If(stableKey, String.Empty).Trim()
            _Reason = If(reason, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIODataSourceChangeKind
            Get
                Return _Kind
            End Get
        End Property

        Friend ReadOnly Property Index As Integer
            Get
                Return _Index
            End Get
        End Property

        Friend ReadOnly Property OldIndex As Integer
            Get
                Return _OldIndex
            End Get
        End Property

        Friend ReadOnly Property Count As Integer
            Get
                Return _Count
            End Get
        End Property

        Friend ReadOnly Property StableKey As String
            Get
                Return _StableKey
            End Get
        End Property

        Friend ReadOnly Property Reason As String
            Get
                Return _Reason
            End Get
        End Property

        ''' <summary>
        ''' True only for Reset, Add, Remove, Replace and Move; any other value of the kind enum
        ''' gives False.
        ''' </summary>
        Friend ReadOnly Property IsStructuralChange As Boolean
            Get
                Return Kind = DRAVOLIODataSourceChangeKind.Reset OrElse
                       Kind = DRAVOLIODataSourceChangeKind.Add OrElse
                       Kind = DRAVOLIODataSourceChangeKind.Remove OrElse
                       Kind = DRAVOLIODataSourceChangeKind.Replace OrElse
                       Kind = DRAVOLIODataSourceChangeKind.Move
            End Get
        End Property

        ''' <summary>
        ''' Builds a Reset record that carries only the trimmed reason, with index and old index at
        ''' -1 and count 0.
        ''' </summary>
        Friend Shared Function Reset(Optional reason As String = "") As DRAVOLIODataSourceChangeRecord
            Return New DRAVOLIODataSourceChangeRecord(DRAVOLIODataSourceChangeKind.Reset, reason:=reason)
        End Function
    End Class
End Namespace
