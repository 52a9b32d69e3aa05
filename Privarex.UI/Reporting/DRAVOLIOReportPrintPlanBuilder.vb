Option Strict On
Option Explicit On

Imports System.Globalization

Namespace Reporting

    ''' <summary>
    ''' Plans the pages of a simple printable report (title, paragraph and one table) without any
    ''' print backend: elements are placed on pages of the given size, the table breaks across
    ''' pages with its header row repeated, and every page gets a header, footer and page number.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOReportPrintPlanBuilder

        ''' <summary>A4 at 96 DPI, in pixels.</summary>
        Private Const A4WidthPx As Single = 794.0F
        ''' <summary>
        ''' Page size in pixels. Landscape swaps width and height.
        ''' </summary>
        Private Const A4HeightPx As Single = 1123.0F
        ''' <summary>
        ''' The margin applies on every side. The header band sits below the top margin and the
        ''' footer band above the bottom margin, so portrait content runs from y = 76 to 1123 − 48 −
        ''' 28 = 1047.
        ''' </summary>
        Private Const MarginPx As Single = 48.0F
        Private Const HeaderHeightPx As Single = 28.0F
        Private Const FooterHeightPx As Single = 28.0F
        Private Const TitleHeightPx As Single = 40.0F
        ''' <summary>
        ''' Paragraph height is estimated from character count, not measured text. A 128-character
        ''' paragraph gives ceil(128 / 96) = 2 lines = 36 px.
        ''' </summary>
        Private Const ParagraphLineHeightPx As Single = 18.0F
        Private Const ParagraphCharsPerLine As Integer = 96
        Private Const TableTitleHeightPx As Single = 28.0F
        ''' <summary>
        ''' The header row and every data row use this height.
        ''' </summary>
        Private Const TableRowHeightPx As Single = 24.0F

        ''' <summary>
        ''' The private constructor leaves the shared preview builder as the only entry point.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Plans a sample quarterly sales report (48 table rows, A4 portrait) and returns its
        ''' preview facts.
        ''' </summary>
        Friend Shared Function BuildSampleBusinessReportPreview() As DRAVOLIOReportPreviewSnapshot
            ' The sample rows are deterministic: orders = 40 + ((month × 7 + regionIndex × 13) mod
            ' 37), giving 40 to 76. For month 1, East (index 2): (7 + 26) mod 37 = 33, so 73
            ' orders. Revenue is 73 × (118.5 + 2 × 6.25) = 73 × 131 = 9,563.00.
            Dim regions As String() = {"North", "South", "East", "West"}
            Dim rows As New List(Of String())()
            ' Twelve months times four regions gives 48 rows. The month label is the abbreviated
            ' month and year in the invariant culture.
            For month As Integer = 1 To 12
                For regionIndex As Integer = 0 To regions.Length - 1
                    Dim orders As Integer = 40 + ((month * 7 + regionIndex * 13) Mod 37)
                    Dim revenue As Decimal = orders * (118.5D + regionIndex * 6.25D)
                    rows.Add(New String() {
                        New DateTime(2026, month, 1).ToString("MMM yyyy", CultureInfo.InvariantCulture),
                        regions(regionIndex),
                        orders.ToString(CultureInfo.InvariantCulture),
                        revenue.ToString("N2", CultureInfo.InvariantCulture)})
                Next
            Next

            Return BuildPreview("Quarterly business summary",
                                DRAVOLIOReportPageOrientation.Portrait,
                                "Orders and revenue per region and month. Figures are planned for print preview; values are formatted with the invariant culture.",
                                "Sales by region",
                                New String() {"Month", "Region", "Orders", "Revenue"},
                                rows)
        End Function

        Private Shared Function BuildPreview(title As String,
                                             orientation As DRAVOLIOReportPageOrientation,
                                             paragraph As String,
                                             tableTitle As String,
                                             tableHeaders As String(),
                                             tableRows As IList(Of String())) As DRAVOLIOReportPreviewSnapshot
            ' Validation runs before any layout. A non-Ready status returns zero counts and false
            ' coverage, with PdfExportDeferred still True.
            Dim status As DRAVOLIOReportPrintStatus = Validate(title, paragraph, tableHeaders, tableRows)
            ' The title is trimmed on both the failure and success paths.
            Dim normalizedTitle As String = If(title, String.Empty).Trim()
            If status <> DRAVOLIOReportPrintStatus.Ready Then
                Return New DRAVOLIOReportPreviewSnapshot(status, normalizedTitle, 0, 0, 0, False, False, False, True)
            End If

            Dim pageWidth As Single = If(orientation = DRAVOLIOReportPageOrientation.Landscape, A4HeightPx, A4WidthPx)
            Dim pageHeight As Single = If(orientation = DRAVOLIOReportPageOrientation.Landscape, A4WidthPx, A4HeightPx)
            ' Portrait gives content from 76 to 1047. Landscape keeps the top at 76 and moves the
            ' bottom to 794 − 48 − 28 = 718.
            Dim contentTop As Single = MarginPx + HeaderHeightPx
            Dim contentBottom As Single = pageHeight - MarginPx - FooterHeightPx

            ' Pages hold only element kinds, not positions; y exists solely to decide page breaks.
            Dim pages As New List(Of List(Of DRAVOLIOReportPrintElementKind))()
            Dim page As List(Of DRAVOLIOReportPrintElementKind) = StartPage(pages)
            Dim y As Single = contentTop

            page.Add(DRAVOLIOReportPrintElementKind.PageTitle)
            y += TitleHeightPx

            ' At least one line is counted, even for very short text. The sample paragraph is 128
            ' characters, so 2 lines, leaving y = 76 + 40 + 36 = 152.
            Dim paragraphLines As Integer = Math.Max(1, CInt(Math.Ceiling(paragraph.Trim().Length / ParagraphCharsPerLine)))
            page.Add(DRAVOLIOReportPrintElementKind.Paragraph)
            y += paragraphLines * ParagraphLineHeightPx

            ' The table title stays with the header row and at least one data row.
            If y + TableTitleHeightPx + (2 * TableRowHeightPx) > contentBottom Then
                ' The keep-together test reserves the table title plus two rows (28 + 48 = 76 px).
                ' When it fails, the title moves to a fresh page starting at contentTop.
                page = StartPage(pages)
                y = contentTop
            End If
            page.Add(DRAVOLIOReportPrintElementKind.TableTitle)
            y += TableTitleHeightPx
            ' Adds one header cell per column and advances y by one row. In the sample, y = 152 +
            ' 28 + 24 = 204.
            y = AddHeaderRow(page, tableHeaders.Length, y)

            For Each row As String() In tableRows
                ' A row that would cross contentBottom starts a new page with the header row
                ' repeated. In the sample, page 1 fits rows while 204 + 24 × i ≤ 1047, which is 35
                ' rows. The remaining 13 go on page 2 below a header ending at y = 100.
                If y + TableRowHeightPx > contentBottom Then
                    page = StartPage(pages)
                    y = AddHeaderRow(page, tableHeaders.Length, contentTop)
                End If
                For cell As Integer = 0 To tableHeaders.Length - 1
                    page.Add(DRAVOLIOReportPrintElementKind.TableCell)
                Next
                y += TableRowHeightPx
            Next

            ' Counts every element, including the three frame elements per page. The sample gives
            ' 150 on page 1 (3 + title, paragraph, table title + 4 header cells + 140 data cells)
            ' and 59 on page 2, 209 in total.
            Dim elementCount As Integer = 0
            Dim everyPageFramed As Boolean = True
            Dim headerCells As Integer = 0
            Dim dataCells As Integer = 0
            For Each planned As List(Of DRAVOLIOReportPrintElementKind) In pages
                elementCount += planned.Count
                ' Every page is created by StartPage, so this stays True unless that method
                ' changes.
                everyPageFramed = everyPageFramed AndAlso
                    planned.Contains(DRAVOLIOReportPrintElementKind.Header) AndAlso
                    planned.Contains(DRAVOLIOReportPrintElementKind.Footer) AndAlso
                    planned.Contains(DRAVOLIOReportPrintElementKind.PageNumber)
                For Each kind As DRAVOLIOReportPrintElementKind In planned
                    If kind = DRAVOLIOReportPrintElementKind.TableHeaderCell Then headerCells += 1
                    If kind = DRAVOLIOReportPrintElementKind.TableCell Then dataCells += 1
                Next
            Next

            ' Preview facts depend only on page geometry and on at least one page existing.
            Dim hasPreviewFacts As Boolean = pages.Count > 0 AndAlso pageWidth > 2 * MarginPx AndAlso contentBottom > contentTop
            ' TableReportCount is fixed at 1. Table coverage needs header cells and exactly rows ×
            ' columns data cells, 48 × 4 = 192 in the sample. PdfExportDeferred is True on this
            ' path as on the failure path.
            Return New DRAVOLIOReportPreviewSnapshot(status,
                                                     normalizedTitle,
                                                     pages.Count,
                                                     elementCount,
                                                     1,
                                                     everyPageFramed,
                                                     headerCells > 0 AndAlso dataCells = tableRows.Count * tableHeaders.Length,
                                                     hasPreviewFacts,
                                                     True)
        End Function

        ''' <summary>
        ''' Checks run in order, and the first failure wins. Missing content needs both a blank
        ''' paragraph and no rows, so a table with headers and zero rows plus a paragraph is Ready.
        ''' One row whose length differs from the header count makes the whole table invalid.
        ''' </summary>
        Private Shared Function Validate(title As String, paragraph As String, tableHeaders As String(), tableRows As IList(Of String())) As DRAVOLIOReportPrintStatus
            If String.IsNullOrWhiteSpace(title) Then Return DRAVOLIOReportPrintStatus.MissingTitle
            If String.IsNullOrWhiteSpace(paragraph) AndAlso (tableRows Is Nothing OrElse tableRows.Count = 0) Then Return DRAVOLIOReportPrintStatus.MissingContent
            If tableHeaders Is Nothing OrElse tableHeaders.Length = 0 OrElse tableRows Is Nothing Then Return DRAVOLIOReportPrintStatus.InvalidTable
            For Each row As String() In tableRows
                If row Is Nothing OrElse row.Length <> tableHeaders.Length Then Return DRAVOLIOReportPrintStatus.InvalidTable
            Next
            Return DRAVOLIOReportPrintStatus.Ready
        End Function

        ''' <summary>A new page starts with its header, footer and page number.</summary>
        Private Shared Function StartPage(pages As List(Of List(Of DRAVOLIOReportPrintElementKind))) As List(Of DRAVOLIOReportPrintElementKind)
            ' The frame elements come first on every page, followed by the content added by the
            ' caller.
            Dim page As New List(Of DRAVOLIOReportPrintElementKind)() From {
                DRAVOLIOReportPrintElementKind.Header,
                DRAVOLIOReportPrintElementKind.Footer,
                DRAVOLIOReportPrintElementKind.PageNumber
            }
            pages.Add(page)
            Return page
        End Function

        Private Shared Function AddHeaderRow(page As List(Of DRAVOLIOReportPrintElementKind), columnCount As Integer, y As Single) As Single
            For column As Integer = 0 To columnCount - 1
                page.Add(DRAVOLIOReportPrintElementKind.TableHeaderCell)
            Next
            ' Returns y advanced by one row, the same height as a data row.
            Return y + TableRowHeightPx
        End Function

    End Class

End Namespace
