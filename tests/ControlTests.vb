''' <summary>The controls as the page creates them by ProgId; the WMI calls run on the stand-in here.</summary>
Public Class ControlTests
    Private Const ProgIdPrefix As String = "Eltelix.AppFx.Programming.WebShellWorkstation."

    <Fact>
    Public Sub GetWorkstationNameGivesThisMachinesName()
        Dim printer As Object = CreateObject(ProgIdPrefix & "SalesDocumentPrinter")
        ' The name is compared case-insensitively against Dns.GetHostName, so a control that
        ' changes the case of the host name still passes.
        Assert.Equal(Net.Dns.GetHostName(), printer.GetWorkstationName(), ignoreCase:=True)
    End Sub

    <Theory>
    <InlineData("Workstation")>
    <InlineData("SalesDocumentPrinter")>
    Public Sub ControlsAreSafeForScripting(control As String)
        Dim safety As Object = CreateObject(ProgIdPrefix & control)
        Dim supported, enabled As Integer
        Assert.Equal(0, safety.GetInterfaceSafetyOptions(Guid.Empty, supported, enabled))
        ' The value 3 is INTERFACESAFE_FOR_UNTRUSTED_CALLER (1) Or
        ' INTERFACESAFE_FOR_UNTRUSTED_DATA (2), which PrintingCom reports as both supported and
        ' enabled.
        Assert.Equal(3, supported)
        Assert.Equal(3, enabled)
        ' PrintingCom returns S_OK whatever mask and options are passed.
        Assert.Equal(0, safety.SetInterfaceSafetyOptions(Guid.Empty, 3, 3))
    End Sub

    <Fact>
    Public Sub GetWorkstationStatusVerifiesThisMachineOnly()
        Dim workstation As Object = CreateObject(ProgIdPrefix & "Workstation")
        Assert.Equal(2, workstation.GetWorkstationStatus(Net.Dns.GetHostName()))
        Assert.Equal(0, workstation.GetWorkstationStatus("no-such-workstation.invalid"))
    End Sub

    <Fact>
    Public Sub GetWorkstationPrintersListsEveryCupsPrinter()
        Dim workstation As Object = CreateObject(ProgIdPrefix & "Workstation")
        Dim listed As String() = CStr(workstation.GetWorkstationPrinters(Net.Dns.GetHostName())).Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(Lpstat("-e").OrderBy(Function(name) name), listed.OrderBy(Function(name) name))
        Assert.Contains(PdfPrinter, listed)
        ' An unreachable workstation gives an empty list, not an error.
        Assert.Equal("", workstation.GetWorkstationPrinters("no-such-workstation.invalid"))
    End Sub

    <Fact>
    Public Sub ValidPrinterTakesOnlyAnAvailableCupsPrinter()
        Dim printer As Object = CreateObject(ProgIdPrefix & "SalesDocumentPrinter")
        Assert.True(printer.ValidPrinter(PdfPrinter))
        Assert.False(printer.ValidPrinter(DisabledPrinter))
        Assert.False(printer.ValidPrinter("NoSuchPrinter"))
    End Sub
End Class
