Option Explicit On
Option Strict On

Namespace Layout

    ''' <summary>
    ''' One source-contract row: the area, the status it earned and who owns it. Nothing strings
    ''' become empty.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutSourceContractAuditItem

        Friend Sub New(name As String, surface As DRAVOLIOSizeLayoutSourceContractSurface, status As DRAVOLIOSizeLayoutSourceContractStatus, owner As String, guard As String)
            Me.Name = If(name, String.Empty)
            Me.Surface = surface
            Me.Status = status
            Me.Owner = If(owner, String.Empty)
            Me.Guard = If(guard, String.Empty)
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Surface As DRAVOLIOSizeLayoutSourceContractSurface
        Friend ReadOnly Property Status As DRAVOLIOSizeLayoutSourceContractStatus
        Friend ReadOnly Property Owner As String
        Friend ReadOnly Property Guard As String

    End Class

End Namespace
