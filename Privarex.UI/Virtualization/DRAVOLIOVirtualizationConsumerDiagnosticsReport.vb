' Bundles the diagnostic contexts and codes that a virtualization consumer must publish with the
' ones it actually published, plus three readiness flags and a fault snapshot, into one read-only
' result. Each string list is normalized once in the constructor, so the comparison properties
' work on trimmed, non-blank, duplicate-free values. IsReady is true only when every flag holds,
' both required lists are non-empty and fully covered by their published counterparts, and the
' fault snapshot reports at least one fault.
Imports System.Collections.ObjectModel

Namespace Virtualization

Friend NotInheritable Class DRAVOLIOVirtualizationConsumerDiagnosticsReport

    ''' <summary>
    ''' Each list keeps the first occurrence of each distinct trimmed value in input order, and is
    ''' fixed after construction.
    ''' </summary>
    Private ReadOnly _requiredDiagnosticContexts As ReadOnlyCollection(Of String)
    Private ReadOnly _publishedDiagnosticContexts As ReadOnlyCollection(Of String)
    Private ReadOnly _requiredDiagnosticCodes As ReadOnlyCollection(Of String)
    Private ReadOnly _publishedDiagnosticCodes As ReadOnlyCollection(Of String)

    ''' <summary>
    ''' All four sequences may be Nothing or hold Nothing or blank entries. NormalizeDistinct turns
    ''' them into possibly empty lists, so no property below has to handle null. The fault report
    ''' argument is stored as given and may be Nothing.
    ''' </summary>
    Friend Sub New(requiredDiagnosticContexts As IEnumerable(Of String),
                   publishedDiagnosticContexts As IEnumerable(Of String),
                   requiredDiagnosticCodes As IEnumerable(Of String),
                   publishedDiagnosticCodes As IEnumerable(Of String),
                   strictModeThrowsOnSwallowedFault As Boolean,
                   hasRenderFallbackContext As Boolean,
                   hasInputBoundaryContext As Boolean,
                   structuredFaultReport As DRAVOLIOVirtualizationConsumerFaultDiagnosticReport)
        _requiredDiagnosticContexts = New ReadOnlyCollection(Of String)(NormalizeDistinct(requiredDiagnosticContexts))
        _publishedDiagnosticContexts = New ReadOnlyCollection(Of String)(NormalizeDistinct(publishedDiagnosticContexts))
        _requiredDiagnosticCodes = New ReadOnlyCollection(Of String)(NormalizeDistinct(requiredDiagnosticCodes))
        _publishedDiagnosticCodes = New ReadOnlyCollection(Of String)(NormalizeDistinct(publishedDiagnosticCodes))
        Me.StrictModeThrowsOnSwallowedFault = strictModeThrowsOnSwallowedFault
        Me.HasRenderFallbackContext = hasRenderFallbackContext
        Me.HasInputBoundaryContext = hasInputBoundaryContext
        Me.StructuredFaultReport = structuredFaultReport
    End Sub

    Friend ReadOnly Property RequiredDiagnosticContexts As IReadOnlyList(Of String)
        Get
            Return _requiredDiagnosticContexts
        End Get
    End Property

    Friend ReadOnly Property PublishedDiagnosticContexts As IReadOnlyList(Of String)
        Get
            Return _publishedDiagnosticContexts
        End Get
    End Property

    Friend ReadOnly Property RequiredDiagnosticCodes As IReadOnlyList(Of String)
        Get
            Return _requiredDiagnosticCodes
        End Get
    End Property

    Friend ReadOnly Property PublishedDiagnosticCodes As IReadOnlyList(Of String)
        Get
            Return _publishedDiagnosticCodes
        End Get
    End Property

    ''' <summary>
    ''' The counts are taken after normalization, so duplicates and blanks are not counted. For
    ''' example, {" A", "A", ""} gives 1.
    ''' </summary>
    Friend ReadOnly Property RequiredDiagnosticContextCount As Integer
        Get
            Return _requiredDiagnosticContexts.Count
        End Get
    End Property

    Friend ReadOnly Property PublishedDiagnosticContextCount As Integer
        Get
            Return _publishedDiagnosticContexts.Count
        End Get
    End Property

    Friend ReadOnly Property RequiredDiagnosticCodeCount As Integer
        Get
            Return _requiredDiagnosticCodes.Count
        End Get
    End Property

    Friend ReadOnly Property PublishedDiagnosticCodeCount As Integer
        Get
            Return _publishedDiagnosticCodes.Count
        End Get
    End Property

    Friend ReadOnly Property StrictModeThrowsOnSwallowedFault As Boolean
    Friend ReadOnly Property HasRenderFallbackContext As Boolean
    Friend ReadOnly Property HasInputBoundaryContext As Boolean
    Friend ReadOnly Property StructuredFaultReport As DRAVOLIOVirtualizationConsumerFaultDiagnosticReport

    ''' <summary>
    ''' An empty required list gives False rather than a vacuous True, so readiness needs at least
    ''' one declared context.
    ''' </summary>
    Friend ReadOnly Property AllRequiredContextsPublished As Boolean
        Get
            If _requiredDiagnosticContexts.Count = 0 Then
                Return False
            End If

            For Each context In _requiredDiagnosticContexts
                ' Contains uses default string equality, which is ordinal and case-sensitive, so
                ' "Render" and "render" do not match. The lookup is a linear scan of the published
                ' list.
                If Not _publishedDiagnosticContexts.Contains(context) Then
                    Return False
                End If
            Next

            Return True
        End Get
    End Property

    Friend ReadOnly Property AllRequiredDiagnosticCodesPublished As Boolean
        Get
            ' The same empty-list rule as for contexts applies: no required codes means not
            ' published.
            If _requiredDiagnosticCodes.Count = 0 Then
                Return False
            End If

            For Each code In _requiredDiagnosticCodes
                If Not _publishedDiagnosticCodes.Contains(code) Then
                    Return False
                End If
            Next

            Return True
        End Get
    End Property

    ''' <summary>
    ''' A report with FaultCount 0 counts as absent here, just like Nothing.
    ''' </summary>
    Friend ReadOnly Property HasStructuredFaultReport As Boolean
        Get
            Return StructuredFaultReport IsNot Nothing AndAlso
                   StructuredFaultReport.HasFaults
        End Get
    End Property

    Friend ReadOnly Property IsReady As Boolean
        Get
            ' AndAlso stops at the first False, so the loops in the two "all published" checks run
            ' only when all three flags are already True.
            Return StrictModeThrowsOnSwallowedFault AndAlso
                   HasRenderFallbackContext AndAlso
                   HasInputBoundaryContext AndAlso
                   AllRequiredContextsPublished AndAlso
                   AllRequiredDiagnosticCodesPublished AndAlso
                   HasStructuredFaultReport
        End Get
    End Property

    ''' <summary>
    ''' Example: {" x ", Nothing, "x", "y", "  "} becomes ["x", "y"]. Dedup is ordinal, and Contains
    ''' on the list makes it quadratic in input size.
    ''' </summary>
    Private Shared Function NormalizeDistinct(values As IEnumerable(Of String)) As List(Of String)
        Dim normalized As New List(Of String)()
        If values Is Nothing Then
            Return normalized
        End If

        For Each value In values
            ' A Nothing element becomes an empty string and is then rejected by the length check.
            Dim candidate = If(value, String.Empty).Trim()
            If candidate.Length > 0 AndAlso Not normalized.Contains(candidate) Then
                normalized.Add(candidate)
            End If
        Next

        Return normalized
    End Function

End Class

End Namespace
