Option Strict On
Option Explicit On

Namespace Verification

    ''' <summary>
    ''' One summary line of the render-verification inventory: an area, its one-line value, the
    ''' boundary (source) it was read from and its state.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationInventoryMetric

        Friend Sub New(name As String, value As String, boundary As String, state As String)
            Me.Name = If(name, String.Empty)
            Me.Value = If(value, String.Empty)
            Me.Boundary = If(boundary, String.Empty)
            Me.State = If(state, String.Empty)
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Value As String
        Friend ReadOnly Property Boundary As String
        Friend ReadOnly Property State As String

    End Class

End Namespace
