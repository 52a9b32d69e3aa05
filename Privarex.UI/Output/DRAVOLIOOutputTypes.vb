Namespace Output


    ''' <summary>
    ''' Defines <see cref="DRAVOLIOOutputFormat"/> values.
    ''' </summary>
    Public Enum DRAVOLIOOutputFormat

        ''' <summary>Represents the PlainText member.</summary>
        PlainText

        ''' <summary>Represents the Json member.</summary>
        Json

        ''' <summary>Represents the Png member.</summary>
        Png

        ''' <summary>Represents the Pdf member.</summary>
        Pdf

        ''' <summary>Represents the Printer member.</summary>
        Printer

    End Enum

    ''' <summary>
    ''' Defines <see cref="DRAVOLIOOutputTargetKind"/> values.
    ''' </summary>
    Public Enum DRAVOLIOOutputTargetKind

        ''' <summary>Represents the Memory member.</summary>
        Memory

        ''' <summary>Represents the File member.</summary>
        File

        ''' <summary>Represents the Directory member.</summary>
        Directory

    End Enum

    ''' <summary>
    ''' Defines <see cref="DRAVOLIOOutputArtifactKind"/> values.
    ''' </summary>
    Public Enum DRAVOLIOOutputArtifactKind

        ''' <summary>Represents the PlatformReadinessManifest member.</summary>
        PlatformReadinessManifest

        ''' <summary>Represents the ChartFoundationManifest member.</summary>
        ChartFoundationManifest

        ''' <summary>Represents the ReportPreviewManifest member.</summary>
        ReportPreviewManifest

        ''' <summary>Represents the VisualCapture member.</summary>
        VisualCapture

        ''' <summary>Represents the ProductEvidenceBundle member.</summary>
        ProductEvidenceBundle

        ''' <summary>Represents the PdfDocument member.</summary>
        PdfDocument

        ''' <summary>Represents the PrintJob member.</summary>
        PrintJob

        ''' <summary>Represents the OutputCapabilityCatalog member.</summary>
        OutputCapabilityCatalog

        ''' <summary>A generic document; no exporter handles it, so requests for it are answered Unsupported.</summary>
        Document

    End Enum

    ''' <summary>
    ''' Defines <see cref="DRAVOLIOOutputOperationStatus"/> values.
    ''' </summary>
    Public Enum DRAVOLIOOutputOperationStatus

        ''' <summary>Represents the Succeeded member.</summary>
        Succeeded

        ''' <summary>Represents the SucceededWithWarnings member.</summary>
        SucceededWithWarnings

        ''' <summary>Represents the Unsupported member.</summary>
        Unsupported

        ''' <summary>Represents the Failed member.</summary>
        Failed

    End Enum

    ''' <summary>
    ''' Defines <see cref="DRAVOLIOOutputFailureReason"/> values.
    ''' </summary>
    Public Enum DRAVOLIOOutputFailureReason

        ''' <summary>Represents the None member.</summary>
        None

        ''' <summary>Represents the InvalidRequest member.</summary>
        InvalidRequest

        ''' <summary>Represents the MissingTarget member.</summary>
        MissingTarget

        ''' <summary>Represents the UnsupportedArtifact member.</summary>
        UnsupportedArtifact

        ''' <summary>Represents the UnsupportedFormat member.</summary>
        UnsupportedFormat

        ''' <summary>Represents the FoundationNotReady member.</summary>
        FoundationNotReady

        ''' <summary>Represents the DestinationWriteFailed member.</summary>
        DestinationWriteFailed

        ''' <summary>Represents the InternalError member.</summary>
        InternalError

        ''' <summary>Represents the ScenarioNotFound member.</summary>
        ScenarioNotFound

        ''' <summary>Represents the OutputEncodingFailed member.</summary>
        OutputEncodingFailed

    End Enum

    ''' <summary>
    ''' Defines <see cref="DRAVOLIOOutputCapabilityStatus"/> values.
    ''' </summary>
    Public Enum DRAVOLIOOutputCapabilityStatus

        ''' <summary>Represents the Supported member.</summary>
        Supported

        ''' <summary>Represents the Declared member.</summary>
        Declared

        ''' <summary>Represents the NotAvailable member.</summary>
        NotAvailable

    End Enum

End Namespace
