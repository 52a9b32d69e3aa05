Namespace Reporting
    ''' <summary>
    ''' Describes internal preview/print readiness without referencing any backend.
    ''' </summary>
    Friend Enum DRAVOLIOReportPrintStatus
        ''' <summary>
        ''' MissingDocument is member zero, so an unassigned status never reads as Ready.
        ''' </summary>
        MissingDocument
        MissingTitle
        MissingPageSettings
        MissingContent
        InvalidTable
        EmptyPreview
        Ready
    End Enum
End Namespace
