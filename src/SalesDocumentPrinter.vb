Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Text
Imports Svg

''' <summary>
''' COM-visible with AutoDispatch, so script or COM callers bind late to the public members by name;
''' the private types and members are not reachable from them.
''' </summary>
<Guid("096670A0-8538-30C4-ACCE-7BECC044EFE3"), ComVisible(True), ProgId("Eltelix.AppFx.Programming.WebShellWorkstation.SalesDocumentPrinter"), ClassInterface(ClassInterfaceType.AutoDispatch)>
Public Class SalesDocumentPrinter
    Inherits PrintingCom

    ''' <summary>
    ''' Separates entries in the incoming pages and printers strings and the fields of the returned
    ''' error record, e.g. Split("P1|,|P2", Delimiter) gives {"P1", "P2"}.
    ''' </summary>
    Private Const Delimiter As String = "|,|"

    ''' <summary>
    ''' Requests queued by AddToSalesDocumentQueue wait here until the queue thread drains them;
    ''' every access locks on the queue object itself.
    ''' </summary>
    Private _printQueue As New Queue(Of PrintInfo)
    ''' <summary>
    ''' Held for a whole drain of the queue, so two drains started by PrintSalesDocumentQueueAsync
    ''' print one after the other.
    ''' </summary>
    Private _printingLockObject As New Object()
    Private _documentLockObject As New Object()
    ''' <summary>
    ''' Set before the queue thread starts and cleared when its drain ends; it is read without a
    ''' lock.
    ''' </summary>
    Private _isPrintingQueue As Boolean

    ''' <summary>
    ''' Rendered images of the document being printed; PrintDocument disposes and replaces them for
    ''' each document, and PrintPage reads them by index.
    ''' </summary>
    Private _pages As List(Of Image)

    ''' <summary>
    ''' Index of the next image PrintPage draws; it goes back to 0 after the last page so the next
    ''' document starts at its first image.
    ''' </summary>
    Private _currentPage As Integer
    ''' <summary>
    ''' WMI printer snapshot cached by ValidPrinter; PrintDocument clears it so each document sees
    ''' current statuses.
    ''' </summary>
    Private _printerCollection As ManagementObjectCollection

    Private Class PrintInfo
        Public Property PaperWidth As Integer
        Public Property PaperHeight As Integer
        Public Property PaperName As String
        Public Property MarginLeft As Integer
        Public Property MarginRight As Integer
        Public Property MarginTop As Integer
        Public Property MarginBottom As Integer
        Public Property Landscape As Boolean
        Public Property Pages As String
        Public Property Printers As String
        Public Property ReportTemplateType As Integer
        Public Property PrintHistoryID As String
        Public Property ReportName As String
        Public Property documentSourceTypeCode As Integer
    End Class

    ''' <summary>
    ''' Numbered from 1 upward, matching the ExtendedPrinterStatus codes of WMI's Win32_Printer, so
    ''' NotAvailable is 11; ValidPrinter casts the raw value to this type.
    ''' </summary>
    Private Enum ExtendedPrinterStatus
        Other = 1
        Unknown
        Idle
        Printing
        WarmingUp
        StoppedPrinting
        Offline
        Paused
        ErrorStatus
        Busy
        NotAvailable
        Waiting
        Processing
        Initialization
        PowerSave
        PendingDeletion
        IOActive
        ManualFeed
    End Enum

    ''' <summary>
    ''' Thrown by PrintDocument when no listed printer passes ValidPrinter; PrintSalesDocument
    ''' catches it by type to report a distinct message.
    ''' </summary>
    <Serializable()>
    Private Class NoValidPrintersException
        Inherits Exception
        Public Sub New()
        End Sub
    End Class

    Public Function GetWorkstationName() As String
        Return System.Environment.MachineName
    End Function

    ''' <summary>
    ''' Prints synchronously and returns an empty string on success; a failure with a history ID
    ''' returns "type|,|historyID|,|message", e.g. type 3 and ID "42" give "3|,|42|,|" plus the
    ''' message. Failures without a history ID are swallowed and also return an empty string.
    ''' </summary>
    Public Function PrintSalesDocument(ByVal paperWidth As Integer, ByVal paperHeight As Integer, ByVal paperName As String, ByVal marginRight As Integer, ByVal marginLeft As Integer, ByVal marginTop As Integer, ByVal marginBottom As Integer, ByVal landscape As Boolean, ByVal pages As String, ByVal printers As String, reportTemplateType As Integer, ByVal printHistoryID As String, ByVal reportName As String, Optional ByVal documentSourceTypeCode As Integer = 0) As String
        Dim printerList() As String = Split(printers, Delimiter)
        Dim pageList() As String = Split(pages, Delimiter)
        ' PaperSize and Margins values are in hundredths of an inch; note that the parameters list
        ' marginRight before marginLeft while Margins takes left first.
        Dim paperSize As New PaperSize(paperName, paperWidth, paperHeight)
        Dim margins As New System.Drawing.Printing.Margins(marginLeft, marginRight, marginTop, marginBottom)

        Dim errorList As String = String.Empty
        Try
            'The queue's thread prints through here too, and a document's pages are kept in fields.
            SyncLock _documentLockObject
                PrintDocument(pageList, paperSize, margins, landscape, printerList, documentSourceTypeCode)
            End SyncLock
        Catch ex As NoValidPrintersException
            'This exception should be handled slightly differently since the printHistory needs to be cleared.
            Try
                ' Without a history ID the caller has no record to attach the error to, so nothing
                ' is added.
                If Not String.IsNullOrEmpty(printHistoryID) Then
                    'The only real information we have at this point is the report name.
                    Dim printErrorMessage As String = String.Concat(My.Resources.Errors.NoValidPrintersException, reportName, ".")
                    'Add this error to the string of errors that gets returned
                    If errorList.Length > 0 Then
                        errorList = String.Concat(errorList, "|,||,|", reportTemplateType.ToString(), Delimiter, printHistoryID, Delimiter, printErrorMessage)
                    Else
                        errorList = String.Concat(reportTemplateType.ToString(), Delimiter, printHistoryID, Delimiter, printErrorMessage)
                    End If
                End If
            Catch
            End Try
        Catch
            'This exception means there was an error in loading or printing a page, so add this information to the existing string of errors.
            Try
                If Not String.IsNullOrEmpty(printHistoryID) Then
                    ' Any other failure, such as a page that cannot be loaded or an unknown source
                    ' type, reports the report name followed by the failure text.
                    Dim printErrorMessage As String = String.Concat(reportName, My.Resources.Errors.FailedToPrint)
                    'Add this error to the string of errors that gets returned
                    If errorList.Length > 0 Then
                        errorList = String.Concat(errorList, "|,||,|", reportTemplateType.ToString(), Delimiter, printHistoryID, Delimiter, printErrorMessage)
                    Else
                        errorList = String.Concat(reportTemplateType.ToString(), Delimiter, printHistoryID, Delimiter, printErrorMessage)
                    End If
                End If
            Catch
            End Try
        End Try

        Return errorList
    End Function

    ''' <summary>
    ''' Only stores the arguments; nothing prints until PrintSalesDocumentQueueAsync drains the
    ''' queue in arrival order.
    ''' </summary>
    Public Sub AddToSalesDocumentQueue(ByVal paperWidth As Integer, ByVal paperHeight As Integer, ByVal paperName As String, ByVal marginRight As Integer, ByVal marginLeft As Integer, ByVal marginTop As Integer, ByVal marginBottom As Integer, ByVal landscape As Boolean, ByVal pages As String, ByVal printers As String, reportTemplateType As Integer, ByVal printHistoryID As String, ByVal reportName As String, Optional ByVal documentSourceTypeCode As Integer = 0)
        Dim printInfo As New PrintInfo()

        printInfo.PaperWidth = paperWidth
        printInfo.PaperHeight = paperHeight
        printInfo.PaperName = paperName
        printInfo.MarginLeft = marginLeft
        printInfo.MarginRight = marginRight
        printInfo.MarginTop = marginTop
        printInfo.MarginBottom = marginBottom
        printInfo.Landscape = landscape
        printInfo.Pages = pages
        printInfo.Printers = printers
        printInfo.ReportTemplateType = reportTemplateType
        printInfo.PrintHistoryID = printHistoryID
        printInfo.ReportName = reportName
        printInfo.documentSourceTypeCode = documentSourceTypeCode

        SyncLock _printQueue
            _printQueue.Enqueue(printInfo)
        End SyncLock
    End Sub

    Public Sub ClearSalesDocumentQueue()
        SyncLock _printQueue
            _printQueue.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on the thread from PrintSalesDocumentQueueAsync; each entry goes through
    ''' PrintSalesDocument, and the error strings it returns are discarded.
    ''' </summary>
    Private Sub PrintSalesDocumentQueue()
        SyncLock _printingLockObject
            _isPrintingQueue = True
            While _printQueue.Count > 0
                Dim printInfo As PrintInfo
                SyncLock _printQueue
                    ' The loop condition reads Count without the lock, so ClearSalesDocumentQueue
                    ' may have emptied the queue since; checking again under the lock keeps
                    ' Dequeue from failing on an empty queue.
                    If _printQueue.Count = 0 Then Exit While
                    printInfo = _printQueue.Dequeue()
                End SyncLock
                Me.PrintSalesDocument(printInfo.PaperWidth, printInfo.PaperHeight, printInfo.PaperName, printInfo.MarginRight, printInfo.MarginLeft, printInfo.MarginTop, printInfo.MarginBottom, printInfo.Landscape, printInfo.Pages, printInfo.Printers, printInfo.ReportTemplateType, printInfo.PrintHistoryID, printInfo.ReportName, printInfo.documentSourceTypeCode)
            End While
            _isPrintingQueue = False
        End SyncLock
    End Sub

    Public Function IsPrintingQueue() As Boolean
        Return _isPrintingQueue
    End Function

    Public Sub PrintSalesDocumentQueueAsync()
        Dim oThread As New Threading.Thread(AddressOf Me.PrintSalesDocumentQueue)
        ' Set before Start so IsPrintingQueue reports True at once, even before the new thread
        ' takes the printing lock.
        _isPrintingQueue = True
        oThread.Start()
    End Sub

    ''' <summary>
    ''' Picks the first printer in list order that ValidPrinter accepts, renders every page string
    ''' to an image, then prints them all as one job.
    ''' </summary>
    Private Sub PrintDocument(ByVal reportData() As String, ByVal paperSize As System.Drawing.Printing.PaperSize, ByVal margins As System.Drawing.Printing.Margins, ByVal landscape As Boolean, ByVal printers() As String, Optional ByVal documentSourceTypeCode As Integer = 0)
        Dim PrintSettings As New PrinterSettings
        Dim printerName As String
        Dim ValidPrinterFound As Boolean
        'A printer's status changes (a pending job makes it not available), so read it afresh for each document.
        _printerCollection = Nothing
        Try
            For Each printerName In printers
                If ValidPrinter(printerName) Then
                    PrintSettings.PrinterName = printerName
                    ValidPrinterFound = True
                    Exit For
                End If
            Next
            If Not ValidPrinterFound Then Throw New NoValidPrintersException()
        Catch ex As Exception
            ' The NoValidPrintersException thrown inside the Try also passes through this Catch
            ' and is rethrown unchanged, as is a WMI error, since neither case found a printer.
            If Not ValidPrinterFound Then Throw
        End Try

        If ValidPrinterFound Then
            Dim unicode As New UnicodeEncoding()
            ' Images from the previous document are released before their list is replaced.
            If _pages IsNot Nothing Then _pages.ForEach(Sub(page) page.Dispose())
            _pages = New List(Of Image)()
            Try
                For Each page As String In reportData
                    Select Case documentSourceTypeCode
                        Case 0
                            ' Source type 0: the page string's UTF-16 bytes (two per character)
                            ' are read as metafile data.
                            Dim data As Byte() = unicode.GetBytes(page)
                            _pages.Add(New Metafile(New MemoryStream(data)))
                        ' Source type 1: the text is SVG, rendered to a bitmap by the Svg library
                        ' and then given hard-edged transparency.
                        Case 1 'svg con quantize
                            Using svgStream As New MemoryStream()
                                Using writer As New StreamWriter(svgStream)
                                    writer.Write(page)
                                    writer.Flush()
                                    ' Rewound after writing, or SvgDocument.Open would start
                                    ' reading at the end of the stream.
                                    svgStream.Position = 0
                                    Dim svg As SvgDocument = SvgDocument.Open(Of SvgDocument)(svgStream)
                                    Dim bitmap As Bitmap = svg.Draw()
                                    QuantizeBitmapAlpha(bitmap)
                                    _pages.Add(bitmap)
                                End Using
                            End Using
                        Case Else
                            Throw New NotImplementedException()
                    End Select
                Next
            Catch ex As Exception
                ' The error is rethrown when a page image is missing; any failure after the last
                ' page was added is ignored and printing goes ahead.
                If (_pages.Count < reportData.Length) Then
                    Throw
                End If
            End Try

            ' StandardPrintController prints without showing a progress dialog; Print raises
            ' PrintPage once per page until HasMorePages is False.
            Using doc As New PrintDocument()
                Dim standardPrintController As New StandardPrintController()
                AddHandler doc.PrintPage, AddressOf PrintPage
                doc.PrintController = standardPrintController
                doc.PrinterSettings = PrintSettings
                doc.DefaultPageSettings.PaperSize = paperSize
                doc.DefaultPageSettings.Margins = margins
                doc.DefaultPageSettings.Landscape = landscape
                doc.Print()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Matches printer names without regard to case and rejects only the NotAvailable status; any
    ''' other status passes, and a name missing from WMI runs off the end and returns the default
    ''' False.
    ''' </summary>
    Public Function ValidPrinter(ByVal printerName As String) As Boolean
        If _printerCollection Is Nothing Then
            ' The query runs once per cleared cache, so every name checked for one document uses
            ' the same snapshot.
            Using printerQuery As ManagementObjectSearcher = New ManagementObjectSearcher("root\cimv2", "SELECT Name, ExtendedPrinterStatus, Availability FROM Win32_Printer")
                _printerCollection = printerQuery.Get()
            End Using
        End If

        For Each currentPrinter As ManagementObject In _printerCollection
            If UCase(currentPrinter.Properties("Name").Value.ToString) = UCase(printerName) Then
                Dim status As ExtendedPrinterStatus = CType(currentPrinter.Properties("ExtendedPrinterStatus").Value, ExtendedPrinterStatus)
                Select Case status
                    Case ExtendedPrinterStatus.NotAvailable  'Printer status reports printer not available because there could be a pending print job on that printer.
                        Return False
                    Case Else
                        Return True
                End Select
            End If
        Next
    End Function

    ''' <summary>
    ''' Draws one cached image per call, stretched over the full page bounds, so the margins are not
    ''' applied to the drawing; nearest-neighbour scaling keeps pixel edges hard. With three images
    ''' the calls draw indexes 0, 1 and 2, and after the third _currentPage is 3, so HasMorePages
    ''' becomes False and the index resets.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim page As Image = _pages.Item(_currentPage)
        _currentPage = _currentPage + 1
        e.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor
        e.Graphics.DrawImage(page, e.PageBounds)

        'Check to see if there are other pages.
        If _currentPage < _pages.Count Then
            e.HasMorePages = True
        Else
            e.HasMorePages = False
            _currentPage = 0
        End If
    End Sub

    ''' <summary>
    ''' Forces each pixel's alpha to fully opaque or fully transparent: alpha above the threshold
    ''' becomes 255, else 0, so with 64 an alpha of 64 becomes 0 and 65 becomes 255. Starting at
    ''' byte 3 with Step 4 treats every fourth byte as alpha, which assumes 32-bit pixels with alpha
    ''' last.
    ''' </summary>
    Private Sub QuantizeBitmapAlpha(ByRef bitmap As Bitmap, Optional threshold As Integer = 64)
        'lock bytes for writing  (faster than setpixel)
        Dim bounds As New Rectangle(0, 0, bitmap.Width, bitmap.Height)
        Dim bitmapData As BitmapData = bitmap.LockBits(bounds, ImageLockMode.ReadWrite, bitmap.PixelFormat)
        Dim ptr As IntPtr = bitmapData.Scan0
        ' Stride is negative for bottom-up bitmaps, so its absolute value gives the buffer size.
        Dim bytes As Integer = Math.Abs(bitmapData.Stride) * bitmap.Height
        Dim ayData As Byte() = New Byte(bytes - 1) {}
        System.Runtime.InteropServices.Marshal.Copy(ptr, ayData, 0, bytes)
        'ayData will be an array of bytes (length = bpp number of values)
        For i As Integer = 3 To ayData.Length - 1 Step 4
            If ayData(i) > threshold Then
                ayData(i) = 255
            Else
                ayData(i) = 0
            End If
        Next
        ' The changed bytes are written back before UnlockBits, which commits them to the bitmap.
        System.Runtime.InteropServices.Marshal.Copy(ayData, 0, ptr, bytes)
        'unlock memory data
        bitmap.UnlockBits(bitmapData)
    End Sub
End Class
