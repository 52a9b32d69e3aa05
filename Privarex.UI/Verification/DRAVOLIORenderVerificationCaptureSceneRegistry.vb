Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Verification

    ''' <summary>
    ''' Maps a scenario component key (compared ignoring case) to the builder of its capture scene.
    ''' Keys keep registration order.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationCaptureSceneRegistry

        Private ReadOnly _builders As New Dictionary(Of String, Action(Of DRAVOLIORenderVerificationCaptureContext, DRAVOLIORenderVerificationScenario))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _keys As New List(Of String)()

        ''' <summary>A blank key, a missing builder or a key registered twice throws.</summary>
        Friend Sub Register(componentKey As String, builder As Action(Of DRAVOLIORenderVerificationCaptureContext, DRAVOLIORenderVerificationScenario))
            Dim key As String = If(componentKey, String.Empty).Trim()
            If key.Length = 0 Then Throw New ArgumentException("A capture scene needs a component key.", NameOf(componentKey))
            If builder Is Nothing Then Throw New ArgumentNullException(NameOf(builder))
            If _builders.ContainsKey(key) Then Throw New InvalidOperationException("A capture scene is already registered for component key: " & key)
            _builders.Add(key, builder)
            _keys.Add(key)
        End Sub

        Friend Function Contains(componentKey As String) As Boolean
            Return _builders.ContainsKey(If(componentKey, String.Empty).Trim())
        End Function

        Friend ReadOnly Property Count As Integer
            Get
                Return _keys.Count
            End Get
        End Property

        Friend ReadOnly Property Keys As IReadOnlyList(Of String)
            Get
                Return New ReadOnlyCollection(Of String)(_keys.ToArray())
            End Get
        End Property

        ''' <summary>
        ''' Builds the scene for the key. An unregistered key throws, so a scenario never captures
        ''' as an empty page.
        ''' </summary>
        Friend Sub Build(componentKey As String, context As DRAVOLIORenderVerificationCaptureContext, scenario As DRAVOLIORenderVerificationScenario)
            Dim builder As Action(Of DRAVOLIORenderVerificationCaptureContext, DRAVOLIORenderVerificationScenario) = Nothing
            If Not _builders.TryGetValue(If(componentKey, String.Empty).Trim(), builder) Then
                Throw New KeyNotFoundException("No capture scene is registered for component key: " & componentKey)
            End If
            builder(context, scenario)
        End Sub

    End Class

End Namespace
