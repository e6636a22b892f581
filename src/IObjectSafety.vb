Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' Provides a possible solution to IE controls being blocked in a web page due to a mysterious "Active Content Settings" problem in Internet Options.
''' </summary>
''' <remarks>
''' This is important when hosting an ActiveX component in a web app (or even just a normal Windows app). The problem is that you don't want to display the security warning that says:
''' "The publisher could not be verified. Are you sure you want to run this software?"
'''  Fortunately, the broken button that represents this component can also be fixed by implementing a couple of COM Interop interfaces in a class in this assembly. To make
'''  that work properly, you need to use a second delegating class as a sink to the original class that's is called back by internet explorer.</remarks>
''' <threadsafe static="True" instance="True" />
<ComImport(), Guid("CB5BDC81-93C1-11CF-8F20-00805F2CD064"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Friend Interface IObjectSafety
    <PreserveSig()> _
   Function GetInterfaceSafetyOptions(ByRef riid As Guid, ByRef pdwSupportedOptions As Integer, ByRef pdwEnabledOptions As Integer) As Integer

    <PreserveSig()> _
   Function SetInterfaceSafetyOptions(ByRef riid As Guid, ByVal dwOptionSetMask As Integer, ByVal dwEnabledOptions As Integer) As Integer
End Interface
