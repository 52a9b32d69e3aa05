' Classifies a count of direct root controls against fixed thresholds and builds the diagnostic
' texts for a high count or a blocked admission. Negative counts are treated as zero before every
' comparison. The thresholds rise from a warning level of 512 through a supported stress ceiling
' of 1000 and a large-content level of 10000 to a bulk level of 100000. The large-content level
' chooses the misuse code and also decides blocking. A separate report type holds probe and error
' counts with trimmed detail lines, and it derives a verified flag and a summary from them.
Option Strict On
Option Explicit On

Imports System.Globalization

Namespace Controls

    Friend NotInheritable Class DRAVOLIOControlsLayerScalabilityPolicy

        ''' <summary>
        ''' At or above this count, the warning check returns True and BuildDiagnosticDetail returns
        ''' non-empty text.
        ''' </summary>
        Friend Const RetainedDirectControlsWarningThreshold As Integer = 512
        ''' <summary>
        ''' Inclusive upper bound of the supported stress range 1..1000.
        ''' </summary>
        Friend Const RetainedDirectControlsSupportedStressCount As Integer = 1000
        Friend Const LargeRepeatedContentThreshold As Integer = 10000
        Friend Const UnsupportedBulkDirectControlsCount As Integer = 100000

        Friend Const RetainedDirectControlsWarningCode As String =
            "DRAVOLIOControlsLayer.RetainedDirectControlsHighCount"

        Friend Const RetainedDirectControlsMisuseCode As String =
            "DRAVOLIOControlsLayer.RetainedDirectControlsVirtualizedScaleMisuse"

        Friend Const RetainedDirectControlsMutationBlockedCode As String =
            "DRAVOLIOControlsLayer.RetainedDirectControlsMutationBlocked"

        Private Sub New()
        End Sub

        Friend Shared Function ShouldWarnRetainedDirectControls(controlCount As Integer) As Boolean
            Return NormalizeCount(controlCount) >= RetainedDirectControlsWarningThreshold
        End Function

        ''' <summary>
        ''' Zero, and any negative count after normalizing, is not a supported count; 1000 is
        ''' supported and 1001 is not.
        ''' </summary>
        Friend Shared Function IsSupportedRetainedStressCount(controlCount As Integer) As Boolean
            Dim normalized As Integer = NormalizeCount(controlCount)
            Return normalized > 0 AndAlso normalized <= RetainedDirectControlsSupportedStressCount
        End Function

        Friend Shared Function IsLargeRepeatedContentScale(controlCount As Integer) As Boolean
            Return NormalizeCount(controlCount) >= LargeRepeatedContentThreshold
        End Function

        Friend Shared Function IsUnsupportedBulkDirectControlsCount(controlCount As Integer) As Boolean
            Return NormalizeCount(controlCount) >= UnsupportedBulkDirectControlsCount
        End Function

        ''' <summary>
        ''' Uses the large-content threshold, so 9999 is allowed and 10000 is blocked.
        ''' </summary>
        Friend Shared Function ShouldBlockBeforeRetainedDirectMutation(controlCountAfterAdmission As Integer) As Boolean
            Return NormalizeCount(controlCountAfterAdmission) >= LargeRepeatedContentThreshold
        End Function

        ''' <summary>
        ''' Counts are formatted with the invariant culture, so the text does not vary with the
        ''' thread culture.
        ''' </summary>
        Friend Shared Function BuildMutationBlockedDetail(controlCountAfterAdmission As Integer) As String
            Dim normalized As Integer = NormalizeCount(controlCountAfterAdmission)

            ' The audit searches this text for "Action=BlockedBeforeControlsLayerMutation",
            ' "DRAVOLIOVirtualizedItemsSystem" and "10k/100k", so rewording these fragments fails the
            ' audit.
            Return _
                RetainedDirectControlsMutationBlockedCode &
                ": ControlsLayer rejected retained direct-control admission before mutating the layer " &
                "because the requested root count is a large repeated-content scale. " &
                "Requested direct root count=" & normalized.ToString(CultureInfo.InvariantCulture) & "; " &
                "supported retained stress proof=" &
                RetainedDirectControlsSupportedStressCount.ToString(CultureInfo.InvariantCulture) & "; " &
                "large repeated content threshold=" &
                LargeRepeatedContentThreshold.ToString(CultureInfo.InvariantCulture) & "; " &
                "unsupported bulk threshold=" &
                UnsupportedBulkDirectControlsCount.ToString(CultureInfo.InvariantCulture) & "; " &
                "Action=BlockedBeforeControlsLayerMutation; VirtualizationOwner=DataOrVirtualizationSurface; " &
                "Recommendation=Use DRAVOLIODataGrid, DRAVOLIOListView, DRAVOLIOListBox, or another Privarex UI surface backed by " &
                "DRAVOLIOVirtualizedItemsSystem for 10k/100k repeated items."
        End Function

        Friend Shared Function BuildDiagnosticDetail(controlCount As Integer) As String
            Dim normalized As Integer = NormalizeCount(controlCount)
            ' An empty string means no diagnostic; 511 gives empty text and 512 does not.
            If normalized < RetainedDirectControlsWarningThreshold Then Return String.Empty

            ' 600 selects the warning code and 12000 selects the misuse code; the bulk threshold
            ' is not consulted here.
            Dim code As String =
                If(IsLargeRepeatedContentScale(normalized),
                   RetainedDirectControlsMisuseCode,
                   RetainedDirectControlsWarningCode)

            ' The audit requires "DRAVOLIOVirtualizedItemsSystem", "DRAVOLIODataGrid" and "DRAVOLIOListView" to
            ' appear in this text.
            Return _
                code &
                ": ControlsLayer is a retained direct-control layer, not a virtualization owner. " &
                "Current direct root count=" & normalized.ToString(CultureInfo.InvariantCulture) & "; " &
                "supported retained stress proof=" &
                RetainedDirectControlsSupportedStressCount.ToString(CultureInfo.InvariantCulture) & "; " &
                "large repeated content threshold=" &
                LargeRepeatedContentThreshold.ToString(CultureInfo.InvariantCulture) & ". " &
                "Use DRAVOLIODataGrid, DRAVOLIOListView, DRAVOLIOListBox, or another Privarex UI surface backed by " &
                "DRAVOLIOVirtualizedItemsSystem for 10k/100k repeated items."
        End Function

        ''' <summary>
        ''' Fixed text that depends on no count.
        ''' </summary>
        Friend Shared Function BuildOwnershipSummary() As String
            Return _
                "ControlsLayer is retained and traversal-based for direct DRAVOLIO controls; " &
                "1k is the bounded retained stress proof, while 10k/100k repeated items belong to " &
                "DRAVOLIOVirtualizedItemsSystem-backed data/list owners."
        End Function

        ''' <summary>
        ''' Clamps negatives to zero, so -5 is never a warning, never a supported stress count, and
        ''' appears as 0 in the texts.
        ''' </summary>
        Private Shared Function NormalizeCount(controlCount As Integer) As Integer
            If controlCount < 0 Then Return 0
            Return controlCount
        End Function

    End Class

    ''' <summary>
    ''' Holds an audit result that cannot change after construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOControlsLayerScalabilityAuditReport

        Private ReadOnly _details As System.Collections.ObjectModel.ReadOnlyCollection(Of String)

        Friend Sub New(probeCount As Integer,
                       errorCount As Integer,
                       details As IEnumerable(Of String))
            ' Negative counts clamp to zero.
            _ProbeCount = Math.Max(0, probeCount)
            _ErrorCount = Math.Max(0, errorCount)

            Dim items As New List(Of String)()
            If details IsNot Nothing Then
                For Each item In details
                    ' Blank or whitespace-only lines are dropped and the rest are trimmed; a null
                    ' sequence gives an empty Details collection.
                    If Not String.IsNullOrWhiteSpace(item) Then items.Add(item.Trim())
                Next
            End If
            ' The list is local and only this read-only wrapper exposes it, so the details cannot
            ' be changed after construction.
            _details = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(items)
        End Sub

        Friend ReadOnly Property ProbeCount As Integer

        Friend ReadOnly Property ErrorCount As Integer

        Friend ReadOnly Property IsVerified As Boolean
            Get
                ' A report with zero probes is not verified, even when it has zero errors.
                Return ProbeCount > 0 AndAlso ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Details As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
            Get
                Return _details
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                If IsVerified Then
                    Return ProbeCount.ToString(CultureInfo.InvariantCulture) &
                           " retained ControlsLayer scalability probe(s) passed; direct controls remain " &
                           "retained traversal, 1k stress is bounded evidence, and 10k/100k repeated content " &
                           "is routed to DRAVOLIOVirtualizedItemsSystem-backed owners."
                End If

                ' The unverified text also covers the zero-probe case, for example "0 retained
                ' ControlsLayer scalability error(s) were found across 0 probe(s)."
                Return ErrorCount.ToString(CultureInfo.InvariantCulture) &
                       " retained ControlsLayer scalability error(s) were found across " &
                       ProbeCount.ToString(CultureInfo.InvariantCulture) & " probe(s)."
            End Get
        End Property

    End Class

End Namespace
