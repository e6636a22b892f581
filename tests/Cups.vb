''' <summary>What the tests ask CUPS directly, beside the library's own answers.</summary>
Friend Module Cups
    ''' <summary>The idle cups-pdf printer and the disabled one that .ci/run adds.</summary>
    Public Const PdfPrinter As String = "TestPdf"
    Public Const DisabledPrinter As String = "TestPdfDisabled"

    Public Function Lpstat(arguments As String) As String()
        Dim start As New ProcessStartInfo("lpstat", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using lpstatProcess As Process = Process.Start(start)
            Dim lines As String() = lpstatProcess.StandardOutput.ReadToEnd().Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            lpstatProcess.WaitForExit()
            Return lines
        End Using
    End Function

    ''' <summary>Waits until the printer has no pending job, then gives the ids of its completed jobs.</summary>
    Public Function CompletedJobs(printer As String) As String()
        Dim deadline As Date = Now.AddSeconds(60)
        Do While Lpstat("-o " & printer).Length > 0 AndAlso Now < deadline
            Threading.Thread.Sleep(200)
        Loop
        Return Lpstat("-W completed -o " & printer).Select(Function(line) line.Split(" "c)(0)).ToArray()
    End Function

    ''' <summary>The pages of the PDF that cups-pdf wrote for the job (its name ends in -job_N.pdf).</summary>
    Public Function PagesOfJob(jobId As String) As Integer
        Dim pdfFolder As String = IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Dim pdf As String = IO.Directory.GetFiles(pdfFolder, "*-job_" & jobId.Substring(jobId.LastIndexOf("-"c) + 1) & ".pdf").Single()
        Return Text.RegularExpressions.Regex.Matches(IO.File.ReadAllText(pdf), "/Type\s*/Page\b").Count
    End Function
End Module
