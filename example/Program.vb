''' <summary>
''' Does the web page's part: creates both controls by ProgId, as the page's script does,
''' then reads one call a line from standard input and writes each call's result.
''' </summary>
Module Program
    Private Const ProgIdPrefix As String = "Eltelix.AppFx.Programming.WebShellWorkstation."
    Private Const Delimiter As String = "|,|"
    Private Const ReportTemplateType As Integer = 0

    Sub Main()
        Dim workstation As Object = CreateObject(ProgIdPrefix & "Workstation")
        Dim printer As Object = CreateObject(ProgIdPrefix & "SalesDocumentPrinter")
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Select Case If(words.Length > 0, words(0), "")
                Case "name" : Console.WriteLine(printer.GetWorkstationName())
                Case "status" : Console.WriteLine(workstation.GetWorkstationStatus(words(1)))
                Case "printers" : Console.Write(workstation.GetWorkstationPrinters(words(1)))
                Case "valid" : Console.WriteLine(printer.ValidPrinter(words(1)))
                Case "print" : Console.WriteLine(printer.PrintSalesDocument(850, 1100, "Letter", 50, 50, 50, 50, False, Pages(words), words(1), ReportTemplateType, words(3), words(4), CInt(words(2))))
                Case "add" : printer.AddToSalesDocumentQueue(850, 1100, "Letter", 50, 50, 50, 50, False, Pages(words), words(1), ReportTemplateType, words(3), words(4), CInt(words(2)))
                Case "clear" : printer.ClearSalesDocumentQueue()
                Case "printqueue"
                    printer.PrintSalesDocumentQueueAsync()
                    Do While printer.IsPrintingQueue()
                        Threading.Thread.Sleep(100)
                    Loop
                Case "" ' a blank line
                Case Else : Console.WriteLine("unknown call: " & words(0))
            End Select
            line = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>The pages of a print or add line (its words from the sixth on), as the page gets them from the server: SVG as text, EMF bytes as a UTF-16 string.</summary>
    Private Function Pages(words As String()) As String
        Return String.Join(Delimiter, words.Skip(5).Select(Function(file) If(words(2) = "0", Text.Encoding.Unicode.GetString(IO.File.ReadAllBytes(file)), IO.File.ReadAllText(file))))
    End Function
End Module
