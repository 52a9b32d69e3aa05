Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Virtualization

    ''' <summary>
    ''' Result of the virtualization integration gate: the catalogued bindings, the findings, and
    ''' counts of consumers by integration stage.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationIntegrationReport

        Friend Sub New(bindings As IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding), findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding))
            Me.Bindings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationConsumerBinding)(If(bindings, Array.Empty(Of DRAVOLIOVirtualizationConsumerBinding)()).Where(Function(binding) binding IsNot Nothing).ToList())
            Me.Findings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(If(findings, Array.Empty(Of DRAVOLIOVirtualizationReadinessFinding)()).Where(Function(finding) finding IsNot Nothing).ToList())
        End Sub

        Friend ReadOnly Property Bindings As IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding)
        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)

        Friend ReadOnly Property ActiveSharedControllerConsumerCount As Integer
            Get
                Return Bindings.Where(Function(binding) binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer AndAlso binding.ConsumesSharedController).Count()
            End Get
        End Property

        Friend ReadOnly Property ComposedSharedControllerConsumerCount As Integer
            Get
                Return Bindings.Where(Function(binding) binding.IsComposedSharedControllerConsumer).Count()
            End Get
        End Property

        Friend ReadOnly Property SharedControllerConsumerCount As Integer
            Get
                Return Bindings.Where(Function(binding) binding.IsActiveOrComposedSharedControllerConsumer).Count()
            End Get
        End Property

        ''' <summary>
        ''' No error finding and an active tabular data grid consumer on the shared controller.
        ''' </summary>
        Friend ReadOnly Property ReadyForDataGridFoundation As Boolean
            Get
                Return Not Findings.Any(Function(finding) finding.Severity = DRAVOLIOVirtualizationFindingSeverity.Error) AndAlso
                    Bindings.Any(Function(binding) binding.Kind = DRAVOLIOVirtualizationConsumerKind.TabularDataGrid AndAlso
                                                   binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer AndAlso
                                                   binding.ConsumesSharedController)
            End Get
        End Property

    End Class

End Namespace
