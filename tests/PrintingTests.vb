''' <summary>Printing on the cups-pdf printers that .ci/run adds.</summary>
Public Class PrintingTests
    Private Const Delimiter As String = "|,|"
    Private Const SvgPage As String = "<svg xmlns=""http://www.w3.org/2000/svg"" width=""85"" height=""110""><rect x=""10"" y=""10"" width=""50"" height=""50"" fill=""blue""/></svg>"
    Private ReadOnly _printer As Object = CreateObject("Eltelix.AppFx.Programming.WebShellWorkstation.SalesDocumentPrinter")

    ''' <summary>Calls PrintSalesDocument as the page does: Letter, margins 50, portrait, report type 1, history 7, "Invoice 12".</summary>
    Private Function Print(pages As String, printers As String, documentSourceTypeCode As Integer) As String
        ' Every call passes the same page size, margins, report type and history id. Only the
        ' pages, the printer list and the source type code (0 for EMF, 1 for SVG) vary.
        Return _printer.PrintSalesDocument(850, 1100, "Letter", 50, 50, 50, 50, False, pages, printers, 1, "7", "Invoice 12", documentSourceTypeCode)
    End Function

    <Theory>
    <InlineData(1)>
    <InlineData(0)>
    Public Sub PrintSalesDocumentPrintsOnTheFirstValidPrinter(documentSourceTypeCode As Integer)
        ' EMF pages come from the server as their bytes in a UTF-16 string.
        Dim page As String = If(documentSourceTypeCode = 0, Text.Encoding.Unicode.GetString(IO.File.ReadAllBytes("Page.emf")), SvgPage)
        ' CompletedJobs first waits until the printer has no pending job. Except can then isolate
        ' exactly the job that this print adds.
        Dim jobsBefore As String() = CompletedJobs(PdfPrinter)

        ' The first printer in the list does not exist, so the document must fall through to
        ' PdfPrinter. An empty string means success.
        Assert.Equal("", Print(page & Delimiter & page, "NoSuchPrinter" & Delimiter & PdfPrinter, documentSourceTypeCode))

        Dim newJob As String = Assert.Single(CompletedJobs(PdfPrinter).Except(jobsBefore))
        ' The two pages joined by the delimiter must come out as one two-page PDF job, not as two
        ' jobs.
        Assert.Equal(2, PagesOfJob(newJob))
    End Sub

    <Fact>
    Public Sub PrintSalesDocumentReportsNoValidPrinter()
        ' A failure result joins the report type, the history id and a message with the delimiter.
        ' Here 1 and 7 give "1|,|7|,|…".
        Assert.Equal("1|,|7|,|No valid printer was found to print Invoice 12.", Print(SvgPage, "NoSuchPrinter" & Delimiter & DisabledPrinter, 1))
    End Sub

    <Fact>
    Public Sub PrintSalesDocumentReportsAPageItCannotLoad()
        ' Source type code 2 is neither EMF (0) nor SVG (1), so the SVG page cannot be loaded and
        ' the print fails.
        Assert.Equal("1|,|7|,|Invoice 12 failed to print.", Print(SvgPage, PdfPrinter, 2))
    End Sub

    <Fact>
    Public Sub PrintSalesDocumentQueueAsyncPrintsWhatIsQueued()
        Dim jobsBefore As String() = CompletedJobs(PdfPrinter)
        _printer.AddToSalesDocumentQueue(850, 1100, "Letter", 50, 50, 50, 50, False, SvgPage, PdfPrinter, 1, "7", "Invoice 12", 1)
        ' Clearing drops the Invoice 12 document queued just above, so only invoices 8 and 9
        ' remain.
        _printer.ClearSalesDocumentQueue()
        For Each invoice As String In {"8", "9"}
            _printer.AddToSalesDocumentQueue(850, 1100, "Letter", 50, 50, 50, 50, False, SvgPage & Delimiter & SvgPage, PdfPrinter, 1, invoice, "Invoice " & invoice, 1)
        Next

        _printer.PrintSalesDocumentQueueAsync()
        ' IsPrintingQueue must already be True right after the async call returns.
        Assert.True(_printer.IsPrintingQueue())
        ' The page may print a document of its own while the queue prints.
        Assert.Equal("", Print(SvgPage, PdfPrinter, 1))
        Dim deadline As Date = Now.AddSeconds(60)
        Dim printed As String()
        Do
            Threading.Thread.Sleep(100)
            printed = CompletedJobs(PdfPrinter).Except(jobsBefore).ToArray()
        Loop While (printed.Length < 3 OrElse _printer.IsPrintingQueue()) AndAlso Now < deadline

        ' Sorted page counts 1, 2, 2 are the one-page direct print plus the two-page invoices 8
        ' and 9. A cleared Invoice 12 that still printed would add a fourth job.
        Assert.Equal({1, 2, 2}, printed.Select(AddressOf PagesOfJob).OrderBy(Function(pages) pages))
        Assert.False(_printer.IsPrintingQueue())
    End Sub
End Class
