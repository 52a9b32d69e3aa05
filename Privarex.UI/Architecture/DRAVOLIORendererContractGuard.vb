' Checks, before a renderer draws, that the contract it received exists, can be consumed, belongs
' to a compatible component type and offers the render layers the renderer needs. The public
' overloads all funnel into ValidateRendererContractInternal, which checks for a missing contract,
' then calls AssertConsumable, then checks the optional type, then the layers. RequireAnyLayer is
' the one path with its own any-of logic. Every failure is an InvalidOperationException whose
' message starts with a header naming the renderer and, for layer failures, ends with the
' contract's text.
Imports System.Text

Namespace Architecture
''' <summary>
''' Validates that DRAVOLIO renderers stay within their resolved architecture contract.
'''
''' Renderers use this guard to declare their expected component type and
''' required render layers before drawing.
''' </summary>
Friend NotInheritable Class DRAVOLIORendererContractGuard

    Private Sub New()
    End Sub

    Friend Shared Sub ValidateRendererContract(rendererName As String,
                                               contract As DRAVOLIOResolvedComponentContract,
                                               ParamArray requiredLayers() As DRAVOLIORenderLayer)
        ' Passing Nothing as the expected type skips the component-type check, so only the layers
        ' are enforced.
        ValidateRendererContractInternal(rendererName, contract, Nothing, requiredLayers)
    End Sub

    Friend Shared Sub ValidateRendererContractForComponent(rendererName As String,
                                                           contract As DRAVOLIOResolvedComponentContract,
                                                           expectedComponentType As Type,
                                                           ParamArray requiredLayers() As DRAVOLIORenderLayer)
        ValidateRendererContractInternal(rendererName, contract, expectedComponentType, requiredLayers)
    End Sub

    Friend Shared Sub ValidateRendererContractForComponent(Of TComponent As IMASArchitecturalComponent)(rendererName As String,
                                                                                                        contract As DRAVOLIOResolvedComponentContract,
                                                                                                        ParamArray requiredLayers() As DRAVOLIORenderLayer)
        ' The generic form only supplies GetType(TComponent); its constraint keeps the expected
        ' type within IMASArchitecturalComponent at compile time.
        ValidateRendererContractForComponent(rendererName, contract, GetType(TComponent), requiredLayers)
    End Sub

    Friend Shared Sub RequireLayer(rendererName As String,
                                   contract As DRAVOLIOResolvedComponentContract,
                                   requiredLayer As DRAVOLIORenderLayer)
        ValidateRendererContract(rendererName, contract, requiredLayer)
    End Sub

    Friend Shared Sub RequireAnyLayer(rendererName As String,
                                      contract As DRAVOLIOResolvedComponentContract,
                                      ParamArray acceptedLayers() As DRAVOLIORenderLayer)
        If contract Is Nothing Then
            Throw New InvalidOperationException(BuildHeader(rendererName) & "Renderer received no DRAVOLIOResolvedComponentContract.")
        End If

        contract.AssertConsumable()

        ' An empty or missing list of accepted layers imposes no requirement, so the method
        ' returns once the contract has been asserted consumable.
        If acceptedLayers Is Nothing OrElse acceptedLayers.Length = 0 Then
            Return
        End If

        For Each layer As DRAVOLIORenderLayer In acceptedLayers
            If layer <> DRAVOLIORenderLayer.None AndAlso contract.HasLayer(layer) Then
                Return
            End If
        Next

        Throw New InvalidOperationException(
            BuildHeader(rendererName) &
            "Renderer requires at least one of these render layers: " &
            JoinLayerNames(acceptedLayers) &
            ". Contract: " & contract.ToString())
    End Sub

    Friend Shared Function ExplainContract(contract As DRAVOLIOResolvedComponentContract) As String
        If contract Is Nothing Then
            Return "<no contract>"
        End If

        Return contract.ToString()
    End Function

    Private Shared Sub ValidateRendererContractInternal(rendererName As String,
                                                        contract As DRAVOLIOResolvedComponentContract,
                                                        expectedComponentType As Type,
                                                        requiredLayers() As DRAVOLIORenderLayer)
        ' Checked before AssertConsumable so that a missing contract gets this descriptive message
        ' instead of a null dereference.
        If contract Is Nothing Then
            Throw New InvalidOperationException(BuildHeader(rendererName) & "Renderer received no DRAVOLIOResolvedComponentContract.")
        End If

        contract.AssertConsumable()

        If expectedComponentType IsNot Nothing Then
            If contract.ComponentType Is Nothing Then
                Throw New InvalidOperationException(BuildHeader(rendererName) & "Contract has no component type.")
            End If

            ' Compatibility is accepted in either direction of inheritance: an expected base type
            ' with a contract for a derived type passes, and so does the reverse. Only unrelated
            ' types, such as two sibling types, fail.
            If Not expectedComponentType.IsAssignableFrom(contract.ComponentType) AndAlso
               Not contract.ComponentType.IsAssignableFrom(expectedComponentType) Then
                Throw New InvalidOperationException(
                    BuildHeader(rendererName) &
                    "Renderer expected contract for " & expectedComponentType.FullName &
                    " but received " & contract.ComponentType.FullName & ".")
            End If
        End If

        ValidateRequiredLayers(rendererName, contract, requiredLayers)
    End Sub

    Private Shared Sub ValidateRequiredLayers(rendererName As String,
                                              contract As DRAVOLIOResolvedComponentContract,
                                              requiredLayers() As DRAVOLIORenderLayer)
        If requiredLayers Is Nothing OrElse requiredLayers.Length = 0 Then
            Return
        End If

        Dim missing As New StringBuilder()

        ' Missing layers are collected rather than thrown one at a time, so one exception lists
        ' all of them; for example, requiring three layers of which two are absent reports both
        ' names, separated by a comma. None entries are ignored.
        For Each layer As DRAVOLIORenderLayer In requiredLayers
            If layer = DRAVOLIORenderLayer.None Then Continue For

            If Not contract.HasLayer(layer) Then
                If missing.Length > 0 Then missing.Append(", ")
                missing.Append(layer.ToString())
            End If
        Next

        If missing.Length > 0 Then
            Throw New InvalidOperationException(
                BuildHeader(rendererName) &
                "Renderer requires missing render layer(s): " &
                missing.ToString() &
                ". Contract: " & contract.ToString())
        End If
    End Sub

    Private Shared Function BuildHeader(rendererName As String) As String
        ' A null or blank renderer name falls back to a generic header; otherwise the name is
        ' trimmed, so " Foo " produces "... in Foo: ".
        If String.IsNullOrWhiteSpace(rendererName) Then
            Return "DRAVOLIO renderer contract violation: "
        End If

        Return "DRAVOLIO renderer contract violation in " & rendererName.Trim() & ": "
    End Function

    Private Shared Function JoinLayerNames(layers() As DRAVOLIORenderLayer) As String
        If layers Is Nothing OrElse layers.Length = 0 Then
            Return "<none>"
        End If

        Dim sb As New StringBuilder()

        For Each layer As DRAVOLIORenderLayer In layers
            If layer = DRAVOLIORenderLayer.None Then Continue For
            If sb.Length > 0 Then sb.Append(", ")
            sb.Append(layer.ToString())
        Next

        If sb.Length = 0 Then Return "<none>"

        Return sb.ToString()
    End Function

End Class
End Namespace
