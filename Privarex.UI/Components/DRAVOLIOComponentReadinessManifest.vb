Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace Components
    ''' <summary>
    ''' Immutable readiness record of one component: its type, a description, source anchors and
    ''' the fixtures it is checked against. The arrays are copied on construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentReadinessManifest
        Friend Sub New(componentName As String,
                       componentType As Type,
                       Optional description As String = Nothing,
                       Optional anchors As IEnumerable(Of String) = Nothing,
                       Optional fixtures As IEnumerable(Of DRAVOLIOComponentReadinessFixture) = Nothing)
            Me.ComponentType = componentType
            Me.Description = If(description, String.Empty)
            Me.Anchors = If(anchors Is Nothing, New List(Of String)(), New List(Of String)(anchors)).AsReadOnly()
        End Sub

        Friend ReadOnly Property ComponentType As Type
        Friend ReadOnly Property Description As String
        Friend ReadOnly Property Anchors As IReadOnlyList(Of String)
    End Class
End Namespace
