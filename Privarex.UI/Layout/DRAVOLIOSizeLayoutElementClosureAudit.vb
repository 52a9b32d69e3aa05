Option Explicit On
Option Strict On
Option Infer Off

Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls

Namespace Layout

    ''' <summary>
    ''' Checks every registered component against the Size/Layout routes: measurement through
    ''' IMASIntrinsicSizeContract, composition fallback through IMASLayoutParticipant, and a
    ''' matching responsive consumption item.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutElementClosureAudit

        ''' <summary>
        ''' Has only shared members; the private constructor stops instances from being created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A control descriptor missing a contract is an Error; a descriptor without a responsive
        ''' consumption item is a Warning (and keeps the report from closing).
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOSizeLayoutElementClosureReport
            Dim findings As New List(Of DRAVOLIOSizeLayoutElementClosureFinding)()
            ' The responsive consumption audit runs first so that each registry descriptor can be
            ' matched against its component names in the same pass.
            Dim responsive As DRAVOLIOResponsiveLayoutConsumptionReport = DRAVOLIOResponsiveLayoutConsumptionAuditor.AuditConsumption()
            ' Names are compared ordinally (exact and case-sensitive), and a name repeated across
            ' responsive items collapses into one set entry.
            Dim responsiveNames As New HashSet(Of String)(responsive.Items.Select(Function(item) item.ComponentName), StringComparer.Ordinal)
            ' This records which responsive names some descriptor claimed, so the unclaimed ones
            ' can be counted after the loop.
            Dim matchedNames As New HashSet(Of String)(StringComparer.Ordinal)

            Dim descriptorCount As Integer = 0
            Dim controlDescriptorCount As Integer = 0
            Dim responsiveItemCount As Integer = 0
            Dim components As IReadOnlyList(Of DRAVOLIOComponentDescriptor) = DRAVOLIOComponentRegistry.Components
            ' A Nothing or empty registry gives one Error finding and leaves all three counts at
            ' zero. Every responsive name then counts as extra.
            If components Is Nothing OrElse components.Count = 0 Then
                findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.Error("DRAVOLIOSizeLayout.ElementClosure.EmptyRegistry", "DRAVOLIOComponentRegistry", "The component registry returned no descriptors."))
            Else
                For Each descriptor As DRAVOLIOComponentDescriptor In components
                    ' Nothing descriptors, and descriptors without a type, are skipped and are not
                    ' counted.
                    If descriptor Is Nothing OrElse descriptor.ComponentType Is Nothing Then Continue For
                    descriptorCount += 1
                    Dim componentType As Type = descriptor.ComponentType
                    ' Matching uses the simple type name without its namespace. Two registered
                    ' types that share a Name therefore both match one responsive item.
                    Dim name As String = componentType.Name

                    ' Only types derived from DRAVOLIOControlBase must carry the two contracts.
                    ' Other descriptors are checked only for a responsive item. IsAssignableFrom
                    ' also accepts contracts inherited from a base class.
                    If GetType(DRAVOLIOControlBase).IsAssignableFrom(componentType) Then
                        controlDescriptorCount += 1
                        If Not GetType(IMASIntrinsicSizeContract).IsAssignableFrom(componentType) Then
                            findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.Error("DRAVOLIOSizeLayout.ElementClosure.MissingIntrinsicContract", name, "The registered control does not implement IMASIntrinsicSizeContract."))
                        End If
                        If Not GetType(IMASLayoutParticipant).IsAssignableFrom(componentType) Then
                            findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.Error("DRAVOLIOSizeLayout.ElementClosure.MissingLayoutParticipant", name, "The registered control does not implement IMASLayoutParticipant."))
                        End If
                    End If

                    If responsiveNames.Contains(name) Then
                        ' This counts descriptors, not distinct names. Two descriptors with the
                        ' same name add 2 here while matchedNames holds one entry.
                        responsiveItemCount += 1
                        matchedNames.Add(name)
                    Else
                        findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.Warning("DRAVOLIOSizeLayout.ElementClosure.MissingResponsiveItem", name, "No responsive layout consumption item tracks this component."))
                    End If
                Next
            End If

            ' Example: responsive names A, B and C, with only A and B matched by descriptors, give
            ' an extra count of 1.
            Dim extraResponsiveProofCount As Integer = responsiveNames.Where(Function(name) Not matchedNames.Contains(name)).Count()
            Return New DRAVOLIOSizeLayoutElementClosureReport(descriptorCount, controlDescriptorCount, responsiveItemCount, extraResponsiveProofCount, findings)
        End Function

    End Class

End Namespace
