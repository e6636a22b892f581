Imports System.Management
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' COM-visible with AutoDispatch, so callers bind late to the public members.
''' </summary>
<Guid("12C5CF8D-CE35-3167-BFE0-36CE0EBA50FB"), ComVisible(True), ProgId("Eltelix.AppFx.Programming.WebShellWorkstation.Workstation"), ClassInterface(ClassInterfaceType.AutoDispatch)>
Public Class Workstation
    Inherits PrintingCom

    ''' <summary>
    ''' Serves both as the watchdog timer interval and as the WMI timeout request.
    ''' </summary>
    Private Const TimeoutIntervalInMilliseconds As Integer = 5000
    Private _machineName As String
    ''' <summary>
    ''' Stored as a Byte, so GetWorkstationStatus returns 0 when the machine is unreachable, 1 when
    ''' access is denied, 2 when verified, and 255 while undetermined.
    ''' </summary>
    Private Enum WorkstationStatusCode As Byte
        Undetermined = &HFF
        WorkstationUnreachable = 0
        PrinterUnreachable
        Verified
    End Enum
    Private _currentStatus As WorkstationStatusCode = WorkstationStatusCode.Undetermined
    Private _statusLockObject As New Object()

    ''' <summary>
    ''' Blocks the caller, polling every 10 ms, until the worker thread or the 5-second timer sets a
    ''' status. Each call creates a new timer under the lock, and SetStatus accepts results only
    ''' from the current timer.
    ''' </summary>
    Public Function GetWorkstationStatus(ByVal machineName As String) As Byte
        _machineName = machineName
        SyncLock _statusLockObject
            _currentStatus = WorkstationStatusCode.Undetermined
            _timer = New System.Timers.Timer()
        End SyncLock
        _timer.Interval = TimeoutIntervalInMilliseconds
        _bgWorker = New Threading.Thread(AddressOf bgWorkerWork)
        _bgWorker.IsBackground = True
        ' The worker runs in a single-threaded apartment and as a background thread, so it does
        ' not keep the process alive.
        _bgWorker.SetApartmentState(Threading.ApartmentState.STA)
        _bgWorker.Start()

        Do While (_currentStatus = WorkstationStatusCode.Undetermined)
            Threading.Thread.Sleep(10)
        Loop

        Return _currentStatus
    End Function

    ''' <summary>
    ''' Returns the DeviceID of each printer on the given machine, one per line with a trailing line
    ''' break; a WMI or COM failure returns an empty string.
    ''' </summary>
    Public Function GetWorkstationPrinters(ByVal machineName As String) As String
        Try
            Dim CPrinters As New StringBuilder
            'Connect to the machine specified.
            Dim PrinterScope As New ManagementScope("\\" & machineName & "\root\cimv2")
            PrinterScope.Connect()
            'Ask WMI to provide a list of Winn32 printer instances.
            Dim WMIQuery As New ObjectQuery("select DeviceID from Win32_Printer")
            'Assign scope and query to the ManagementObjectSearcher.
            Using DeviceSearcher As New ManagementObjectSearcher(PrinterScope, WMIQuery)
                'Execute the query and iterate through the list of printers gathering DeviceID.
                For Each CurrentPrinter As ManagementObject In DeviceSearcher.Get
                    'Append the device ID to the string of devices to be returned to caller.
                    CPrinters.AppendLine(CurrentPrinter.GetPropertyValue("DeviceID"))
                Next CurrentPrinter
                Return CPrinters.ToString
            End Using
        Catch wmiError As ManagementException
            Return String.Empty
        Catch comex As COMException
            Return String.Empty
        Catch ex As UnauthorizedAccessException
            ' An access-denied failure also shows a blocking message box before returning empty.
            MsgBox(String.Format(My.Resources.Errors.WorkstationPrinter_AccessDenied, machineName), MsgBoxStyle.OkOnly, My.Resources.Common.ProgramTitle)
            Return String.Empty
        End Try
    End Function

    Private WithEvents _bgWorker As Threading.Thread
    Private WithEvents _timer As System.Timers.Timer
    ''' <summary>
    ''' Fires when WMI has not answered within the interval and marks the machine unreachable,
    ''' unless a newer call has replaced the timer.
    ''' </summary>
    Private Sub timer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles _timer.Elapsed
        Dim timer As System.Timers.Timer = CType(sender, System.Timers.Timer)
        timer.Close()
        SetStatus(timer, WorkstationStatusCode.WorkstationUnreachable)
    End Sub
    ''' <summary>Sets the status for the call that made this timer, unless a later call has begun.</summary>
    Private Sub SetStatus(ByVal timer As System.Timers.Timer, ByVal status As WorkstationStatusCode)
        SyncLock _statusLockObject
            If timer Is _timer Then _currentStatus = status
        End SyncLock
    End Sub
    ''' <summary>
    ''' Captures the timer at start so its results apply only to the call that created it. Binding
    ''' the remote root\cimv2 namespace is the reachability test.
    ''' </summary>
    Private Sub bgWorkerWork()
        Dim timer As System.Timers.Timer = _timer
        Dim oGetOptions As ObjectGetOptions = New ObjectGetOptions
        oGetOptions.Timeout = TimeSpan.FromMilliseconds(TimeoutIntervalInMilliseconds)    'GetObject seems to ignore this.

        Try
            timer.Start()
            Using oWorkstation As ManagementObject = New ManagementObject("\\" & _machineName & "\root\cimv2", oGetOptions)
                If (oWorkstation Is Nothing OrElse oWorkstation.SystemProperties Is Nothing) Then
                    SetStatus(timer, WorkstationStatusCode.WorkstationUnreachable)
                Else
                    SetStatus(timer, WorkstationStatusCode.Verified)
                End If
            End Using
            timer.Stop()
        Catch wmiError As ManagementException
            SetStatus(timer, WorkstationStatusCode.WorkstationUnreachable)
        Catch comex As COMException
            SetStatus(timer, WorkstationStatusCode.WorkstationUnreachable)
        Catch unauthorized As UnauthorizedAccessException
            ' A denied connection means the machine answered, so it maps to code 1 rather than
            ' unreachable.
            SetStatus(timer, WorkstationStatusCode.PrinterUnreachable)
        End Try
        ' Closing the timer here means it cannot fire after the caught failures above.
        timer.Close()
    End Sub

End Class
