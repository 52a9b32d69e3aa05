' Checks each of the eight listed product control types against the component relation graph from
' DRAVOLIOComponentGraphBuilder. A type must have at least one incoming or outgoing relation, and
' must not be the source or target of any relation in MissingEndpointRelations. Passes builds the
' graph once and returns False at the first failing type. The Friend HasCoverageFor builds a new
' graph on every call. Exceptions during building or checking are handed to
' DRAVOLIOExceptionSilencer and lead to False.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Quality

    Friend NotInheritable Class DRAVOLIOProductControlRelationCoverageGate

        ''' <summary>
        ''' The private constructor prevents instances; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean

            Try

                Dim graph As DRAVOLIOComponentGraph = DRAVOLIOComponentGraphBuilder.Build()

                ' A graph of Nothing fails the whole gate.
                If graph Is Nothing Then
                    Return False
                End If

                For Each componentType As Type In ProductControlTypes()

                    ' Coverage is checked before broken endpoints; either failure ends the loop.
                    If Not HasCoverageFor(componentType, graph) Then
                        Return False
                    End If

                    If HasBrokenProductEndpoint(componentType, graph) Then
                        Return False
                    End If

                Next

                Return True

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIOProductControlRelationCoverageGate",
                    "Passes")

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Accepts any type, not only the listed ones. Checking several types this way rebuilds the
        ''' graph each time.
        ''' </summary>
        Friend Shared Function HasCoverageFor(componentType As Type) As Boolean

            Try

                Return HasCoverageFor(componentType, DRAVOLIOComponentGraphBuilder.Build())

            Catch ex As Exception

                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIOProductControlRelationCoverageGate.HasCoverageFor",
                    "HasCoverageFor")

                Return False

            End Try

        End Function

        Private Shared Function HasCoverageFor(
            componentType As Type,
            graph As DRAVOLIOComponentGraph) As Boolean

            ' A missing type or graph counts as not covered.
            If componentType Is Nothing OrElse graph Is Nothing Then
                Return False
            End If

            Dim outgoing As IReadOnlyList(Of DRAVOLIOComponentRelationDeclaration) =
                graph.GetOutgoing(componentType)

            ' Outgoing relations are checked first, and incoming ones are queried only when there
            ' are none. Example: 0 outgoing and 2 incoming gives True.
            If outgoing IsNot Nothing AndAlso outgoing.Count > 0 Then
                Return True
            End If

            Dim incoming As IReadOnlyList(Of DRAVOLIOComponentRelationDeclaration) =
                graph.GetIncoming(componentType)

            Return incoming IsNot Nothing AndAlso incoming.Count > 0

        End Function

        Private Shared Function HasBrokenProductEndpoint(
            componentType As Type,
            graph As DRAVOLIOComponentGraph) As Boolean

            ' Here missing inputs count as broken (True), so the gate fails in both helpers' null
            ' cases.
            If componentType Is Nothing OrElse graph Is Nothing Then
                Return True
            End If

            For Each relation As DRAVOLIOComponentRelationDeclaration In graph.MissingEndpointRelations

                If relation Is Nothing Then
                    Continue For
                End If

                ' Type objects are compared by reference, and a relation touching the type at
                ' either end fails it. Null entries are skipped.
                If relation.SourceType Is componentType _
                   OrElse relation.TargetType Is componentType Then

                    Return True
                End If

            Next

            Return False

        End Function

        Private Shared Function ProductControlTypes() As IEnumerable(Of Type)

            ' A new array is returned on each call, and adding a type here adds it to the Passes
            ' check.
            Return New Type() {
                GetType(DRAVOLIOTreeGrid),
                GetType(DRAVOLIOPivotTable),
                GetType(DRAVOLIOKanbanBoard),
                GetType(DRAVOLIOAgendaView),
                GetType(DRAVOLIODashboardGrid),
                GetType(DRAVOLIOMasterDetailView),
                GetType(DRAVOLIOAppLayout),
                GetType(DRAVOLIOSplitView)
            }

        End Function

    End Class

End Namespace
