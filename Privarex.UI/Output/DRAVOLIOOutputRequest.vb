Option Strict On
Option Explicit On

Namespace Output

    ''' <summary>
    ''' One export request: what to produce, in which format, where to put it, and with which
    ''' options (Nothing means the defaults).
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputRequest

        Private ReadOnly _artifactKind As DRAVOLIOOutputArtifactKind
        Private ReadOnly _format As DRAVOLIOOutputFormat
        Private ReadOnly _target As DRAVOLIOOutputTarget
        Private ReadOnly _options As DRAVOLIOOutputOptions

        ''' <summary>
        ''' Stores its arguments without any checks. A Nothing target is accepted here and only
        ''' rejected by IsValid, and the kind and format pair is not checked against the capability
        ''' catalog.
        ''' </summary>
        Public Sub New(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, target As DRAVOLIOOutputTarget, options As DRAVOLIOOutputOptions)
            _artifactKind = artifactKind
            _format = format
            _target = target
            _options = options
        End Sub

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

        Public ReadOnly Property Target As DRAVOLIOOutputTarget
            Get
                Return _target
            End Get
        End Property

        Public ReadOnly Property Options As DRAVOLIOOutputOptions
            Get
                Return _options
            End Get
        End Property

        ''' <summary>
        ''' A request needs a target; a File target needs a path and a Directory target a folder.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                ' A missing target is caught first, before Kind is read.
                If _target Is Nothing Then
                    Return False
                End If
                Select Case _target.Kind
                    Case DRAVOLIOOutputTargetKind.Memory
                        ' A Memory target needs no path.
                        Return True
                    Case DRAVOLIOOutputTargetKind.File
                        ' The target's factory already trimmed the path, so a path of only spaces
                        ' is empty here and the request is invalid. Only a non-empty path is
                        ' required; the file is not checked for existence.
                        Return _target.FilePath.Length > 0
                    Case DRAVOLIOOutputTargetKind.Directory
                        Return _target.DirectoryPath.Length > 0
                    ' Any other kind value, such as an integer cast to the enum, makes the request
                    ' invalid.
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Each of these factories fixes the artifact kind while the caller picks the format. The
        ''' pair may therefore be missing from the catalog; CanExport answers that.
        ''' </summary>
        Public Shared Function CapabilityCatalogManifest(format As DRAVOLIOOutputFormat, target As DRAVOLIOOutputTarget, options As DRAVOLIOOutputOptions) As DRAVOLIOOutputRequest
            Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog, format, target, options)
        End Function

        Public Shared Function ReadinessManifest(format As DRAVOLIOOutputFormat, target As DRAVOLIOOutputTarget, options As DRAVOLIOOutputOptions) As DRAVOLIOOutputRequest
            Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.PlatformReadinessManifest, format, target, options)
        End Function

        Public Shared Function ChartFoundationManifest(format As DRAVOLIOOutputFormat, target As DRAVOLIOOutputTarget, options As DRAVOLIOOutputOptions) As DRAVOLIOOutputRequest
            Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.ChartFoundationManifest, format, target, options)
        End Function

        Public Shared Function ReportPreviewManifest(format As DRAVOLIOOutputFormat, target As DRAVOLIOOutputTarget, options As DRAVOLIOOutputOptions) As DRAVOLIOOutputRequest
            Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.ReportPreviewManifest, format, target, options)
        End Function

        ''' <summary>
        ''' The format is fixed to PNG, so a caller cannot ask for a visual capture in another
        ''' format through this factory.
        ''' </summary>
        Public Shared Function VisualCapturePng(target As DRAVOLIOOutputTarget, options As DRAVOLIOOutputOptions) As DRAVOLIOOutputRequest
            Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.VisualCapture, DRAVOLIOOutputFormat.Png, target, options)
        End Function

        ''' <summary>
        ''' Friend, so it can be called only inside this assembly. The format is always JSON.
        ''' </summary>
        Friend Shared Function ProductEvidenceBundle(target As DRAVOLIOOutputTarget, options As DRAVOLIOOutputOptions) As DRAVOLIOOutputRequest
            Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, target, options)
        End Function

    End Class

End Namespace
