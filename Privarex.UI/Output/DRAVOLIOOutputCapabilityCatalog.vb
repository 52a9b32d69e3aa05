Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace Output

    ''' <summary>
    ''' The capabilities an Output route offers, in catalog order, with their counts by status.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputCapabilityCatalog

        Private ReadOnly _routeName As String
        ''' <summary>
        ''' A read-only wrapper over a list built privately in the constructor. Later changes to the
        ''' caller's sequence do not reach the catalog.
        ''' </summary>
        Private ReadOnly _capabilities As IReadOnlyList(Of DRAVOLIOOutputCapability)

        ''' <summary>
        ''' The sequence is enumerated once. Nothing yields an empty catalog. Null entries are
        ''' dropped, while order and duplicates are kept as given.
        ''' </summary>
        Friend Sub New(routeName As String, capabilities As IEnumerable(Of DRAVOLIOOutputCapability))
            _routeName = If(routeName, String.Empty).Trim()
            Dim items As New List(Of DRAVOLIOOutputCapability)()
            If capabilities IsNot Nothing Then
                For Each capability As DRAVOLIOOutputCapability In capabilities
                    If capability IsNot Nothing Then items.Add(capability)
                Next
            End If
            _capabilities = New ReadOnlyCollection(Of DRAVOLIOOutputCapability)(items)
        End Sub

        Public ReadOnly Property RouteName As String
            Get
                Return _routeName
            End Get
        End Property

        Public ReadOnly Property Capabilities As IReadOnlyList(Of DRAVOLIOOutputCapability)
            Get
                Return _capabilities
            End Get
        End Property

        ''' <summary>
        ''' Counts every non-null entry. The three status counts add up to this only when every
        ''' entry has one of those three statuses.
        ''' </summary>
        Public ReadOnly Property CapabilityCount As Integer
            Get
                Return _capabilities.Count
            End Get
        End Property

        Public ReadOnly Property SupportedCapabilityCount As Integer
            Get
                ' Each status count is a full scan of the list, so Summary makes four passes over
                ' the catalog.
                Return CountByStatus(DRAVOLIOOutputCapabilityStatus.Supported)
            End Get
        End Property

        Public ReadOnly Property DeclaredCapabilityCount As Integer
            Get
                Return CountByStatus(DRAVOLIOOutputCapabilityStatus.Declared)
            End Get
        End Property

        Public ReadOnly Property NotAvailableCapabilityCount As Integer
            Get
                Return CountByStatus(DRAVOLIOOutputCapabilityStatus.NotAvailable)
            End Get
        End Property

        ''' <summary>
        ''' Closed when the catalog holds entries and every one is either supported or explicitly
        ''' not available, so nothing is merely declared.
        ''' </summary>
        Public ReadOnly Property IsProductCatalogClosed As Boolean
            Get
                ' An empty catalog is not closed even though it has 0 declared entries. With 9
                ' supported, 2 not available and 0 declared the result is True; a single declared
                ' entry makes it False.
                Return CapabilityCount > 0 AndAlso DeclaredCapabilityCount = 0
            End Get
        End Property

        ''' <summary>
        ''' For example "Output capability catalog: 9 supported, 0 declared, 2 not available (11 total)."
        ''' </summary>
        Public ReadOnly Property Summary As String
            Get
                ' Invariant culture keeps the digits the same whatever the thread's culture is.
                Return "Output capability catalog: " & SupportedCapabilityCount.ToString(CultureInfo.InvariantCulture) &
                    " supported, " & DeclaredCapabilityCount.ToString(CultureInfo.InvariantCulture) &
                    " declared, " & NotAvailableCapabilityCount.ToString(CultureInfo.InvariantCulture) &
                    " not available (" & CapabilityCount.ToString(CultureInfo.InvariantCulture) & " total)."
            End Get
        End Property

        ''' <summary>True only for a supported entry of that kind and format.</summary>
        Public Function CanExport(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As Boolean
            ' Find returns the first match only. If an earlier Declared entry has the same kind
            ' and format as a later Supported one, the result is False.
            Dim capability As DRAVOLIOOutputCapability = Find(artifactKind, format)
            Return capability IsNot Nothing AndAlso capability.Status = DRAVOLIOOutputCapabilityStatus.Supported
        End Function

        ''' <summary>The entry's default file name, or an empty string when there is no entry.</summary>
        Public Function GetDefaultFileName(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As String
            Dim capability As DRAVOLIOOutputCapability = Find(artifactKind, format)
            ' Status is not checked here, unlike in CanExport, so a NotAvailable entry still
            ' yields its file name.
            Return If(capability Is Nothing, String.Empty, capability.DefaultFileName)
        End Function

        Private Function Find(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As DRAVOLIOOutputCapability
            ' A linear scan in catalog order that returns the first entry matching both kind and
            ' format, or Nothing when none matches.
            For Each capability As DRAVOLIOOutputCapability In _capabilities
                If capability.ArtifactKind = artifactKind AndAlso capability.Format = format Then
                    Return capability
                End If
            Next
            Return Nothing
        End Function

        Private Function CountByStatus(status As DRAVOLIOOutputCapabilityStatus) As Integer
            Dim count As Integer = 0
            For Each capability As DRAVOLIOOutputCapability In _capabilities
                If capability.Status = status Then count += 1
            Next
            Return count
        End Function

    End Class

End Namespace
