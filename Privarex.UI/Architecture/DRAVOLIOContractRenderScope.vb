Namespace Architecture

    ''' <summary>
    ''' A renderer's checked hold on a contract: created once the contract carries the declared
    ''' layers, it lets each draw call require the layers it is about to paint.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOContractRenderScope

        Friend Sub New(rendererName As String, contract As DRAVOLIOResolvedComponentContract, declaredLayers() As DRAVOLIORenderLayer)
            Me.RendererName = rendererName
            Me.Contract = contract
        End Sub

        Friend ReadOnly Property RendererName As String
        Friend ReadOnly Property Contract As DRAVOLIOResolvedComponentContract

        ''' <summary>
        ''' Throws unless the contract carries at least one of the accepted layers.
        ''' </summary>
        Friend Sub RequireAnyLayer(ParamArray acceptedLayers() As DRAVOLIORenderLayer)
            DRAVOLIORendererContractGuard.RequireAnyLayer(RendererName, Contract, acceptedLayers)
        End Sub

    End Class

End Namespace
