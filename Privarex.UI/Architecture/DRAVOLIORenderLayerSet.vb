' Collects the distinct render layers of one render profile and formats them for the profile
' report. A render profile wraps one of these sets for its membership checks.
Option Strict On
Option Explicit On

Namespace Architecture

    Friend NotInheritable Class DRAVOLIORenderLayerSet

        ''' <summary>
        ''' Being a HashSet, a layer added twice is kept once. Enumeration order, which ToArray and
        ''' ToString follow, is not guaranteed to match insertion order.
        ''' </summary>
        Private ReadOnly _layers As New HashSet(Of DRAVOLIORenderLayer)

        Friend Sub New()
        End Sub

        Friend Sub Add(layer As DRAVOLIORenderLayer)
            _layers.Add(layer)
        End Sub

        Friend Function Contains(layer As DRAVOLIORenderLayer) As Boolean
            Return _layers.Contains(layer)
        End Function

        Friend Function ToArray() As DRAVOLIORenderLayer()
            Return _layers.ToArray()
        End Function

        Friend ReadOnly Property Count As Integer
            Get
                Return _layers.Count
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' An empty set prints a placeholder instead of an empty string.
            If _layers.Count = 0 Then
                Return "<none>"
            End If

            Return String.Join(", ", _layers)
        End Function

    End Class

End Namespace
