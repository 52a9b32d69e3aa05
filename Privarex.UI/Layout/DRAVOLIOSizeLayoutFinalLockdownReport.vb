' Collects lockdown findings, each tagged with a severity, a surface, a code and a message, and
' summarizes them by severity. The constructor drops null findings and freezes the rest in a
' read-only collection. The counts are recomputed by scanning on every read.
' IsReadyForSdkSellability depends only on the Error count, so warnings and info findings never
' block it.
Imports System.Collections.ObjectModel

Namespace Layout

    Friend NotInheritable Class DRAVOLIOSizeLayoutLockdownFinding
        Friend ReadOnly Property Severity As DRAVOLIOSizeLayoutLockdownFindingSeverity
        Friend ReadOnly Property Surface As DRAVOLIOSizeLayoutLockdownSurface
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property Detail As String

        ''' <summary>
        ''' Detail is optional and defaults to an empty string. Nulls passed for code, message or
        ''' detail are also turned into String.Empty.
        ''' </summary>
        Friend Sub New(ByVal severity As DRAVOLIOSizeLayoutLockdownFindingSeverity,
                       ByVal surface As DRAVOLIOSizeLayoutLockdownSurface,
                       ByVal code As String,
                       ByVal message As String,
                       Optional ByVal detail As String = "")
            Me.Severity = severity
            Me.Surface = surface
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
            Me.Detail = If(detail, String.Empty)
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOSizeLayoutLockdownReport
        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutLockdownFinding)

        Friend Sub New(ByVal findings As IEnumerable(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' Null findings are skipped, so they neither count toward any severity nor appear in
            ' Findings. A Nothing sequence produces an empty report that is ready, with zero
            ' errors.
            Dim ls_Findings = New List(Of DRAVOLIOSizeLayoutLockdownFinding)
            If findings IsNot Nothing Then
                For Each ls_Finding In findings
                    If ls_Finding IsNot Nothing Then ls_Findings.Add(ls_Finding)
                Next
            End If
            _findings = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutLockdownFinding)(ls_Findings)
        End Sub

        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutLockdownFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property TotalFindings As Integer
            Get
                Return _findings.Count
            End Get
        End Property

        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutLockdownFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutLockdownFindingSeverity.Warning)
            End Get
        End Property

        Friend ReadOnly Property InfoCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutLockdownFindingSeverity.Info)
            End Get
        End Property

        Friend ReadOnly Property IsReadyForSdkSellability As Boolean
            Get
                ' For example, 0 errors with 3 warnings and 2 info findings gives True. A single
                ' Error makes it False, whatever else the report contains.
                Return ErrorCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Linear scan per call, so ErrorCount, WarningCount and InfoCount each walk the whole list
        ''' separately.
        ''' </summary>
        Private Function CountBySeverity(ByVal severity As DRAVOLIOSizeLayoutLockdownFindingSeverity) As Integer
            Dim ls_Count = 0
            For Each ls_Finding In _findings
                If ls_Finding.Severity = severity Then ls_Count += 1
            Next
            Return ls_Count
        End Function
    End Class

End Namespace
