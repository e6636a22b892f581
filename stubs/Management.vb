' Stand-in for WMI (System.Management), which is a Windows service: only the members the library calls.
' Only this machine is reachable; Win32_Printer holds one object per CUPS printer, read from `lpstat -p`.

Namespace Global.System.Management

    Public Class ManagementException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ObjectGetOptions
        Public Property Timeout As TimeSpan
    End Class

    Public Class ObjectQuery
        Public ReadOnly QueryString As String
        Public Sub New(query As String)
            QueryString = query
        End Sub
    End Class

    Public Class ManagementScope
        Private ReadOnly _machine As String

        Public Sub New(path As String)
            Dim found As Match = Regex.Match(path, "^\\\\([^\\]+)\\")
            _machine = If(found.Success, found.Groups(1).Value, ".")
        End Sub

        ''' <summary>Throws, as for a workstation that is off, unless the path names this machine.</summary>
        Public Sub Connect()
            If Not IsThisMachine() Then Throw New COMException("The RPC server is unavailable.", &H800706BA)
        End Sub

        Private Function IsThisMachine() As Boolean
            If _machine = "." OrElse String.Equals(_machine, "localhost", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(_machine, Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then Return True
            Try
                Return Dns.GetHostAddresses(_machine).Any(Function(address) IPAddress.IsLoopback(address))
            Catch ex As Sockets.SocketException
                Return False
            End Try
        End Function
    End Class

    Public Class PropertyData
        Public Property Value As Object
    End Class

    Public Class PropertyDataCollection
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(name As String) As PropertyData
            Get
                If Not _values.ContainsKey(name) Then Throw New ManagementException("Not found: " & name)
                Return New PropertyData With {.Value = _values(name)}
            End Get
        End Property

        Friend Sub Add(name As String, value As Object)
            _values(name) = value
        End Sub
    End Class

    Public Class ManagementObject
        Implements IDisposable

        Private ReadOnly _scope As ManagementScope
        Public ReadOnly Properties As New PropertyDataCollection()

        ''' <summary>
        ''' Unlike WMI, where ObjectGetOptions such as Timeout govern how the object is fetched,
        ''' this stub ignores options and only notes which machine the path names.
        ''' </summary>
        Public Sub New(path As String, options As ObjectGetOptions)
            _scope = New ManagementScope(path)
        End Sub

        Friend Sub New()
        End Sub

        Public ReadOnly Property SystemProperties As PropertyDataCollection
            Get
                ' Unlike WMI, whose system properties also include __CLASS, __PATH and others,
                ' this stub holds only __SERVER.
                _scope.Connect()
                Dim system As New PropertyDataCollection()
                system.Add("__SERVER", Environment.MachineName)
                Return system
            End Get
        End Property

        Public Function GetPropertyValue(name As String) As Object
            Return Properties(name).Value
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly _scope As ManagementScope
        Private ReadOnly _query As ObjectQuery

        Public Sub New(scope As ManagementScope, query As ObjectQuery)
            _scope = scope
            _query = query
        End Sub

        Public Sub New(scopePath As String, queryString As String)
            Me.New(New ManagementScope(scopePath), New ObjectQuery(queryString))
        End Sub

        ''' <summary>Runs the query: Win32_Printer gives one object per CUPS printer, as `lpstat -p` shows them now.</summary>
        Public Function [Get]() As ManagementObjectCollection
            _scope.Connect()
            ' Unlike WMI, which filters and selects by the rest of the query, this stub reads only
            ' the class name after FROM and ignores any WHERE clause or property list.
            Dim className As String = Regex.Match(_query.QueryString, "\bfrom\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            If Not String.Equals(className, "Win32_Printer", StringComparison.OrdinalIgnoreCase) Then Throw New ManagementException("Invalid class: " & className)

            Dim lpstat As New ProcessStartInfo("lpstat", "-p") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            lpstat.EnvironmentVariables("LC_ALL") = "C"
            Dim printers As New ManagementObjectCollection()
            Using process As Process = Process.Start(lpstat)
                For Each line As String In process.StandardOutput.ReadToEnd().Split(ControlChars.Lf)
                    Dim found As Match = Regex.Match(line, "^printer (\S+) (disabled|now printing|is idle)")
                    If Not found.Success Then Continue For
                    Dim printer As New ManagementObject()
                    ' Unlike WMI's Win32_Printer, which has many more properties, each printer
                    ' here has only Name, DeviceID and ExtendedPrinterStatus.
                    printer.Properties.Add("Name", found.Groups(1).Value)
                    printer.Properties.Add("DeviceID", found.Groups(1).Value)
                    ' ExtendedPrinterStatus: 3 Idle, 4 Printing, 11 NotAvailable.
                    printer.Properties.Add("ExtendedPrinterStatus", If(found.Groups(2).Value = "disabled", 11, If(found.Groups(2).Value = "now printing", 4, 3)))
                    printers.Add(printer)
                Next
                process.WaitForExit()
            End Using
            Return printers
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
