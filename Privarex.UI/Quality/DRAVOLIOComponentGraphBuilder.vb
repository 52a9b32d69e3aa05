Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture

Namespace Quality

    ''' <summary>
    ''' Builds the component graph from the component registry: its descriptors' types and its
    ''' declared relations.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentGraphBuilder

        Private Sub New()
        End Sub

        Friend Shared Function Build() As DRAVOLIOComponentGraph
            Dim types As New List(Of Type)()
            For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                If descriptor IsNot Nothing AndAlso descriptor.ComponentType IsNot Nothing Then types.Add(descriptor.ComponentType)
            Next
            Return New DRAVOLIOComponentGraph(types, DRAVOLIOComponentRegistry.Relations)
        End Function

    End Class

End Namespace
