Option Strict On
Option Explicit On

Namespace Verification

    ''' <summary>
    ''' One fact row of the render-verification inventory: category, name, value and state.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationInventoryFact

        ''' <summary>
        ''' Holds one inventory fact row as four strings; each null argument is stored as an empty
        ''' string, so readers never see Nothing in Category, Name, Value or State. No value is
        ''' trimmed or checked.
        ''' </summary>
        Friend Sub New(category As String, name As String, value As String, state As String)
            Me.Category = If(category, String.Empty)
            Me.Name = If(name, String.Empty)
            Me.Value = If(value, String.Empty)
            Me.State = If(state, String.Empty)
        End Sub

        Friend ReadOnly Property Category As String
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Value As String
        Friend ReadOnly Property State As String

    End Class

End Namespace
