Imports System.IO
Imports Privarex.UI.Architecture
Imports Privarex.UI.Certification
Imports Privarex.UI.Values

Namespace Tests

    ''' <summary>
    ''' Checks the component contract layer directly: descriptors and their resolved contracts, the
    ''' role-to-state table, catalog validation, quality-gate aggregation and the dead-path audit on
    ''' a throwaway folder.
    ''' </summary>
    Public Class ArchitectureTests

        ''' <summary>
        ''' A passive, non-focusable card with a soft shadow and body text; the contract tests
        ''' assert the layers these roles imply, and String serves only as the component type
        ''' argument.
        ''' </summary>
        Private Shared Function PassiveCardDescriptor() As DRAVOLIOComponentDescriptor
            Return DRAVOLIOComponentDescriptor.Create(Of String)(
                DRAVOLIOComponentCategory.Control, CommonEnums.SurfaceFamily.Card, DRAVOLIOMaterialRole.Panel,
                DRAVOLIOInteractionRole.Passive, DRAVOLIOShadowRole.Soft, DRAVOLIORadiusRole.SurfaceFamily,
                PrivarexUISurfaceRole.Panel, PrivarexUIColorRole.TextBody, PrivarexUIStateRole.Passive, Nothing,
                DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive, DRAVOLIOFocusRole.NotFocusable)
        End Function

        <Fact>
        Public Sub ContractLayersFollowTheDescriptorRoles()
            Dim d = PassiveCardDescriptor()
            ' The render profile is resolved from this same descriptor, and Visible is the only
            ' interaction state, so no hover or press state is declared.
            Dim contract As New DRAVOLIOResolvedComponentContract(d, DRAVOLIORenderProfileResolver.Resolve(d),
                                                                  New DRAVOLIOInteractionStateSet(DRAVOLIOInteractionState.Visible),
                                                                  DRAVOLIOCapability.None)
            ' Must not throw here; the next test gives the same descriptor a Nothing render
            ' profile and expects InvalidOperationException.
            contract.AssertConsumable()
            ' The Soft shadow role is expected to require shadow consumption, the Passive
            ' interaction role to give no Hover layer, and NotFocusable to need no focus
            ' consumption.
            Assert.True(contract.RequiresShadowConsumption)
            Assert.True(contract.HasLayer(DRAVOLIORenderLayer.Text))
            Assert.False(contract.HasLayer(DRAVOLIORenderLayer.Hover))
            Assert.False(contract.RequiresFocusConsumption)
        End Sub

        <Fact>
        Public Sub ContractWithoutRenderProfileIsNotConsumable()
            Dim contract As New DRAVOLIOResolvedComponentContract(PassiveCardDescriptor(), Nothing,
                                                                  New DRAVOLIOInteractionStateSet(DRAVOLIOInteractionState.Visible),
                                                                  DRAVOLIOCapability.None)
            Assert.Throws(Of InvalidOperationException)(Sub() contract.AssertConsumable())
        End Sub

        <Fact>
        Public Sub RolesAllowOnlyTheirInteractionStates()
            ' A state is expected only for roles that use it: Pressed for Button, Selected for
            ' Selectable but not Input, no hover for None and no press for Floating.
            Assert.True(DRAVOLIOInteractionContractRegistry.AllowsState(DRAVOLIOInteractionRole.Button, DRAVOLIOInteractionState.Pressed))
            Assert.False(DRAVOLIOInteractionContractRegistry.AllowsState(DRAVOLIOInteractionRole.Input, DRAVOLIOInteractionState.Selected))
            Assert.True(DRAVOLIOInteractionContractRegistry.AllowsState(DRAVOLIOInteractionRole.Selectable, DRAVOLIOInteractionState.Selected))
            Assert.False(DRAVOLIOInteractionContractRegistry.AllowsState(DRAVOLIOInteractionRole.None, DRAVOLIOInteractionState.Hovered))
            Assert.False(DRAVOLIOInteractionContractRegistry.AllowsState(DRAVOLIOInteractionRole.Floating, DRAVOLIOInteractionState.Pressed))
            ' A Button is expected to be unsupported on SurfaceFamily.None, while a Passive role
            ' is supported there.
            Assert.False(DRAVOLIOInteractionContractRegistry.IsSupported(DRAVOLIOInteractionRole.Button, CommonEnums.SurfaceFamily.None))
            Assert.True(DRAVOLIOInteractionContractRegistry.IsSupported(DRAVOLIOInteractionRole.Passive, CommonEnums.SurfaceFamily.None))
        End Sub

        <Fact>
        Public Sub RegisteredCatalogValidatesAndEveryComponentResolves()
            Dim result = DRAVOLIOArchitectureValidator.Validate()
            ' The message puts every issue on its own line, so a failing run shows them all at
            ' once.
            Assert.False(result.HasErrors, String.Join(Environment.NewLine, result.Issues.Select(Function(i) i.ToString())))
            For Each descriptor In DRAVOLIOComponentRegistry.Components
                ' Assert.Same requires that resolving by component type hands back the very
                ' registered descriptor instance, not an equal copy.
                Assert.Same(descriptor, DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(descriptor.ComponentType).Source)
            Next
        End Sub

        <Fact>
        Public Sub EveryDeclaredStateBuildsAnOverlayWithTheDefaultTheme()
            Dim theme = Theming.ThemeManager.CurrentCore
            Dim failures As New List(Of String)()
            For Each descriptor In DRAVOLIOComponentRegistry.Components
                Dim contract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(descriptor.ComponentType)
                ' Visible is left out; each other state is built only when the contract declares
                ' it, through the Has check below.
                For Each state In {DRAVOLIOInteractionState.Hovered, DRAVOLIOInteractionState.Pressed, DRAVOLIOInteractionState.Selected,
                                   DRAVOLIOInteractionState.Focused, DRAVOLIOInteractionState.Disabled}
                    If Not contract.InteractionStates.Has(state) Then Continue For
                    Try
                        DRAVOLIOInteractionResolver.Build(contract, state, theme)
                    Catch ex As Exception
                        failures.Add(descriptor.ComponentType.Name & " " & state.ToString() & ": " & ex.Message)
                    End Try
                Next
            Next
            Assert.True(failures.Count = 0, String.Join(Environment.NewLine, failures))
        End Sub

        <Fact>
        Public Sub FailedGateBlocksAndWarningsOnlyMonitor()
            Dim passed = DRAVOLIOQualityGateResult.Passed("a", "A", "Owner", "a", "ok", Nothing)
            Dim warned = DRAVOLIOQualityGateResult.PassedWithWarnings("b", "B", "Owner", "b", 2, "warn", {"w1", "w2"})
            Dim failed = DRAVOLIOQualityGateResult.Failed("c", "C", "Owner", "c", 1, 0, "bad", {"e1"})
            ' A passed gate plus one with warnings is expected to certify with monitoring; adding
            ' the failed gate is expected to block the whole report.
            Assert.Equal(PrivarexUICertificationStatus.CertifiedWithMonitoring,
                         New DRAVOLIOQualityReport("run", DateTime.UtcNow, {passed, warned}).Status)
            Assert.Equal(PrivarexUICertificationStatus.Blocked,
                         New DRAVOLIOQualityReport("run", DateTime.UtcNow, {passed, warned, failed}).Status)
            Assert.True(failed.IsBlocking)
            Assert.False(passed.HasProblem)
        End Sub

        <Fact>
        Public Sub DeadPathAuditReportsMissingIncludesAndRootOutput()
            ' A unique folder under the temp path keeps runs apart; the Finally block deletes it
            ' with its contents even when an assertion fails.
            Dim root = Path.Combine(Path.GetTempPath(), "deadpath-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(root)
            Try
                File.WriteAllText(Path.Combine(root, "Present.vb"), "")
                ' The project includes Present.vb, which exists, and Missing.txt, which does not.
                File.WriteAllText(Path.Combine(root, "Privarex.UI.vbproj"),
                    "<Project><ItemGroup><Compile Include=""Present.vb"" /><None Include=""Missing.txt"" /></ItemGroup></Project>")
                File.WriteAllText(Path.Combine(root, "Stray.dll"), "")

                Dim report = DRAVOLIODeadPathClosureAudit.Evaluate(root)
                Assert.False(report.IsClosed)
                ' The two expected errors are the missing Missing.txt include and the stray
                ' Stray.dll in the project root.
                Assert.Equal(2, report.ErrorCount)

                ' Removing the stray file and creating the missing one clears both errors, so the
                ' same audit is then expected to report the folder closed.
                File.Delete(Path.Combine(root, "Stray.dll"))
                File.WriteAllText(Path.Combine(root, "Missing.txt"), "")
                Assert.True(DRAVOLIODeadPathClosureAudit.Evaluate(root).IsClosed)
            Finally
                Directory.Delete(root, True)
            End Try
        End Sub

    End Class

End Namespace
