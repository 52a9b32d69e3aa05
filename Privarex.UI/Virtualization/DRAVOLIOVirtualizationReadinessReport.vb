' Holds the outcome of a virtualization readiness check: the inputs checked and a list of coded
' findings, each with a severity. The report stores the numeric inputs and strategy exactly as
' given. It keeps a fixed copy of the non-null findings and derives readiness only from whether
' any finding has Error severity.
Imports System.Collections.ObjectModel

Namespace Virtualization

    Friend NotInheritable Class DRAVOLIOVirtualizationReadinessFinding

        Friend Sub New(code As String, message As String, severity As DRAVOLIOVirtualizationFindingSeverity)
            ' A Nothing code or message becomes an empty string. The severity is stored unchecked.
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
            Me.Severity = severity
        End Sub

        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property Severity As DRAVOLIOVirtualizationFindingSeverity

    End Class

    Friend NotInheritable Class DRAVOLIOVirtualizationReadinessReport

        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)

        Friend Sub New(itemCount As Integer,
                       estimatedItemExtentPx As Single,
                       overscanItemCount As Integer,
                       findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding),
                       Optional extentStrategy As DRAVOLIOVirtualizationExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)

            ' These values are stored as given with no clamping, so negative counts or extents
            ' pass through unchanged.
            Me.ItemCount = itemCount
            Me.EstimatedItemExtentPx = estimatedItemExtentPx
            Me.OverscanItemCount = overscanItemCount
            Me.ExtentStrategy = extentStrategy
            ' A Nothing sequence becomes empty and Nothing entries are dropped. ToArray copies the
            ' findings, so later changes to the source sequence do not show in Findings.
            _findings = New ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)((If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)())).
                Where(Function(finding) finding IsNot Nothing).
                ToArray())
        End Sub

        Friend ReadOnly Property ItemCount As Integer
        Friend ReadOnly Property EstimatedItemExtentPx As Single
        Friend ReadOnly Property OverscanItemCount As Integer
        Friend ReadOnly Property ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy
        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Warnings or other non-Error severities do not block readiness. An empty findings
                ' list is therefore ready.
                Return Not _findings.Any(Function(finding) finding.Severity = DRAVOLIOVirtualizationFindingSeverity.[Error])
            End Get
        End Property

    End Class

End Namespace
