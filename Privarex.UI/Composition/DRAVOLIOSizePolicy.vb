Imports System.ComponentModel

Namespace Composition

    ''' <summary>
    ''' Immutable sizing rule of a layout item along one axis: Auto (measured size), Fill (share
    ''' of the remaining space by weight), Fixed (one length) or Range (measured size clamped to
    ''' Min..Max). Values are stored as given; HasInvalidValues reports bad ones.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSizePolicy

        Private Shared ReadOnly _auto As New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Auto, 0.0F, 0.0F, Single.PositiveInfinity, 1.0F)

        Private Sub New(kind As DRAVOLIOSizePolicyKind, value As Single, min As Single, max As Single, weight As Single)
            Me.Kind = kind
            Me.Value = value
            Me.Min = min
            Me.Max = max
            Me.Weight = weight
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOSizePolicyKind
        Friend ReadOnly Property Value As Single
        Friend ReadOnly Property Min As Single
        Friend ReadOnly Property Max As Single
        Friend ReadOnly Property Weight As Single

        Friend Shared Function Auto() As DRAVOLIOSizePolicy
            Return _auto
        End Function

        Friend Shared Function Fill(Optional weight As Single = 1.0F) As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Fill, 0.0F, 0.0F, Single.PositiveInfinity, weight)
        End Function

        Friend Shared Function Fixed(value As Single) As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Fixed, value, value, value, 1.0F)
        End Function

        Friend Shared Function Range(min As Single, max As Single) As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Range, 0.0F, min, max, 1.0F)
        End Function

        ''' <summary>
        ''' True when a value the kind reads is NaN, negative or (except an unbounded Max)
        ''' infinite, or when a Range has Min above Max, or a Fill weight is not positive.
        ''' </summary>
        Friend ReadOnly Property HasInvalidValues As Boolean
            Get
                Select Case Kind
                    Case DRAVOLIOSizePolicyKind.Fixed
                        Return IsInvalidLength(Value)
                    Case DRAVOLIOSizePolicyKind.Range
                        Return IsInvalidLength(Min) OrElse Single.IsNaN(Max) OrElse Max < 0.0F OrElse Min > Max
                    Case DRAVOLIOSizePolicyKind.Fill
                        Return Single.IsNaN(Weight) OrElse Single.IsInfinity(Weight) OrElse Weight <= 0.0F
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' The fill weight, or 1 when it is not a finite positive number.
        ''' </summary>
        Friend Function SafeWeight() As Single
            If Single.IsNaN(Weight) OrElse Single.IsInfinity(Weight) OrElse Weight <= 0.0F Then Return 1.0F
            Return Weight
        End Function

        ''' <summary>
        ''' The preferred length this policy gives a measured length, before the available space
        ''' is known: Fixed gives its value, Range clamps the measured length, the others keep it.
        ''' </summary>
        Friend Function ResolvePreferred(measured As Single) As Single
            Select Case Kind
                Case DRAVOLIOSizePolicyKind.Fixed
                    Return SanitizeNonNegative(Value)
                Case DRAVOLIOSizePolicyKind.Range
                    Return Clamp(measured, Min, Max)
                Case Else
                    Return SanitizeNonNegative(measured)
            End Select
        End Function

        ''' <summary>
        ''' NaN, infinite and negative values become 0.
        ''' </summary>
        Friend Shared Function SanitizeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' Clamps a sanitized value into min..max. A bad min counts as 0, a NaN or negative max as
        ''' unbounded, and a max below min as min.
        ''' </summary>
        Friend Shared Function Clamp(value As Single, min As Single, max As Single) As Single
            Dim safeMin As Single = SanitizeNonNegative(min)
            Dim safeMax As Single = If(Single.IsNaN(max) OrElse max < 0.0F, Single.PositiveInfinity, max)
            If safeMax < safeMin Then safeMax = safeMin
            Return Math.Min(Math.Max(SanitizeNonNegative(value), safeMin), safeMax)
        End Function

        Private Shared Function IsInvalidLength(value As Single) As Boolean
            Return Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F
        End Function

    End Class

End Namespace
