' Holds the result of a control-system flow closure audit: a report name and id, three constant
' assertion flags, a summary, and an immutable list of per-system entries. Strings are trimmed and
' nulls turn into empty strings at construction, and null entries are dropped. Derived properties
' count closed entries, reject duplicate system names, and check that seven required names are
' present; ReadyForControlSystemFlowClosure combines all of these into one verdict.
Imports System.Collections.ObjectModel

Namespace Foundation
Friend NotInheritable Class DRAVOLIOControlSystemFlowClosureReport

    ''' <summary>
    ''' Fixed once in the constructor and exposed read-only. It wraps a list built inside this
    ''' class, so later changes to the caller's sequence do not reach the report.
    ''' </summary>
    Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOControlSystemFlowClosureEntry)
    Private _ReportName As String
    Private _ReportId As String
    Private _HasNoPublicApiExpansion As Boolean
    Private _HasNoWrapperAdapterBridgePath As Boolean
    Private _HasNoParallelSystemPath As Boolean
    Private _Summary As String

    Friend Sub New(reportName As String,
                   reportId As String,
                   entries As IEnumerable(Of DRAVOLIOControlSystemFlowClosureEntry),
                   hasNoPublicApiExpansion As Boolean,
                   hasNoWrapperAdapterBridgePath As Boolean,
                   hasNoParallelSystemPath As Boolean,
                   summary As String)
        ' Null becomes empty and surrounding whitespace is trimmed, so the Length > 0 checks in
        ' the readiness property reject both null and blank names or ids.
        _ReportName = Normalize(reportName)
        _ReportId = Normalize(reportId)
        _entries = New ReadOnlyCollection(Of DRAVOLIOControlSystemFlowClosureEntry)(NormalizeEntries(entries))
        _HasNoPublicApiExpansion = hasNoPublicApiExpansion
        _HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePath
        _HasNoParallelSystemPath = hasNoParallelSystemPath
        _Summary = Normalize(summary)
    End Sub

    Friend ReadOnly Property ReportName As String
        Get
            Return _ReportName
        End Get
    End Property

    Friend ReadOnly Property ReportId As String
        Get
            Return _ReportId
        End Get
    End Property

    Friend ReadOnly Property HasNoPublicApiExpansion As Boolean
        Get
            Return _HasNoPublicApiExpansion
        End Get
    End Property

    Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean
        Get
            Return _HasNoWrapperAdapterBridgePath
        End Get
    End Property

    Friend ReadOnly Property HasNoParallelSystemPath As Boolean
        Get
            Return _HasNoParallelSystemPath
        End Get
    End Property

    Friend ReadOnly Property Summary As String
        Get
            Return _Summary
        End Get
    End Property

    Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOControlSystemFlowClosureEntry)
        Get
            Return _entries
        End Get
    End Property

    Friend ReadOnly Property EntryCount As Integer
        Get
            Return _entries.Count
        End Get
    End Property

    ''' <summary>
    ''' Re-counted on every read, using each entry's own IsClosed value.
    ''' </summary>
    Friend ReadOnly Property ClosedEntryCount As Integer
        Get
            Return _entries.Where(Function(entry) entry IsNot Nothing AndAlso entry.IsClosed).Count()
        End Get
    End Property

    ''' <summary>
    ''' Compares names ignoring case, so "MotionSystem" and "motionsystem" count as duplicates. It
    ''' returns False on the first repeat it finds.
    ''' </summary>
    Friend ReadOnly Property HasNoDuplicateSystems As Boolean
        Get
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each entry As DRAVOLIOControlSystemFlowClosureEntry In _entries
                If entry Is Nothing OrElse Not names.Add(entry.SystemName) Then Return False
            Next

            Return True
        End Get
    End Property

    ''' <summary>
    ''' These seven names must match the names the audit passes to CreateClosedEntry character for
    ''' character, apart from case. Renaming a system on either side makes coverage fail.
    ''' </summary>
    Friend ReadOnly Property HasRequiredSystemCoverage As Boolean
        Get
            Return ContainsSystem("DataBindingSystem") _
                AndAlso ContainsSystem("CommandActionSystem") _
                AndAlso ContainsSystem("FormValidationSystem") _
                AndAlso ContainsSystem("MotionSystem") _
                AndAlso ContainsSystem("Localization/RTL System") _
                AndAlso ContainsSystem("FloatRuntime System") _
                AndAlso ContainsSystem("Theme/Surface System")
        End Get
    End Property

    ''' <summary>
    ''' All conditions must hold. For example, with seven entries of which six are closed,
    ''' ClosedEntryCount is 6 while EntryCount is 7, so the result is False even though coverage and
    ''' the flags pass.
    ''' </summary>
    Friend ReadOnly Property ReadyForControlSystemFlowClosure As Boolean
        Get
            Return EntryCount >= 7 _
                AndAlso ClosedEntryCount = EntryCount _
                AndAlso HasNoDuplicateSystems _
                AndAlso HasRequiredSystemCoverage _
                AndAlso HasNoPublicApiExpansion _
                AndAlso HasNoWrapperAdapterBridgePath _
                AndAlso HasNoParallelSystemPath _
                AndAlso ReportName.Length > 0 _
                AndAlso ReportId.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' The query is trimmed first, so " MotionSystem " still matches an entry named MotionSystem,
    ''' while a null or blank query always returns False.
    ''' </summary>
    Friend Function ContainsSystem(systemName As String) As Boolean
        Dim normalizedSystemName As String = Normalize(systemName)
        If normalizedSystemName.Length = 0 Then Return False

        Return _entries.Any(Function(entry) entry IsNot Nothing AndAlso
                                             String.Equals(entry.SystemName, normalizedSystemName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' A null sequence gives an empty list rather than an error, which in turn fails EntryCount
    ''' &gt;= 7.
    ''' </summary>
    Private Shared Function NormalizeEntries(values As IEnumerable(Of DRAVOLIOControlSystemFlowClosureEntry)) As List(Of DRAVOLIOControlSystemFlowClosureEntry)
        Dim result As New List(Of DRAVOLIOControlSystemFlowClosureEntry)

        If values Is Nothing Then Return result

        For Each entry As DRAVOLIOControlSystemFlowClosureEntry In values
            If entry IsNot Nothing Then result.Add(entry)
        Next

        Return result
    End Function

    Private Shared Function Normalize(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

End Class
End Namespace
