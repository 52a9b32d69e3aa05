' Fail-fast checks that a component type has a registered descriptor, that the descriptor resolves
' into a contract, and that the contract matches the type and can be consumed. ValidateComponent
' and ValidateComponentType throw on the first problem, while the Try variants wrap the same path,
' catch every exception and return its message instead. The path runs from an interface check to a
' descriptor lookup through DRAVOLIOArchitectureRuntime, then resolution through
' DRAVOLIOResolvedComponentContractResolver.ResolveRegistered, then
' ValidateResolvedContractForComponent. That last method can also be called directly with a
' contract that is already resolved.
Namespace Architecture
''' <summary>
''' Runtime fail-fast guard for the DRAVOLIO architecture.
'''
''' This helper does not resolve Themes and does not create merged designs.
''' It only verifies that a component type has a coherent architectural descriptor,
''' that the descriptor can resolve through the declarative hierarchy, and that the
''' resolved contract is structurally consistent before renderers/themes consume it.
''' </summary>
Friend NotInheritable Class DRAVOLIOArchitectureGuard

    Private Sub New()
    End Sub

    Friend Shared Function ValidateComponent(component As IMASArchitecturalComponent) As DRAVOLIOResolvedComponentContract
        If component Is Nothing Then Throw New ArgumentNullException(NameOf(component))
        ' Uses the runtime type of the instance, so a subclass instance is validated against the
        ' subclass's own descriptor rather than its base class's.
        Return ValidateComponentType(component.GetType())
    End Function

    Friend Shared Function ValidateComponentType(componentType As Type) As DRAVOLIOResolvedComponentContract
        If componentType Is Nothing Then Throw New ArgumentNullException(NameOf(componentType))

        ' Types outside the DRAVOLIO interface are rejected before any descriptor lookup.
        If Not GetType(IMASArchitecturalComponent).IsAssignableFrom(componentType) Then
            Throw New InvalidOperationException("Type does not participate in DRAVOLIO architecture: " & componentType.FullName)
        End If

        ' A type may implement the interface and still have no descriptor; that case gets its own
        ' message so the error tells which step failed.
        Dim descriptor As DRAVOLIOComponentDescriptor = DRAVOLIOArchitectureRuntime.GetDescriptor(componentType)

        If descriptor Is Nothing Then
            Throw New InvalidOperationException(
                "No DRAVOLIO architecture descriptor was found for component type: " & componentType.FullName)
        End If

        Dim resolved As DRAVOLIOResolvedComponentContract = DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(descriptor)
        ' The resolved contract is checked before it is returned, so callers never receive one
        ' that failed the consistency checks.
        ValidateResolvedContractForComponent(componentType, descriptor, resolved)
        Return resolved
    End Function

    Friend Shared Function TryValidateComponent(component As IMASArchitecturalComponent,
                                               ByRef resolved As DRAVOLIOResolvedComponentContract,
                                               ByRef errorMessage As String) As Boolean
        resolved = Nothing
        errorMessage = Nothing

        If component Is Nothing Then
            errorMessage = "Component is Nothing."
            Return False
        End If

        Return TryValidateComponentType(component.GetType(), resolved, errorMessage)
    End Function

    Friend Shared Function TryValidateComponentType(componentType As Type,
                                                    ByRef resolved As DRAVOLIOResolvedComponentContract,
                                                    ByRef errorMessage As String) As Boolean
        resolved = Nothing
        errorMessage = Nothing

        ' Every exception is caught, including the ArgumentNullException for a null type, so this
        ' method returns False with the exception text instead of throwing; resolved is Nothing
        ' whenever False is returned.
        Try
            resolved = ValidateComponentType(componentType)
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            resolved = Nothing
            Return False
        End Try
    End Function

    Friend Shared Sub ValidateResolvedContractForComponent(componentType As Type,
                                                          descriptor As DRAVOLIOComponentDescriptor,
                                                          resolved As DRAVOLIOResolvedComponentContract)

        If componentType Is Nothing Then Throw New ArgumentNullException(NameOf(componentType))

        If descriptor Is Nothing Then
            Throw New InvalidOperationException("Missing architecture descriptor for component type: " & componentType.FullName)
        End If

        If resolved Is Nothing Then
            Throw New InvalidOperationException("Architecture contract did not resolve for component type: " & componentType.FullName)
        End If

        ' The contract must carry the very descriptor instance that was registered; an
        ' equal-looking copy produced by the resolver fails this reference comparison.
        If Not Object.ReferenceEquals(descriptor, resolved.Source) Then
            Throw New InvalidOperationException(
                "Resolved contract source does not match the registered descriptor for component type: " & componentType.FullName)
        End If

        If resolved.ComponentType Is Nothing Then
            Throw New InvalidOperationException("Resolved contract has no ComponentType for: " & componentType.FullName)
        End If

        ' Requires exact type identity, unlike DRAVOLIORendererContractGuard, which also accepts base
        ' or derived types.
        If resolved.ComponentType IsNot componentType Then
            Throw New InvalidOperationException(
                "Resolved contract ComponentType mismatch. " &
                "Requested " & componentType.FullName & " but contract is for " & resolved.ComponentType.FullName)
        End If

        resolved.AssertConsumable()

        Dim errors As New System.Text.StringBuilder()
        ' The outcome depends on whether anything was appended to errors, not on the call's return
        ' value; all collected problems are then reported together in one exception, after a line
        ' naming the type.
        DRAVOLIOContractConsumptionGuard.TryValidateDescriptor(descriptor, errors)

        If errors.Length > 0 Then
            Throw New InvalidOperationException(
                "DRAVOLIO architecture contract is not runtime-consumable for " & componentType.FullName & ":" & Environment.NewLine &
                errors.ToString())
        End If
    End Sub

End Class
End Namespace
