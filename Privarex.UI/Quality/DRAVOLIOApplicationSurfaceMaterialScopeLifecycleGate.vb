' Checks by reflection that DRAVOLIOApplicationSurfaceMaterialScope holds its window and surface
' controls only through weak references, then runs its list helpers once. Passes walks the scope's
' non-public instance fields in a single loop. It fails on the first field typed as a listed
' surface control or as a List of one. Along the way it notes a WeakReference to the window and
' counts Lists of WeakReferences to surface controls. Only when both meet their minimums does it
' call ProbeWeakReferenceCollectionCleanup, which tests deduplication and pruning on a local list.
Imports System.Collections.Generic
Imports System.Reflection
Imports Privarex.UI.Application
Imports Privarex.UI.Controls

Namespace Quality
    Friend NotInheritable Class DRAVOLIOApplicationSurfaceMaterialScopeLifecycleGate
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Dim scopeType As Type = GetType(DRAVOLIOApplicationSurfaceMaterialScope)
            ' Only non-public instance fields are inspected; a type with none at all fails, since
            ' there is nothing to show weak holding.
            Dim fields = scopeType.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            If fields Is Nothing OrElse fields.Length = 0 Then
                Return False
            End If

            Dim hasWeakWindowReference = False
            Dim weakSurfaceListCount = 0
            For Each field As FieldInfo In fields
                If field Is Nothing Then
                    Continue For
                End If

                Dim fieldType As Type = field.FieldType
                ' A field whose type cannot be read fails the whole check, while a null FieldInfo
                ' above is only skipped.
                If fieldType Is Nothing Then
                    Return False
                End If

                ' A field holding a surface control directly, or a List of them, keeps that
                ' control alive as long as the scope lives, so the check returns False at the
                ' first such field.
                If IsRetainedSurfaceType(fieldType) Then
                    Return False
                End If

                If IsStrongListOfRetainedSurfaceTypes(fieldType) Then
                    Return False
                End If

                ' Only WeakReference(Of DRAVOLIOApplicationWindow) sets the flag; a weak reference
                ' to any other type is ignored here.
                If IsWeakReferenceOf(fieldType, GetType(DRAVOLIOApplicationWindow)) Then
                    hasWeakWindowReference = True
                End If

                ' Each List(Of WeakReference(Of X)) with X among the retained surface types counts
                ' once, so two lists of the same X count twice.
                If IsListOfWeakReferenceToRetainedSurfaceType(fieldType) Then
                    weakSurfaceListCount += 1
                End If
            Next

            ' Both conditions must hold: a window weak reference with five weak lists still fails,
            ' and so do six lists without the window reference.
            If Not hasWeakWindowReference OrElse weakSurfaceListCount < 6 Then
                Return False
            End If

            Return ProbeWeakReferenceCollectionCleanup(scopeType)
        End Function

        ''' <summary>
        ''' Calls the private generic helpers AddUnique and ResolveLive through reflection, closed
        ''' over DRAVOLIOLabel. Any missing helper fails the check.
        ''' </summary>
        Private Shared Function ProbeWeakReferenceCollectionCleanup(scopeType As Type) As Boolean
            If scopeType Is Nothing Then
                Return False
            End If

            Dim addMethod = scopeType.GetMethod("AddUnique", BindingFlags.Static Or BindingFlags.NonPublic)
            Dim resolveMethod = scopeType.GetMethod("ResolveLive", BindingFlags.Static Or BindingFlags.NonPublic)
            If addMethod Is Nothing OrElse resolveMethod Is Nothing Then
                Return False
            End If

            ' The helpers receive this local list, not one of the scope's own fields.
            Dim references As New List(Of WeakReference(Of DRAVOLIOLabel))()
            Dim label As DRAVOLIOLabel = DRAVOLIOLabel.Create("scope-probe")
            Dim genericAdd = addMethod.MakeGenericMethod(GetType(DRAVOLIOLabel))
            Dim genericResolve = resolveMethod.MakeGenericMethod(GetType(DRAVOLIOLabel))

            ' Adding the same label twice must leave one entry, so AddUnique has to skip a target
            ' it already holds.
            genericAdd.Invoke(Nothing, New Object() {references, label})
            genericAdd.Invoke(Nothing, New Object() {references, label})
            If references.Count <> 1 Then
                Return False
            End If

            ' A weak reference whose target is Nothing models an entry whose control is gone; the
            ' label itself stays reachable through the local variable until the comparison below.
            references.Add(New WeakReference(Of DRAVOLIOLabel)(Nothing))
            Dim resolved = TryCast(genericResolve.Invoke(Nothing, New Object() {references}), IReadOnlyList(Of DRAVOLIOLabel))
            ' ResolveLive must return only live targets, here exactly the one label, compared by
            ' identity.
            If resolved Is Nothing OrElse resolved.Count <> 1 OrElse Not Object.ReferenceEquals(resolved(0), label) Then
                Return False
            End If

            ' The list must also shrink back to one entry, so ResolveLive has to drop dead
            ' references from the list it was given, not only leave them out of its result.
            Return references.Count = 1
        End Function

        Private Shared Function IsRetainedSurfaceType(candidateType As Type) As Boolean
            If candidateType Is Nothing Then
                Return False
            End If

            ' Membership is by exact type identity, so a subclass of one of these seven types does
            ' not match.
            Return candidateType Is GetType(DRAVOLIOApplicationWindow) OrElse
                   candidateType Is GetType(Privarex.UI.Components.DRAVOLIOTopBarComponent) OrElse
                   candidateType Is GetType(Privarex.UI.Components.DRAVOLIOToolbar) OrElse
                   candidateType Is GetType(DRAVOLIOGroupBox) OrElse
                   candidateType Is GetType(DRAVOLIOProgressBar) OrElse
                   candidateType Is GetType(DRAVOLIOOperationProgressBox) OrElse
                   candidateType Is GetType(DRAVOLIOCard)
        End Function

        ''' <summary>
        ''' Matches List(Of T) only when T is exactly a retained surface type; arrays and other
        ''' collection types are not examined.
        ''' </summary>
        Private Shared Function IsStrongListOfRetainedSurfaceTypes(candidateType As Type) As Boolean
            If candidateType Is Nothing OrElse Not candidateType.IsGenericType Then
                Return False
            End If

            If candidateType.GetGenericTypeDefinition() IsNot GetType(List(Of )) Then
                Return False
            End If

            Dim args = candidateType.GetGenericArguments()
            Return args IsNot Nothing AndAlso args.Length = 1 AndAlso IsRetainedSurfaceType(args(0))
        End Function

        Private Shared Function IsWeakReferenceOf(candidateType As Type, targetType As Type) As Boolean
            If candidateType Is Nothing OrElse targetType Is Nothing OrElse Not candidateType.IsGenericType Then
                Return False
            End If

            If candidateType.GetGenericTypeDefinition() IsNot GetType(WeakReference(Of )) Then
                Return False
            End If

            Dim args = candidateType.GetGenericArguments()
            Return args IsNot Nothing AndAlso args.Length = 1 AndAlso args(0) Is targetType
        End Function

        ''' <summary>
        ''' Unwraps two generic layers, List and then WeakReference, and accepts only when the
        ''' innermost argument is a retained surface type.
        ''' </summary>
        Private Shared Function IsListOfWeakReferenceToRetainedSurfaceType(candidateType As Type) As Boolean
            If candidateType Is Nothing OrElse Not candidateType.IsGenericType Then
                Return False
            End If

            If candidateType.GetGenericTypeDefinition() IsNot GetType(List(Of )) Then
                Return False
            End If

            Dim args = candidateType.GetGenericArguments()
            If args Is Nothing OrElse args.Length <> 1 Then
                Return False
            End If

            Dim itemType = args(0)
            If itemType Is Nothing OrElse Not itemType.IsGenericType Then
                Return False
            End If

            If itemType.GetGenericTypeDefinition() IsNot GetType(WeakReference(Of )) Then
                Return False
            End If

            Dim itemArgs = itemType.GetGenericArguments()
            Return itemArgs IsNot Nothing AndAlso itemArgs.Length = 1 AndAlso IsRetainedSurfaceType(itemArgs(0))
        End Function
    End Class
End Namespace
