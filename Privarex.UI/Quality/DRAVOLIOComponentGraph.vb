Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports Privarex.UI.Architecture

Namespace Quality

    ''' <summary>
    ''' The declared relations between component types, indexed by source and target. A relation
    ''' whose target, or (unless external) source, is not a registered component, or that lacks
    ''' an endpoint, has a missing endpoint; the graph is complete without such relations.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentGraph

        ''' <summary>
        ''' Shared empty result for unknown or Nothing keys, so lookups never return Nothing.
        ''' </summary>
        Private Shared ReadOnly NoRelations As IReadOnlyList(Of DRAVOLIOComponentRelationDeclaration) = Array.Empty(Of DRAVOLIOComponentRelationDeclaration)()
        ''' <summary>
        ''' Keyed by SourceType; a relation with both endpoints set is indexed in this map and in
        ''' _incoming.
        ''' </summary>
        Private ReadOnly _outgoing As New Dictionary(Of Type, List(Of DRAVOLIOComponentRelationDeclaration))()
        Private ReadOnly _incoming As New Dictionary(Of Type, List(Of DRAVOLIOComponentRelationDeclaration))()
        ''' <summary>
        ''' Kept in input order; a relation given twice is listed twice and counts as two findings.
        ''' </summary>
        Private ReadOnly _missingEndpoint As New List(Of DRAVOLIOComponentRelationDeclaration)()

        Friend Sub New(registeredTypes As IEnumerable(Of Type), relations As IEnumerable(Of DRAVOLIOComponentRelationDeclaration))
            ' A Nothing type list is treated as empty, so every relation then lacks a registered
            ' target and has a missing endpoint.
            Dim registered As New HashSet(Of Type)(If(registeredTypes, Array.Empty(Of Type)()).Where(Function(item) item IsNot Nothing))
            ' With no relations the graph is empty and complete.
            If relations Is Nothing Then Return
            For Each relation As DRAVOLIOComponentRelationDeclaration In relations
                If relation Is Nothing Then Continue For
                ' Indexing happens before the endpoint check, so relations with a missing endpoint
                ' are still returned by GetOutgoing and GetIncoming.
                If relation.SourceType IsNot Nothing Then Index(_outgoing, relation.SourceType, relation)
                If relation.TargetType IsNot Nothing Then Index(_incoming, relation.TargetType, relation)
                ' An external relation needs only its target registered: external from an
                ' unregistered type to a registered one passes, while the same relation without
                ' IsExternal is a finding.
                If relation.SourceType Is Nothing OrElse relation.TargetType Is Nothing OrElse
                   Not registered.Contains(relation.TargetType) OrElse
                   (Not relation.IsExternal AndAlso Not registered.Contains(relation.SourceType)) Then
                    _missingEndpoint.Add(relation)
                End If
            Next
        End Sub

        Friend Function GetOutgoing(componentType As Type) As IReadOnlyList(Of DRAVOLIOComponentRelationDeclaration)
            Return Lookup(_outgoing, componentType)
        End Function

        Friend Function GetIncoming(componentType As Type) As IReadOnlyList(Of DRAVOLIOComponentRelationDeclaration)
            Return Lookup(_incoming, componentType)
        End Function

        Friend ReadOnly Property MissingEndpointRelations As IReadOnlyList(Of DRAVOLIOComponentRelationDeclaration)
            Get
                ' Wraps the live list on each call rather than copying it.
                Return New ReadOnlyCollection(Of DRAVOLIOComponentRelationDeclaration)(_missingEndpoint)
            End Get
        End Property

        ''' <summary>One finding per relation with a missing endpoint.</summary>
        Friend ReadOnly Property FindingCount As Integer
            Get
                Return _missingEndpoint.Count
            End Get
        End Property

        Friend ReadOnly Property IsComplete As Boolean
            Get
                Return _missingEndpoint.Count = 0
            End Get
        End Property

        Private Shared Sub Index(map As Dictionary(Of Type, List(Of DRAVOLIOComponentRelationDeclaration)), key As Type, relation As DRAVOLIOComponentRelationDeclaration)
            Dim list As List(Of DRAVOLIOComponentRelationDeclaration) = Nothing
            ' The list for a key is created on its first relation.
            If Not map.TryGetValue(key, list) Then
                list = New List(Of DRAVOLIOComponentRelationDeclaration)()
                map.Add(key, list)
            End If
            list.Add(relation)
        End Sub

        Private Shared Function Lookup(map As Dictionary(Of Type, List(Of DRAVOLIOComponentRelationDeclaration)), key As Type) As IReadOnlyList(Of DRAVOLIOComponentRelationDeclaration)
            Dim list As List(Of DRAVOLIOComponentRelationDeclaration) = Nothing
            If key Is Nothing OrElse Not map.TryGetValue(key, list) Then Return NoRelations
            ' Callers get a read-only wrapper over the stored list, not a copy.
            Return New ReadOnlyCollection(Of DRAVOLIOComponentRelationDeclaration)(list)
        End Function

    End Class

End Namespace
