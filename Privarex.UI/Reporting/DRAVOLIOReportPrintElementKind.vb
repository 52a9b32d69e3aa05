Namespace Reporting
    ''' <summary>
    ''' Identifies the logical role of a report print element.
    ''' </summary>
    Friend Enum DRAVOLIOReportPrintElementKind
        ''' <summary>
        ''' Header is member zero, so an element kind left unassigned reads as Header.
        ''' </summary>
        Header
        Footer
        PageTitle
        Paragraph
        TableTitle
        TableHeaderCell
        TableCell
        PageNumber
    End Enum
End Namespace
