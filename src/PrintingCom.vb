''' <summary>
''' Base class of the COM controls: answers the browser's IObjectSafety calls so that a web page may script them.
''' </summary>
<ComVisible(True)>
Public MustInherit Class PrintingCom
    Implements IObjectSafety

    Private Const INTERFACESAFE_FOR_UNTRUSTED_CALLER As Integer = 1
    Private Const INTERFACESAFE_FOR_UNTRUSTED_DATA As Integer = 2
    Private Const S_OK As Integer = 0

    Public Function GetInterfaceSafetyOptions(ByRef riid As Guid, ByRef pdwSupportedOptions As Integer, ByRef pdwEnabledOptions As Integer) As Integer Implements IObjectSafety.GetInterfaceSafetyOptions
        pdwSupportedOptions = INTERFACESAFE_FOR_UNTRUSTED_CALLER Or INTERFACESAFE_FOR_UNTRUSTED_DATA
        pdwEnabledOptions = pdwSupportedOptions
        Return S_OK
    End Function

    Public Function SetInterfaceSafetyOptions(ByRef riid As Guid, ByVal dwOptionSetMask As Integer, ByVal dwEnabledOptions As Integer) As Integer Implements IObjectSafety.SetInterfaceSafetyOptions
        Return S_OK
    End Function
End Class
