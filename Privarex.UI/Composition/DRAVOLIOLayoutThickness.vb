' Holds four edge widths for layout math without validating them on construction. Horizontal and
' Vertical sum opposite edges through SafeValue, so NaN, infinite or negative edges count as zero,
' while HasInvalidValues lets callers detect such edges. The shared factories build common shapes:
' zero on all sides, one value on all sides, or one value per axis.
Imports System.ComponentModel

Namespace Composition
''' <summary>
''' Internal immutable thickness value used by the layout math.
''' </summary>
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOLayoutThickness

    Friend Sub New(ByVal left As Single,
                   ByVal top As Single,
                   ByVal right As Single,
                   ByVal bottom As Single)

        ' Values are stored as given, invalid ones included; only the derived sums neutralize
        ' them.
        Me.Left = left
        Me.Top = top
        Me.Right = right
        Me.Bottom = bottom

    End Sub

    Friend ReadOnly Property Left As Single
    Friend ReadOnly Property Top As Single
    Friend ReadOnly Property Right As Single
    Friend ReadOnly Property Bottom As Single

    Friend ReadOnly Property Horizontal As Single
        Get
            ' Example: Left = NaN and Right = 8 give 8, and Left = -4 with Right = 8 also gives 8.
            Return SafeValue(Left) + SafeValue(Right)
        End Get
    End Property

    Friend ReadOnly Property Vertical As Single
        Get
            Return SafeValue(Top) + SafeValue(Bottom)
        End Get
    End Property

    Friend ReadOnly Property HasInvalidValues As Boolean
        Get
            Return IsInvalid(Left) OrElse
                   IsInvalid(Top) OrElse
                   IsInvalid(Right) OrElse
                   IsInvalid(Bottom)
        End Get
    End Property

    Friend Shared Function SafeValue(ByVal value As Single) As Single

        If IsInvalid(value) Then
            Return 0.0F
        End If

        Return value

    End Function

    ''' <summary>
    ''' Zero is valid; any negative value, however small, is invalid.
    ''' </summary>
    Friend Shared Function IsInvalid(ByVal value As Single) As Boolean

        Return Single.IsNaN(value) OrElse
               Single.IsInfinity(value) OrElse
               value < 0.0F

    End Function

    Friend Shared Function None() As DRAVOLIOLayoutThickness

        Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, 0.0F)

    End Function

    Friend Shared Function All(ByVal value As Single) As DRAVOLIOLayoutThickness

        Return New DRAVOLIOLayoutThickness(value, value, value, value)

    End Function

    Friend Shared Function Symmetric(ByVal horizontal As Single,
                                     ByVal vertical As Single) As DRAVOLIOLayoutThickness

        Return New DRAVOLIOLayoutThickness(horizontal, vertical, horizontal, vertical)

    End Function

End Structure
End Namespace
