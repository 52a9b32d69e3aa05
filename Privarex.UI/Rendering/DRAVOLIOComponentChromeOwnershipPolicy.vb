' Classifies component chrome roles: Fill, Border, InnerStroke and LabelPlate count as component
' chrome, and exactly those roles are reported as needing a resolved component contract.
Imports Privarex.UI.Architecture

Namespace Rendering
    Friend NotInheritable Class DRAVOLIOComponentChromeOwnershipPolicy
        Private Sub New()
        End Sub

        Friend Shared Function IsComponentChromeRole(role As DRAVOLIOComponentChromeRole) As Boolean
            Return role = DRAVOLIOComponentChromeRole.Fill OrElse
                   role = DRAVOLIOComponentChromeRole.Border OrElse
                   role = DRAVOLIOComponentChromeRole.InnerStroke OrElse
                   role = DRAVOLIOComponentChromeRole.LabelPlate
        End Function

        ''' <summary>
        ''' Delegates to IsComponentChromeRole, so any role added there will also require a
        ''' contract.
        ''' </summary>
        Friend Shared Function RequiresComponentContract(role As DRAVOLIOComponentChromeRole) As Boolean
            Return IsComponentChromeRole(role)
        End Function
    End Class
End Namespace
