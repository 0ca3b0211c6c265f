Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The present devices of the Ports setup class, read through SetupAPI: for each, its port name,
''' the description its bus reports (the text a scanner puts in its USB descriptor) and its
''' location.
''' </summary>
Public Class Win32DeviceMgmt
    Public Class DeviceInfo
        Public name As String
        Public bus_description As String
        Public location_info As String
    End Class

    ''' <summary>
    ''' Restricts the set to devices present now, not every Ports device ever installed.
    ''' </summary>
    Private Const DIGCF_PRESENT As Integer = &H2
    Private Const DICS_FLAG_GLOBAL As Integer = 1
    Private Const DIREG_DEV As Integer = 1
    Private Const KEY_QUERY_VALUE As Integer = 1
    Private Const SPDRP_LOCATION_INFORMATION As Integer = &HD
    ''' <summary>
    ''' The setup class of Windows' Ports (COM &amp; LPT) devices.
    ''' </summary>
    Private Shared ReadOnly GUID_DEVCLASS_PORTS As New Guid("4d36e978-e325-11ce-bfc1-08002be10318")
    Private Shared ReadOnly INVALID_HANDLE_VALUE As New IntPtr(-1)

    ''' <summary>
    ''' cbSize must hold the size of this structure before enumerating, or SetupAPI rejects the
    ''' call. GetAllCOMPorts sets it once and reuses the structure for each index.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SP_DEVINFO_DATA
        Public cbSize As Integer
        Public ClassGuid As Guid
        Public DevInst As Integer
        Public Reserved As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure DEVPROPKEY
        Public fmtid As Guid
        Public pid As Integer
    End Structure

    ''' <summary>
    ''' The bus-reported device description property. It comes back as a UTF-16 string, which
    ''' UnicodeText decodes.
    ''' </summary>
    Private Shared ReadOnly DEVPKEY_Device_BusReportedDeviceDesc As New DEVPROPKEY With {.fmtid = New Guid("540b947e-8b40-45bc-a8a2-6a0b894cbda2"), .pid = 4}

    ''' <summary>
    ''' CharSet.Unicode binds the W entry points, so every string read through them is UTF-16.
    ''' </summary>
    <DllImport("setupapi.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Integer) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Shared Function SetupDiEnumDeviceInfo(ByVal DeviceInfoSet As IntPtr, ByVal MemberIndex As Integer, ByRef DeviceInfoData As SP_DEVINFO_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Shared Function SetupDiOpenDevRegKey(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA, ByVal Scope As Integer, ByVal HwProfile As Integer, ByVal KeyType As Integer, ByVal samDesired As Integer) As IntPtr
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetDeviceRegistryProperty(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA, ByVal Prop As Integer, ByRef PropertyRegDataType As Integer, ByVal PropertyBuffer() As Byte, ByVal PropertyBufferSize As Integer, ByRef RequiredSize As Integer) As Boolean
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetDeviceProperty(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA, ByRef PropertyKey As DEVPROPKEY, ByRef PropertyType As Integer, ByVal PropertyBuffer() As Byte, ByVal PropertyBufferSize As Integer, ByRef RequiredSize As Integer, ByVal Flags As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Returns the Win32 error code directly (0 on success) rather than through the last error,
    ''' which is why SetLastError is not set.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function RegQueryValueEx(ByVal hKey As IntPtr, ByVal lpValueName As String, ByVal lpReserved As IntPtr, ByRef lpType As Integer, ByVal lpData() As Byte, ByRef lpcbData As Integer) As Integer
    End Function

    <DllImport("advapi32.dll")>
    Private Shared Function RegCloseKey(ByVal hKey As IntPtr) As Integer
    End Function

    Public Shared Function GetAllCOMPorts() As List(Of DeviceInfo)
        Dim devices As New List(Of DeviceInfo)
        Dim hDevInfoSet As IntPtr = SetupDiGetClassDevs(GUID_DEVCLASS_PORTS, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT)
        ' Win32Exception with no arguments takes the last Win32 error, which SetLastError keeps
        ' for it.
        If hDevInfoSet = INVALID_HANDLE_VALUE Then Throw New ComponentModel.Win32Exception()
        Try
            Dim devInfo As New SP_DEVINFO_DATA
            devInfo.cbSize = Marshal.SizeOf(devInfo)
            Dim index As Integer = 0
            ' Indexes count up from 0 until SetupDiEnumDeviceInfo returns False, which it does
            ' past the last device or on any other failure.
            While SetupDiEnumDeviceInfo(hDevInfoSet, index, devInfo)
                ' Each lookup gives "" instead of throwing, so a device missing one property is
                ' still listed.
                devices.Add(New DeviceInfo With {
                    .name = GetPortName(hDevInfoSet, devInfo),
                    .bus_description = GetBusDescription(hDevInfoSet, devInfo),
                    .location_info = GetLocationInfo(hDevInfoSet, devInfo)})
                index += 1
            End While
        Finally
            ' The device set is freed even when a lookup throws.
            SetupDiDestroyDeviceInfoList(hDevInfoSet)
        End Try
        Return devices
    End Function

    ''' <summary>
    ''' The "PortName" value of the device's registry key, such as "COM3".
    ''' </summary>
    Private Shared Function GetPortName(ByVal hDevInfoSet As IntPtr, ByRef devInfo As SP_DEVINFO_DATA) As String
        ' Opens the device's hardware key for reading only. Failure gives INVALID_HANDLE_VALUE and
        ' an empty name.
        Dim hKey As IntPtr = SetupDiOpenDevRegKey(hDevInfoSet, devInfo, DICS_FLAG_GLOBAL, 0, DIREG_DEV, KEY_QUERY_VALUE)
        If hKey = INVALID_HANDLE_VALUE Then Return ""
        Try
            ' 512 bytes hold 256 UTF-16 characters. size goes in as the capacity and comes back as
            ' the number of bytes written, NUL included.
            Dim buf(511) As Byte
            Dim size As Integer = buf.Length
            Dim type As Integer
            ' Any non-zero code, such as a missing value or one too long for the buffer, gives "".
            If RegQueryValueEx(hKey, "PortName", IntPtr.Zero, type, buf, size) <> 0 Then Return ""
            Return UnicodeText(buf, size)
        Finally
            RegCloseKey(hKey)
        End Try
    End Function

    Private Shared Function GetBusDescription(ByVal hDevInfoSet As IntPtr, ByRef devInfo As SP_DEVINFO_DATA) As String
        Dim buf(1023) As Byte
        Dim size, type As Integer
        ' Flags must be 0. A property that is absent or longer than 1024 bytes makes the call
        ' fail, and the result is "".
        If Not SetupDiGetDeviceProperty(hDevInfoSet, devInfo, DEVPKEY_Device_BusReportedDeviceDesc, type, buf, buf.Length, size, 0) Then Return ""
        Return UnicodeText(buf, size)
    End Function

    Private Shared Function GetLocationInfo(ByVal hDevInfoSet As IntPtr, ByRef devInfo As SP_DEVINFO_DATA) As String
        Dim buf(1023) As Byte
        Dim size, type As Integer
        If Not SetupDiGetDeviceRegistryProperty(hDevInfoSet, devInfo, SPDRP_LOCATION_INFORMATION, type, buf, buf.Length, size) Then Return ""
        Return UnicodeText(buf, size)
    End Function

    Private Shared Function UnicodeText(ByVal buf() As Byte, ByVal size As Integer) As String
        ' size is capped at the buffer length, then trailing NULs are dropped. For example, "COM3"
        ' plus its NUL is 10 bytes and decodes to "COM3".
        Return Encoding.Unicode.GetString(buf, 0, Math.Min(size, buf.Length)).TrimEnd(ChrW(0))
    End Function
End Class
