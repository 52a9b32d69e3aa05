Namespace Scroll
''' <summary>
''' Architectural component for the scroll bar; resolves its contract once.
''' </summary>
Friend NotInheritable Class DRAVOLIOScrollBarContract
    Implements Privarex.UI.Architecture.IMASArchitecturalComponent

    ''' <summary>
    ''' Resolved once, when the type is first used.
    ''' </summary>
    Private Shared ReadOnly _contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract =
        Privarex.UI.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOScrollBarContract))

    ''' <summary>
    ''' Never instantiated. The type itself is the key passed to ResolveContractOrThrow.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
End Namespace
