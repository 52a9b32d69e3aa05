Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace Layout

    ''' <summary>
    ''' Immutable numeric offset added to the size a DRAVOLIOSize intent resolves to, in logical
    ''' pixels before profile scaling.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSizeAdjustment

        Friend Shared ReadOnly None As New DRAVOLIOSizeAdjustment(0.0F, 0.0F)

        Friend ReadOnly Property WidthOffset As Single
        Friend ReadOnly Property HeightOffset As Single

        ''' <summary>
        ''' NaN and infinite offsets become 0; negative offsets are kept and shrink the size.
        ''' </summary>
        Friend Sub New(widthOffset As Single, heightOffset As Single)
            Me.WidthOffset = FiniteOrZero(widthOffset)
            Me.HeightOffset = FiniteOrZero(heightOffset)
        End Sub

        Friend ReadOnly Property IsNone As Boolean
            Get
                Return WidthOffset = 0.0F AndAlso HeightOffset = 0.0F
            End Get
        End Property

        Friend Function Add(widthOffset As Single, heightOffset As Single) As DRAVOLIOSizeAdjustment
            Return New DRAVOLIOSizeAdjustment(Me.WidthOffset + FiniteOrZero(widthOffset), Me.HeightOffset + FiniteOrZero(heightOffset))
        End Function

        Private Shared Function FiniteOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return value
        End Function

    End Class

End Namespace
