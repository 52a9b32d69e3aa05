' Describes one visual row of a paragraph layout: the slice of document text it shows (StartIndex
' and Length), its pixel bounds and baseline, its direction and its inline layout. Instances are
' immutable. The mapping helpers convert between document-wide text indices and indices local to
' the row's text, clamping into the row so callers can pass any index.
Imports SkiaSharp

Namespace TextInput
    Friend NotInheritable Class DRAVOLIOTextWrappedLine
        Friend Sub New(wrappedLineIndex As Integer,
                       logicalLineIndex As Integer,
                       startIndex As Integer,
                       length As Integer,
                       text As String,
                       bounds As SKRect,
                       baselineY As Single,
                       isRtl As Boolean,
                       inlineLayout As DRAVOLIOTextInlineLayout)
            ' Negative indices or a negative length throw ArgumentOutOfRangeException. A null text
            ' becomes empty, and a null inlineLayout is stored as is, which the layout's query
            ' methods check for.
            If wrappedLineIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(wrappedLineIndex))
            If logicalLineIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(logicalLineIndex))
            If startIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(startIndex))
            If length < 0 Then Throw New ArgumentOutOfRangeException(NameOf(length))

            _WrappedLineIndex = wrappedLineIndex
            _LogicalLineIndex = logicalLineIndex
            _StartIndex = startIndex
            _Length = length
            _Text = If(text, String.Empty)
            _Bounds = bounds
            _BaselineY = baselineY
            _IsRtl = isRtl
            _InlineLayout = inlineLayout
        End Sub

#Region "Properties"
        Friend ReadOnly Property WrappedLineIndex As Integer
            Get
                Return _WrappedLineIndex
            End Get
        End Property
        Private _WrappedLineIndex As Integer
        Friend ReadOnly Property LogicalLineIndex As Integer
            Get
                Return _LogicalLineIndex
            End Get
        End Property
        Private _LogicalLineIndex As Integer
        Friend ReadOnly Property StartIndex As Integer
            Get
                Return _StartIndex
            End Get
        End Property
        Private _StartIndex As Integer
        Friend ReadOnly Property Length As Integer
            Get
                Return _Length
            End Get
        End Property
        Private _Length As Integer
        Friend ReadOnly Property Text As String
            Get
                Return _Text
            End Get
        End Property
        Private _Text As String
        Friend ReadOnly Property Bounds As SKRect
            Get
                Return _Bounds
            End Get
        End Property
        Private _Bounds As SKRect
        Friend ReadOnly Property BaselineY As Single
            Get
                Return _BaselineY
            End Get
        End Property
        Private _BaselineY As Single
        Friend ReadOnly Property IsRtl As Boolean
            Get
                Return _IsRtl
            End Get
        End Property
        Private _IsRtl As Boolean
        Friend ReadOnly Property InlineLayout As DRAVOLIOTextInlineLayout
            Get
                Return _InlineLayout
            End Get
        End Property
        Private _InlineLayout As DRAVOLIOTextInlineLayout
#End Region

#Region "ComputedProperties"
        ''' <summary>
        ''' One past the row's last character; a caret at this index sits at the row's end.
        ''' </summary>
        Friend ReadOnly Property EndIndexExclusive As Integer
            Get
                Return StartIndex + Length
            End Get
        End Property
#End Region

#Region "Mapping Helpers"
        ''' <summary>
        ''' Inclusive at both ends, so the caret position after the row's last character counts as
        ''' inside. An index equal to one row's end and the next row's start therefore belongs to
        ''' both rows.
        ''' </summary>
        Friend Function ContainsTextIndex(index As Integer) As Boolean
            Return index >= Me.StartIndex AndAlso index <= Me.EndIndexExclusive
        End Function
        Friend Function ClampTextIndex(index As Integer) As Integer
            If index < Me.StartIndex Then Return Me.StartIndex
            If index > Me.EndIndexExclusive Then Return Me.EndIndexExclusive
            Return index
        End Function
        ''' <summary>
        ''' Example: with StartIndex 40 and Length 10, index 55 clamps to 50 and gives local 10, and
        ''' index 12 clamps to 40 and gives 0.
        ''' </summary>
        Friend Function ToLocalIndex(textIndex As Integer) As Integer
            Return ClampTextIndex(textIndex) - Me.StartIndex
        End Function
        ''' <summary>
        ''' The local index is clamped to [0, Length] before StartIndex is added. With StartIndex 40
        ''' and Length 10, -3 maps to 40 and 14 maps to 50.
        ''' </summary>
        Friend Function ToGlobalIndex(localIndex As Integer) As Integer
            If localIndex < 0 Then localIndex = 0
            If localIndex > Me.Length Then localIndex = Me.Length
            Return Me.StartIndex + localIndex
        End Function
#End Region
    End Class
End Namespace
