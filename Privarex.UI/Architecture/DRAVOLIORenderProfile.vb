' Wraps a non-null render layer set and answers layer membership questions for one component's
' render profile.
Option Strict On
Option Explicit On

Namespace Architecture

    Friend NotInheritable Class DRAVOLIORenderProfile

        Friend ReadOnly Property Layers As DRAVOLIORenderLayerSet

        Friend Sub New(layers As DRAVOLIORenderLayerSet)
            If layers Is Nothing Then
                Throw New ArgumentNullException(NameOf(layers))
            End If

            ' Keeps the given set itself rather than a copy, so later Add calls on that set change
            ' what HasLayer reports.
            Me.Layers = layers
        End Sub

        Friend Function HasLayer(layer As DRAVOLIORenderLayer) As Boolean
            Return Layers.Contains(layer)
        End Function

        Public Overrides Function ToString() As String
            Return Layers.ToString()
        End Function

    End Class

End Namespace
