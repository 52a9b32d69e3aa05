Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports Privarex.UI.Components

Namespace Virtualization

    ''' <summary>
    ''' Proof that the data grid absorbs scroll-adapter invalidations raised during render passes
    ''' and still forwards one raised outside a render pass.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridRenderInvalidationCoalescingReport

        Friend Sub New(requestedPassCount As Integer,
                       probe As DRAVOLIODataGridRenderInvalidationCoalescingProbeResult,
                       noRenderPhaseInvalidationForwarded As Boolean,
                       outsideRenderInvalidationStillForwarded As Boolean,
                       findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding))
            Me.RequestedPassCount = Math.Max(0, requestedPassCount)
            Me.Probe = probe
            Me.NoRenderPhaseInvalidationForwarded = noRenderPhaseInvalidationForwarded
            Me.OutsideRenderInvalidationStillForwarded = outsideRenderInvalidationStillForwarded
            Me.Findings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(If(findings, Array.Empty(Of DRAVOLIOVirtualizationReadinessFinding)()).Where(Function(finding) finding IsNot Nothing).ToList())
        End Sub

        Friend ReadOnly Property RequestedPassCount As Integer
        Friend ReadOnly Property Probe As DRAVOLIODataGridRenderInvalidationCoalescingProbeResult
        Friend ReadOnly Property NoRenderPhaseInvalidationForwarded As Boolean
        Friend ReadOnly Property OutsideRenderInvalidationStillForwarded As Boolean
        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)

        ''' <summary>Resize passes whose one invalidation request was absorbed.</summary>
        Friend ReadOnly Property ResizePassCount As Integer
            Get
                Return If(Probe Is Nothing, 0, Probe.ResizePassCount)
            End Get
        End Property

        ''' <summary>Scroll passes whose one invalidation request was absorbed.</summary>
        Friend ReadOnly Property ScrollPassCount As Integer
            Get
                Return If(Probe Is Nothing, 0, Probe.ScrollPassCount)
            End Get
        End Property

        ''' <summary>
        ''' No error finding, every requested pass coalesced exactly one request, no render scope
        ''' left open, nothing forwarded during render and the outside request forwarded.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Not Findings.Any(Function(finding) finding.Severity = DRAVOLIOVirtualizationFindingSeverity.Error) AndAlso
                    Probe IsNot Nothing AndAlso
                    RequestedPassCount > 0 AndAlso
                    ResizePassCount + ScrollPassCount = RequestedPassCount AndAlso
                    Probe.MaxCoalescedRequestsPerPass <= 1 AndAlso
                    Not Probe.HasActiveRenderScopeAfterProbe AndAlso
                    NoRenderPhaseInvalidationForwarded AndAlso
                    OutsideRenderInvalidationStillForwarded
            End Get
        End Property

    End Class

End Namespace
