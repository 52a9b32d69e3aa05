Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture

Namespace Verification

    ''' <summary>
    ''' Plans one descriptor-proof scenario per component descriptor. The scenario is captured by
    ''' the "DRAVOLIOComponentDescriptorProof" scene, which reads the descriptor facts from the
    ''' scenario tags.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationDescriptorScenarioPlanner

        ''' <summary>
        ''' Turns one component descriptor into a render-verification scenario in two steps:
        ''' CreatePlan derives the id, display name and tag list from the descriptor's type and
        ''' roles, and CreateScenario wraps that plan in a scenario. That scenario uses the proof
        ''' scene named here, state "descriptor", theme "default", scale 1.0 and a size of 900 by
        ''' 420 pixels. A missing descriptor, or one without a component type, yields neither a plan
        ''' nor a scenario.
        ''' </summary>
        Friend Const SceneComponentKey As String = "DRAVOLIOComponentDescriptorProof"
        ''' <summary>
        ''' Every descriptor scenario id starts with this; a type named Foo gets the id
        ''' "descriptor-proof-foo-default-1x".
        ''' </summary>
        Private Const ScenarioIdPrefix As String = "descriptor-proof-"
        Private Const ScenarioWidthPx As Integer = 900
        Private Const ScenarioHeightPx As Integer = 420

        ''' <summary>
        ''' Private, so the class is used only through its shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Nothing for a missing descriptor or one without a component type.</summary>
        Friend Shared Function CreatePlan(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIORenderVerificationDescriptorScenarioPlan
            If descriptor Is Nothing OrElse descriptor.ComponentType Is Nothing Then
                Return Nothing
            End If

            ' The id takes the type name lower-cased with the invariant culture, so it is the same
            ' on every locale, while the display name and tags keep the original casing.
            Dim typeName As String = descriptor.ComponentType.Name
            Return New DRAVOLIORenderVerificationDescriptorScenarioPlan(
                ScenarioIdPrefix & typeName.ToLowerInvariant() & "-default-1x",
                "Component proof: " & typeName,
                New String() {
                    "Phase1",
                    "DescriptorProof",
                    "Type=" & typeName,
                    "FullName=" & If(descriptor.ComponentType.FullName, typeName),
                    "Category=" & descriptor.Category.ToString(),
                    "Route=DescriptorProof",
                    "VisualRoute=" & SceneComponentKey & " / " & typeName,
                    "ControlKind=" & descriptor.ControlKind.ToString(),
                    "SurfaceFamily=" & descriptor.SurfaceFamily.ToString(),
                    "MaterialRole=" & descriptor.MaterialRole.ToString(),
                    "InteractionRole=" & descriptor.InteractionRole.ToString(),
                    "InputRole=" & descriptor.InputRole.ToString(),
                    "FocusRole=" & descriptor.FocusRole.ToString()
                })
        End Function

        ''' <summary>The scenario of the descriptor's plan, or Nothing when there is no plan.</summary>
        Friend Shared Function CreateScenario(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIORenderVerificationScenario
            ' Going through CreatePlan keeps the scenario's id, name and tags identical to the
            ' plan's, and it carries over the case with no plan.
            Dim plan As DRAVOLIORenderVerificationDescriptorScenarioPlan = CreatePlan(descriptor)
            If plan Is Nothing Then
                Return Nothing
            End If

            Return New DRAVOLIORenderVerificationScenario(plan.ScenarioId, SceneComponentKey, plan.DisplayName, "descriptor", "default", 1.0F, ScenarioWidthPx, ScenarioHeightPx, plan.Tags)
        End Function

    End Class

End Namespace
