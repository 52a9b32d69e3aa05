Imports Privarex.UI.Values

Namespace Architecture

    ''' <summary>
    ''' Checks the whole registered catalog: every descriptor must name a unique architectural
    ''' type, resolve its layers and states, and fit the radius, shadow, interaction and typography
    ''' registries; every relation must join registered types.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOArchitectureValidator

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every call builds a new result and collects all the issues, continuing past errors
        ''' instead of stopping at the first one.
        ''' </summary>
        Friend Shared Function Validate() As DRAVOLIOArchitectureValidationResult
            Dim result As New DRAVOLIOArchitectureValidationResult()
            ' These are the types seen so far; the relation checks use this set, so relations are
            ' checked only after all descriptors.
            Dim registered As New HashSet(Of Type)()

            For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                If descriptor Is Nothing Then
                    ' The issue has no type attached, and the loop moves on.
                    result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, Nothing, "Null descriptor in the component registry.")
                    Continue For
                End If

                Dim t As Type = descriptor.ComponentType
                If t Is Nothing Then
                    result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, Nothing, "Descriptor has no component type.")
                    Continue For
                End If

                ' HashSet.Add returns False on a repeat, so a type registered three times gives
                ' two duplicate issues.
                If Not registered.Add(t) Then
                    result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, t, "Component type is registered more than once.")
                End If

                ' Duplicates are still validated each time, so their role issues can appear more
                ' than once.
                ValidateDescriptor(descriptor, result)
            Next

            For Each relation As DRAVOLIOComponentRelationDeclaration In DRAVOLIOComponentRegistry.Relations
                ValidateRelation(relation, registered, result)
            Next

            Return result
        End Function

        Private Shared Sub ValidateDescriptor(d As DRAVOLIOComponentDescriptor, result As DRAVOLIOArchitectureValidationResult)
            Dim t As Type = d.ComponentType

            ' IsAssignableFrom accepts any type that implements the interface, directly or through
            ' a base class.
            If Not GetType(IMASArchitecturalComponent).IsAssignableFrom(t) Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, t, "Type does not implement IMASArchitecturalComponent.")
            End If

            If d.SurfaceFamily = CommonEnums.SurfaceFamily.Unknown Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, t, "SurfaceFamily is Unknown.")
            End If

            ' The radius registry is checked only when the radius role defers to the surface
            ' family; other radius roles pass without a check.
            If d.RadiusRole = DRAVOLIORadiusRole.SurfaceFamily AndAlso Not DRAVOLIORadiusContractRegistry.IsSupported(d.SurfaceFamily) Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, t, "No radius contract for SurfaceFamily " & d.SurfaceFamily.ToString() & ".")
            End If

            ' A shadow the registry does not allow is not drawn, so it is reported as a warning.
            If Not DRAVOLIOShadowContractRegistry.IsSupported(d.ShadowRole, d.SurfaceFamily) Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Warning, t,
                                "Shadow role " & d.ShadowRole.ToString() & " is not allowed for SurfaceFamily " & d.SurfaceFamily.ToString() & ".")
            End If

            ' Unlike the shadow check, an unsupported interaction role is an Error.
            If Not DRAVOLIOInteractionContractRegistry.IsSupported(d.InteractionRole, d.SurfaceFamily) Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, t,
                                "Interaction role " & d.InteractionRole.ToString() & " is not supported for SurfaceFamily " & d.SurfaceFamily.ToString() & ".")
            End If

            If Not DRAVOLIOTypographyContractRegistry.IsSupported(d.TypographyRole) Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, t, "Typography role " & d.TypographyRole.ToString() & " is not supported.")
            End If

            ' The resolvers are called only to see whether they throw, and their results are
            ' discarded; if the render profile throws, the interaction resolver is not tried and
            ' one issue is recorded.
            Try
                DRAVOLIORenderProfileResolver.Resolve(d)
                DRAVOLIOInteractionStateResolver.Resolve(d)
            Catch ex As Exception
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, t, "Contract does not resolve: " & ex.Message)
            End Try
        End Sub

        Private Shared Sub ValidateRelation(relation As DRAVOLIOComponentRelationDeclaration,
                                            registered As HashSet(Of Type),
                                            result As DRAVOLIOArchitectureValidationResult)
            If relation Is Nothing Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, Nothing, "Null relation declaration.")
                Return
            End If

            ' The issue is attached to the source type, which is Nothing when the source is the
            ' missing part.
            If relation.SourceType Is Nothing OrElse relation.TargetType Is Nothing Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, relation.SourceType, "Relation has no source or target type: " & relation.Description)
                Return
            End If

            ' An Unknown kind is only a warning, and the registration checks below still run.
            If relation.Kind = DRAVOLIOComponentRelationKind.Unknown Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Warning, relation.SourceType, "Relation kind is Unknown: " & relation.ToString())
            End If

            ' The target must be registered whether or not the relation is external.
            If Not registered.Contains(relation.TargetType) Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, relation.SourceType,
                                "Relation target is not registered: " & relation.TargetType.FullName)
            End If

            ' An external relation expects an unregistered source, so a registered source is only
            ' a warning; a non-external relation needs a registered source, and a missing one is
            ' an Error.
            If relation.IsExternal Then
                If registered.Contains(relation.SourceType) Then
                    result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Warning, relation.SourceType,
                                    "Relation is declared external but its source is registered: " & relation.ToString())
                End If
            ElseIf Not registered.Contains(relation.SourceType) Then
                result.AddIssue(DRAVOLIOArchitectureValidationSeverity.Error, relation.SourceType,
                                "Relation source is not registered: " & relation.SourceType.FullName)
            End If
        End Sub

    End Class

End Namespace
