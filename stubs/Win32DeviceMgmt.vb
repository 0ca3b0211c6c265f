' Stand-in for Win32DeviceMgmt (SetupAPI), built on machines that are not Windows: one entry for
' each attached stand-in scanner (ScannerBus.vb).
Public Class Win32DeviceMgmt
    Public Class DeviceInfo
        Public name As String
        Public bus_description As String
        Public location_info As String
    End Class

    Public Shared Function GetAllCOMPorts() As List(Of DeviceInfo)
        Return ScannerBus.AttachedScanners().Select(Function(s) New DeviceInfo With {.name = s.PortName, .bus_description = s.Description, .location_info = s.Location}).ToList()
    End Function
End Class
