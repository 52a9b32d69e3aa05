Option Strict On
Option Explicit On

Namespace Output

    ''' <summary>
    ''' One entry of the Output capability catalog: an artifact kind in one format, its status and
    ''' the targets it can be written to.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputCapability

        ''' <summary>
        ''' Trimmed identifier; never Nothing. The catalog's lookups match on artifact kind and
        ''' format, not on this id.
        ''' </summary>
        Private ReadOnly _capabilityId As String
        Private ReadOnly _name As String
        ''' <summary>
        ''' Together with _format this is the pair the catalog's Find matches on. If two entries
        ''' share the same pair, the first one in catalog order wins.
        ''' </summary>
        Private ReadOnly _artifactKind As DRAVOLIOOutputArtifactKind
        Private ReadOnly _format As DRAVOLIOOutputFormat
        ''' <summary>
        ''' Drives the catalog's status counts and CanExport. Only Supported makes an entry
        ''' exportable; Declared and NotAvailable entries are still found by lookups.
        ''' </summary>
        Private ReadOnly _status As DRAVOLIOOutputCapabilityStatus
        Private ReadOnly _description As String
        ''' <summary>
        ''' Trimmed. The catalog's GetDefaultFileName returns it whatever the status is, so it may
        ''' be empty when none was given.
        ''' </summary>
        Private ReadOnly _defaultFileName As String
        ''' <summary>
        ''' These three private flags are read only by TargetSummary. Nothing in the request or
        ''' catalog code checks a target's kind against them.
        ''' </summary>
        Private ReadOnly _supportsMemoryTarget As Boolean
        Private ReadOnly _supportsFileTarget As Boolean
        Private ReadOnly _supportsDirectoryTarget As Boolean

        ''' <summary>
        ''' Each text argument is turned from Nothing into an empty string and then trimmed, so the
        ''' string properties always return a value. Enum and Boolean arguments are stored as given,
        ''' with no range check.
        ''' </summary>
        Friend Sub New(capabilityId As String, name As String, artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, status As DRAVOLIOOutputCapabilityStatus, description As String, defaultFileName As String, supportsMemoryTarget As Boolean, supportsFileTarget As Boolean, supportsDirectoryTarget As Boolean)
            _capabilityId = If(capabilityId, String.Empty).Trim()
            _name = If(name, String.Empty).Trim()
            _artifactKind = artifactKind
            _format = format
            _status = status
            _description = If(description, String.Empty).Trim()
            _defaultFileName = If(defaultFileName, String.Empty).Trim()
            _supportsMemoryTarget = supportsMemoryTarget
            _supportsFileTarget = supportsFileTarget
            _supportsDirectoryTarget = supportsDirectoryTarget
        End Sub

        Public ReadOnly Property CapabilityId As String
            Get
                Return _capabilityId
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property ArtifactKind As DRAVOLIOOutputArtifactKind
            Get
                Return _artifactKind
            End Get
        End Property

        Public ReadOnly Property Format As DRAVOLIOOutputFormat
            Get
                Return _format
            End Get
        End Property

        Public ReadOnly Property Status As DRAVOLIOOutputCapabilityStatus
            Get
                Return _status
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property DefaultFileName As String
            Get
                Return _defaultFileName
            End Get
        End Property

        ''' <summary>
        ''' The supported targets joined with "+", for example "Memory+File+Directory", or "None".
        ''' </summary>
        Public ReadOnly Property TargetSummary As String
            Get
                ' Targets are always added in the fixed order Memory, File, Directory. For
                ' example, Memory and Directory alone give "Memory+Directory". The words come from
                ' the enum's ToString, so renaming an enum member changes this text.
                Dim targets As New List(Of String)()
                If _supportsMemoryTarget Then targets.Add(DRAVOLIOOutputTargetKind.Memory.ToString())
                If _supportsFileTarget Then targets.Add(DRAVOLIOOutputTargetKind.File.ToString())
                If _supportsDirectoryTarget Then targets.Add(DRAVOLIOOutputTargetKind.Directory.ToString())
                ' With all three flags off, String.Join would give an empty string, so "None" is
                ' returned instead.
                Return If(targets.Count = 0, "None", String.Join("+", targets))
            End Get
        End Property

    End Class

End Namespace
