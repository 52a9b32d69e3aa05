' Collects the counts from an element closure audit together with its findings, and derives error
' and warning tallies, a closed or open verdict, and display lines. The constructor clamps each
' count at zero and copies the non-null findings into a private list behind a read-only wrapper,
' so later changes to the caller's collection do not affect the report. IsClosed, Summary and the
' detail builders read severity tallies that are recounted from the findings on every access.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Globalization
Imports System.Collections.ObjectModel

Namespace Layout

    ''' <summary>
    ''' Aggregate Size/Layout element closure report for the current production flyout/shape form set.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutElementClosureReport
        ''' <summary>
        ''' Wraps a list that only this instance holds, so the findings cannot change after
        ''' construction.
        ''' </summary>
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOSizeLayoutElementClosureFinding)
        Private _DescriptorCount As Integer
        Private _ControlDescriptorCount As Integer
        Private _ResponsiveItemCount As Integer
        Private _ExtraResponsiveProofCount As Integer

        ''' <summary>
        ''' A negative count is stored as 0, for example -3 becomes 0. A null findings sequence
        ''' gives an empty list.
        ''' </summary>
        Friend Sub New(descriptorCount As Integer, controlDescriptorCount As Integer, responsiveItemCount As Integer, extraResponsiveProofCount As Integer, findings As IEnumerable(Of DRAVOLIOSizeLayoutElementClosureFinding))
            _DescriptorCount = Math.Max(0, descriptorCount)
            _ControlDescriptorCount = Math.Max(0, controlDescriptorCount)
            _ResponsiveItemCount = Math.Max(0, responsiveItemCount)
            _ExtraResponsiveProofCount = Math.Max(0, extraResponsiveProofCount)

            Dim list As New List(Of DRAVOLIOSizeLayoutElementClosureFinding)()
            If findings IsNot Nothing Then
                For Each finding As DRAVOLIOSizeLayoutElementClosureFinding In findings
                    If finding IsNot Nothing Then list.Add(finding)
                Next
            End If
            _findings = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutElementClosureFinding)(list)
        End Sub

        Friend ReadOnly Property DescriptorCount As Integer
            Get
                Return _DescriptorCount
            End Get
        End Property

        Friend ReadOnly Property ControlDescriptorCount As Integer
            Get
                Return _ControlDescriptorCount
            End Get
        End Property

        Friend ReadOnly Property ResponsiveItemCount As Integer
            Get
                Return _ResponsiveItemCount
            End Get
        End Property

        Friend ReadOnly Property ExtraResponsiveProofCount As Integer
            Get
                Return _ExtraResponsiveProofCount
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOSizeLayoutElementClosureFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property FindingCount As Integer
            Get
                Return Findings.Count
            End Get
        End Property

        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutElementClosureFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutElementClosureFindingSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' Warnings and ExtraResponsiveProofCount do not affect the verdict. For example, 10
        ''' descriptors, 4 control descriptors, 10 responsive items and 0 errors gives True, while 9
        ''' responsive items gives False. With 0 descriptors the report is never closed.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return DescriptorCount > 0 AndAlso ControlDescriptorCount > 0 AndAlso ResponsiveItemCount >= DescriptorCount AndAlso ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                ' Uses invariant culture, so the numbers print the same under any locale. Info
                ' findings and the extra proof count are not shown.
                Return "Size/Layout element closure: " + DescriptorCount.ToString(CultureInfo.InvariantCulture) + " descriptor(s), " + ControlDescriptorCount.ToString(CultureInfo.InvariantCulture) + " control descriptor(s), " + ResponsiveItemCount.ToString(CultureInfo.InvariantCulture) + " responsive item(s), " + ErrorCount.ToString(CultureInfo.InvariantCulture) + " error(s), " + WarningCount.ToString(CultureInfo.InvariantCulture) + " warning(s)."
            End Get
        End Property

        ''' <summary>
        ''' A maxCount of zero or below still allows one line. The limit is checked after each add,
        ''' so the list stops at exactly the limit. Info findings are included. For example,
        ''' maxCount 3 with 5 findings gives the first 3.
        ''' </summary>
        Friend Function CreateFindingDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim details As New List(Of String)()
            Dim limit As Integer = Math.Max(1, maxCount)
            For Each finding As DRAVOLIOSizeLayoutElementClosureFinding In Findings
                If finding Is Nothing Then Continue For
                details.Add(finding.ToString())
                If details.Count >= limit Then Exit For
            Next
            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' Starts with five fixed lines and then appends non-Info findings in order. The limit is
        ''' checked before each add, so there are at most 16 lines, which leaves room for up to 11
        ''' findings.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim details As New List(Of String)() From {
                Summary,
                "Registry route: DRAVOLIOComponentRegistry.Components is the single source of component identity.",
                "Measurement route: every registered DRAVOLIOControlBase descriptor must implement IMASIntrinsicSizeContract.",
                "Composition fallback route: every registered DRAVOLIOControlBase descriptor must implement Friend-only IMASLayoutParticipant.",
                "Responsive route: every descriptor must have a matching DRAVOLIOResponsiveLayoutConsumptionAudit item; extra family proof items are monitored, not alternate registries."
            }

            For Each finding As DRAVOLIOSizeLayoutElementClosureFinding In Findings
                If finding Is Nothing OrElse finding.Severity = DRAVOLIOSizeLayoutElementClosureFindingSeverity.Info Then Continue For
                If details.Count >= 16 Then Exit For
                details.Add(finding.ToString())
            Next

            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' Scans the whole list on each call, so every use of ErrorCount or WarningCount recounts
        ''' from scratch.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIOSizeLayoutElementClosureFindingSeverity) As Integer
            Dim count As Integer = 0
            For Each finding As DRAVOLIOSizeLayoutElementClosureFinding In Findings
                If finding IsNot Nothing AndAlso finding.Severity = severity Then count += 1
            Next
            Return count
        End Function
    End Class

End Namespace
