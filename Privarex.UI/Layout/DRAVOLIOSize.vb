Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Consumer size intent of a control: one of the semantic kinds, with an optional numeric
    ''' adjustment. Controls turn it into logical sizes through DRAVOLIOSizeResolver.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSize

        Private Shared ReadOnly _default As New DRAVOLIOSize(DRAVOLIOSizeIntentKind.Default, DRAVOLIOSizeAdjustment.None)
        Private Shared ReadOnly _compact As New DRAVOLIOSize(DRAVOLIOSizeIntentKind.Compact, DRAVOLIOSizeAdjustment.None)
        Private Shared ReadOnly _large As New DRAVOLIOSize(DRAVOLIOSizeIntentKind.Large, DRAVOLIOSizeAdjustment.None)
        Private Shared ReadOnly _fillWidth As New DRAVOLIOSize(DRAVOLIOSizeIntentKind.FillWidth, DRAVOLIOSizeAdjustment.None)
        Private Shared ReadOnly _hugContent As New DRAVOLIOSize(DRAVOLIOSizeIntentKind.HugContent, DRAVOLIOSizeAdjustment.None)

        ''' <summary>
        ''' Generic size the intrinsic fallback registry reports for a control that gives no size
        ''' facts of its own.
        ''' </summary>
        Friend Shared ReadOnly FallbackIntrinsicSize As New SKSize(120.0F, 32.0F)

        Private ReadOnly _kind As DRAVOLIOSizeIntentKind
        Private ReadOnly _adjustment As DRAVOLIOSizeAdjustment

        Private Sub New(kind As DRAVOLIOSizeIntentKind, adjustment As DRAVOLIOSizeAdjustment)
            _kind = kind
            _adjustment = If(adjustment, DRAVOLIOSizeAdjustment.None)
        End Sub

        Public Shared ReadOnly Property [Default] As DRAVOLIOSize
            Get
                Return _default
            End Get
        End Property

        Public Shared ReadOnly Property Compact As DRAVOLIOSize
            Get
                Return _compact
            End Get
        End Property

        Public Shared ReadOnly Property Large As DRAVOLIOSize
            Get
                Return _large
            End Get
        End Property

        ''' <summary>
        ''' Takes the whole width its parent offers.
        ''' </summary>
        Public Shared ReadOnly Property FillWidth As DRAVOLIOSize
            Get
                Return _fillWidth
            End Get
        End Property

        ''' <summary>
        ''' Keeps the measured content size and never grows.
        ''' </summary>
        Public Shared ReadOnly Property HugContent As DRAVOLIOSize
            Get
                Return _hugContent
            End Get
        End Property

        Public ReadOnly Property Kind As DRAVOLIOSizeIntentKind
            Get
                Return _kind
            End Get
        End Property

        Friend ReadOnly Property Adjustment As DRAVOLIOSizeAdjustment
            Get
                Return _adjustment
            End Get
        End Property

        ''' <summary>
        ''' Nothing becomes Default, and a kind outside the declared members becomes Default with
        ''' the same adjustment.
        ''' </summary>
        Friend Shared Function Normalize(intent As DRAVOLIOSize) As DRAVOLIOSize
            If intent Is Nothing Then Return _default
            If Not [Enum].IsDefined(GetType(DRAVOLIOSizeIntentKind), intent.Kind) Then
                Return New DRAVOLIOSize(DRAVOLIOSizeIntentKind.Default, intent.Adjustment)
            End If
            Return intent
        End Function

        ''' <summary>
        ''' The same intent with its height changed by delta logical pixels; offsets add up.
        ''' </summary>
        Friend Function OffsetHeight(delta As Single) As DRAVOLIOSize
            Return New DRAVOLIOSize(_kind, _adjustment.Add(0.0F, delta))
        End Function

        Public Overrides Function ToString() As String
            If _adjustment.IsNone Then Return _kind.ToString()
            Return _kind.ToString() & "(" & _adjustment.WidthOffset.ToString(Globalization.CultureInfo.InvariantCulture) & "," & _adjustment.HeightOffset.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        End Function

    End Class

End Namespace
