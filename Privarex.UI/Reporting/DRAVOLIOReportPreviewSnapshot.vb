Option Strict On
Option Explicit On

Namespace Reporting

    ''' <summary>
    ''' Facts of one planned report preview: the title, how many pages and print elements the plan
    ''' laid out, and which report parts it covers. Counts are never negative.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOReportPreviewSnapshot

        Friend Sub New(status As DRAVOLIOReportPrintStatus,
                       documentTitle As String,
                       pageCount As Integer,
                       elementCount As Integer,
                       tableReportCount As Integer,
                       hasHeaderFooterCoverage As Boolean,
                       hasTableReportCoverage As Boolean,
                       hasPrintPreviewFacts As Boolean,
                       pdfExportDeferred As Boolean)
            Me.Status = status
            Me.DocumentTitle = If(documentTitle, String.Empty).Trim()
            Me.PageCount = Math.Max(0, pageCount)
            Me.ElementCount = Math.Max(0, elementCount)
            Me.TableReportCount = Math.Max(0, tableReportCount)
            Me.HasHeaderFooterCoverage = hasHeaderFooterCoverage
            Me.HasTableReportCoverage = hasTableReportCoverage
            Me.HasPrintPreviewFacts = hasPrintPreviewFacts
            Me.PdfExportDeferred = pdfExportDeferred
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOReportPrintStatus
        Friend ReadOnly Property DocumentTitle As String
        Friend ReadOnly Property PageCount As Integer
        Friend ReadOnly Property ElementCount As Integer
        Friend ReadOnly Property TableReportCount As Integer
        Friend ReadOnly Property HasHeaderFooterCoverage As Boolean
        Friend ReadOnly Property HasTableReportCoverage As Boolean
        Friend ReadOnly Property HasPrintPreviewFacts As Boolean

        ''' <summary>True while no PDF encoder is connected; reports are previewed, not exported as PDF.</summary>
        Friend ReadOnly Property PdfExportDeferred As Boolean

        ''' <summary>
        ''' Ready when the plan is Ready and covers header/footer, a table and preview facts.
        ''' </summary>
        Friend ReadOnly Property ReadyForSimplePrintableReports As Boolean
            Get
                Return Status = DRAVOLIOReportPrintStatus.Ready AndAlso
                    PageCount > 0 AndAlso
                    HasHeaderFooterCoverage AndAlso
                    HasTableReportCoverage AndAlso
                    HasPrintPreviewFacts
            End Get
        End Property

    End Class

End Namespace
