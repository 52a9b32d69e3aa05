Option Strict On
Option Explicit On

Namespace Components
    ''' <summary>
    ''' One named scenario a component's readiness manifest vouches for.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentReadinessFixture
        Friend Sub New(name As String, description As String)
            Me.Name = If(name, String.Empty)
            Me.Description = If(description, String.Empty)
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Description As String
    End Class
End Namespace
