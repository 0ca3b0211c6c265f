' Finds the serial ports of the supported USB scanner and holds shared helpers: a native byte
' comparison, OS-version support checks and the two-language message table. SearchScannerPorts
' joins WMI Plug and Play entities with the COM port list from Win32DeviceMgmt, matching them by
' port name. It returns one ScannerPort per qualifying port, with serial number, system version
' and location taken from the bus description. The message arrays are indexed with g_lang, and
' isLangJapanese reports whether the UI culture calls for Japanese unless English is forced.
Imports System.Runtime.InteropServices

Module CommonModule

    Const MivanixVID As String = "VID_065A"
    Const MivanixPID_1D As String = "PID_0009"
    Const MivanixPID_2D As String = "PID_A002"
    Const Rev0101 As String = "REV_0101"
    Const OPH_5000Rev As String = "REV_5000"
    ''' <summary>
    ''' Setup class GUID of the Windows Ports (COM and LPT) device class, compared
    ''' case-insensitively with each entity's ClassGuid.
    ''' </summary>
    Const Ports_GUID As String = "{4d36e978-e325-11ce-bfc1-08002be10318}"
    ''' <summary>
    ''' When True, isLangJapanese returns False even under a Japanese UI culture.
    ''' </summary>
    Public forceEnglish As Boolean = False

    ''' <summary>
    ''' Calls the C runtime memcmp directly on the arrays' bytes, with no check of their lengths.
    ''' </summary>
    <DllImport("msvcrt.dll", entrypoint:="memcmp", CallingConvention:=CallingConvention.Cdecl)> _
    Private Function memcmp(ByVal b1() As Byte, ByVal b2() As Byte, ByVal count As UIntPtr) As Integer
    End Function

    ''' <summary>
    ''' True when the first length bytes of both arrays match; length must not exceed either array's
    ''' size.
    ''' </summary>
    Friend Function ByteArrayCompare(ByVal a() As Byte, ByVal b() As Byte, ByVal length As Integer) As Boolean
        Return memcmp(a, b, length) = 0
    End Function

    ''' <summary>
    ''' One detected port. IsDuplicate marks a name shared by more than one COM entry, and
    ''' IsFormatRequired marks a device matched without the revision constant.
    ''' </summary>
    Class ScannerPort
        Public PortName As String
        Public LocationInfo As String
        Public Descriptor As String
        Public SerialNumber As String
        Public SystemVersion As String
        Public IsFormatRequired As Boolean
        Public IsDuplicate As Boolean
        Public Sub New(ByVal _portName As String, ByVal _location As String, _
                       ByVal _descriptor As String, ByVal _serialNumber As String, ByVal _systemVersion As String, ByVal _IsFormatRequired As Boolean, ByVal _IsDuplicate As Boolean)
            PortName = _portName
            LocationInfo = _location
            Descriptor = _descriptor
            SerialNumber = _serialNumber
            SystemVersion = _systemVersion
            IsFormatRequired = _IsFormatRequired
            IsDuplicate = _IsDuplicate
        End Sub
    End Class

    ''' <summary>
    ''' With bRequireSerialNumber, a port is listed only once a serial number has been parsed;
    ''' otherwise it is listed once any bus description is found. A port still lacking this after 20
    ''' passes is left out.
    ''' </summary>
    Friend Function SearchScannerPorts(ByVal bRequireSerialNumber) As List(Of ScannerPort)
        ' Captures the first "COM" plus digits in an entity's name, such as COM7 from a name
        ' ending in "(COM7)".
        Dim re As New System.Text.RegularExpressions.Regex("(COM\d+)")
        Dim portList As List(Of ScannerPort)
        While True

            ' retry as much as friend.  
            portList = New List(Of ScannerPort)
            ' Any exception discards the partial list and restarts the whole scan after 50 ms,
            ' with no cap on the number of attempts.
            Try
                Dim classType As Management.ManagementClass
                classType = New Management.ManagementClass("Win32_PnPEntity")
                Dim managementObjectCollection As Management.ManagementObjectCollection = classType.GetInstances()
                Dim devPorts As List(Of Win32DeviceMgmt.DeviceInfo) = Win32DeviceMgmt.GetAllCOMPorts()

                For Each obj As Management.ManagementObject In managementObjectCollection
                    Dim id_str As String = obj.Item("ClassGuid")
                    If id_str IsNot Nothing AndAlso id_str.Equals(Ports_GUID, StringComparison.InvariantCultureIgnoreCase) Then
                        Dim hardwareids As String() = obj.Item("HardwareID")
                        Dim portName As String = ""
                        Dim caption As String = obj.Item("Name")
                        Dim status As String = obj.Item("Status")
                        If caption IsNot Nothing Then
                            Dim m As System.Text.RegularExpressions.Match = re.Match(caption)
                            If m.Success Then
                                portName = m.Value
                            End If
                        End If

                        ' select own deivce and add to list
                        If (status IsNot Nothing And portName <> "" And Not hardwareids Is Nothing AndAlso hardwareids(0).StartsWith("USB") And status = "OK") Then
                            ' Only entries with a COM name, status "OK" and a first hardware ID
                            ' that begins with "USB" get here. That ID must also contain the
                            ' vendor ID and either the 2D product ID or the revision constant.
                            If hardwareids(0).Contains(MivanixVID) And (hardwareids(0).Contains(MivanixPID_2D) Or hardwareids(0).Contains(OPH_5000Rev)) Then
                                Dim locationInfo As String = ""
                                Dim descriptor As String = ""
                                Dim serialno As String = ""
                                Dim sw_version As String = ""
                                Dim bIsFormatRequired As Boolean = False
                                If Not hardwareids(0).Contains(OPH_5000Rev) Then
                                    bIsFormatRequired = True
                                End If
                                ' Up to 20 passes, 50 ms apart, re-read the COM list and wait for
                                ' the device details to appear.
                                Dim nret As Integer = 20

                                While nret > 0
                                    Dim cnt As Integer = 0
                                    For Each devPort As Win32DeviceMgmt.DeviceInfo In devPorts
                                        If devPort.name = portName Then
                                            ' After the ten-character prefix, the text up to "]"
                                            ' is the serial number and the text after the first
                                            ' ":" is the system version. For example, a remainder
                                            ' of "12345]:TH21J05M" gives serial "12345" and
                                            ' version "TH21J05M".
                                            If devPort.bus_description.StartsWith("OPH-5000i[") Then
                                                Dim desc_data As String = devPort.bus_description.Substring(10)
                                                If desc_data.IndexOf("]") > 0 Then
                                                    serialno = desc_data.Substring(0, desc_data.IndexOf("]"))
                                                End If
                                                If desc_data.IndexOf(":") > 0 AndAlso desc_data.IndexOf(":") + 1 < desc_data.Length Then
                                                    sw_version = desc_data.Substring(desc_data.IndexOf(":") + 1)
                                                End If
                                                descriptor = devPort.bus_description
                                                locationInfo = devPort.location_info
                                            ElseIf cnt < 1 Then
                                                If devPort.bus_description IsNot "" Then
                                                    descriptor = devPort.bus_description
                                                End If
                                                If devPort.location_info IsNot "" Then
                                                    locationInfo = devPort.location_info
                                                End If
                                            Else
                                                If Not descriptor.Contains("OPH-5000i[") And Not devPort.bus_description.Contains("Bluetooth") Then
                                                    If devPort.bus_description IsNot "" Then
                                                        descriptor = devPort.bus_description
                                                    End If
                                                    If devPort.location_info IsNot "" Then
                                                        locationInfo = devPort.location_info
                                                    End If
                                                End If
                                            End If
                                            ' A port without a location is labelled "None(COMn)",
                                            ' so LocationInfo is never empty.
                                            If locationInfo = "" Then
                                                locationInfo = "None(" + portName + ")"
                                            End If
                                            ' Counts the entries sharing this port name in the
                                            ' current pass; more than one marks the port as a
                                            ' duplicate.
                                            cnt += 1
                                        End If
                                    Next
                                    ' A missing version is reported as "N/A". Exit While leaves
                                    ' only the retry loop, so the scan continues with the next
                                    ' entity.
                                    If bRequireSerialNumber Then
                                        If serialno.Length > 0 Then
                                            'Add found device to portList
                                            If sw_version = "" Then
                                                sw_version = "N/A"
                                            End If
                                            portList.Add(New ScannerPort(portName, locationInfo, descriptor, serialno, sw_version, bIsFormatRequired, cnt > 1))
                                            Exit While
                                        End If
                                    Else

                                        If descriptor.Length > 0 Then
                                            If sw_version = "" Then
                                                sw_version = "N/A"
                                            End If
                                            portList.Add(New ScannerPort(portName, locationInfo, descriptor, serialno, sw_version, bIsFormatRequired, cnt > 1))
                                            Exit While
                                        End If
                                    End If
                                    Threading.Thread.Sleep(50)
                                    nret -= 1
                                    devPorts = Win32DeviceMgmt.GetAllCOMPorts()
                                End While
                            End If
                        End If
                    End If
                Next
            Catch e As Exception
                Threading.Thread.Sleep(50)
                Continue While
            End Try
            Exit While
        End While
        Return portList
    End Function

    ''' <summary>
    ''' Index into every message array: 0 selects English, 1 selects Japanese.
    ''' </summary>
    Public g_lang As Integer = 0
    Public Function isLangJapanese() As Boolean
        If Threading.Thread.CurrentThread.CurrentUICulture.Name = "ja-JP" And Not forceEnglish Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Compares the version as a string against a threshold for each prefix, and any other prefix
    ''' gives False. For example, "TH15J18" passes because "8" is greater than "7", while "TH15J17"
    ''' fails because it is a shorter prefix of "TH15J17M".
    ''' </summary>
    Public Function IsRemotePacSupported(ByVal version As String)
        Dim remotePacSupported As Boolean = False
        If version.StartsWith("TH15J") Then
            If version >= "TH15J17M" Then
                remotePacSupported = True
            Else
                remotePacSupported = False
            End If
        ElseIf version.StartsWith("TH21J") Then
            If version >= "TH21J05M" Then
                remotePacSupported = True
            Else
                remotePacSupported = False
            End If
        End If
        Return remotePacSupported
    End Function
    ''' <summary>
    ''' Uses the same string comparison with lower thresholds; "TH15J13A" passes because it begins
    ''' with "TH15J13" and is longer.
    ''' </summary>
    Public Function IsPacSupported(ByVal version As String)
        Dim isSupported As Boolean = False
        If version.StartsWith("TH15J") Then
            If version >= "TH15J13" Then
                isSupported = True
            Else
                isSupported = False
            End If
        ElseIf version.StartsWith("TH21J") Then
            If version >= "TH21J01" Then
                isSupported = True
            Else
                isSupported = False
            End If
        End If
        Return isSupported
    End Function

    ''' <summary>
    ''' Each message holds English at index 0 and Japanese at index 1 and is read as MSG_X(g_lang).
    ''' </summary>
    Public MSG_SYSTEM_VERSION() As String = {"System version", "システムバージョン"}
    Public MSG_OLD_VERSION() As String = {"Could not get the system version.", "システムバージョンを取得できません"}
    Public MSG_DIFFERENT_VERSION() As String = {"Different system version than this update.", "この更新と異なるバージョンです"}
    Public MSG_SAME_VERSION() As String = {"Same system version as this update.", "この更新と同じバージョンです"}
    Public MSG_NOT_COMPLETE() As String = {"The update has not been completed...", "更新が完了していません..."}
    Public MSG_UPDATE_FAILED() As String = {"The update failed.", "更新に失敗しました"}
    Public MSG_CONNECTING() As String = {"Connecting...", "接続中..."}
    Public MSG_UPDATING_OS() As String = {"Updating the OS...", "OS更新中..."}
    Public MSG_SENDING_PAC() As String = {"Transmitting the installation package...", "更新パッケージを送信中..."}
    Public MSG_SENDING_PAC_SUCCESS() As String = {"Transmission completed. Updating the system...", "更新パッケージの送信が完了しました。システムを更新中です..."}
    Public MSG_VERIFY_SUCCESS() As String = {"Successfully verified to be the same version as this update.", "この更新と同じバージョンであることを確認しました"}
    Public MSG_SENDING_KIT() As String = {"Transmitting the kit...", "キットを送信中..."}
    Public MSG_SENDING_KIT_SUCCESS() As String = {"Transmission completed.", "キットの送信が完了しました。"}
    Public MSG_VERIFY_KIT_SUCCESS() As String = {"Applied kit.", "キット送信済です"}
    Public MSG_VERIFY_OLDVER() As String = {"Check the result on the device screen.", "端末の画面で結果を確認してください"}
    Public MSG_UPDATE_BUTTON() As String = {"Update", "更新"}
    Public MSG_VERIFY_BUTTON() As String = {"Verify", "確認"}
    Public MSG_KIT_BUTTON() As String = {"Kit", "キット送信"}
    Public MSG_TOMEOUT_ERROR() As String = {"Communication timeout error!", "通信タイムアウトエラー"}
    Public MSG_RECEIVE_EXCEPTION() As String = {"Exception error while receiving!", "受信中に例外エラーが発生しました"}
    Public MSG_SEND_EXCEPTION() As String = {"Exception error while sending!", "送信中に例外エラーが発生しました"}
    Public MSG_COMM_ERROR() As String = {"Communication error!", "通信エラーが発生しました"}
    Public MSG_KIT_RESPONSE_STORAGE_ERROR() As String = {"Not enough capacity", "ストレージの空き容量が不足しています"}
    Public MSG_KIT_RESPONSE_INSTALL_ERROR() As String = {"Kit install is failed!", "キットのインストールに失敗しました"}
    Public MSG_WARNING_TITLE() As String = {"WARNING", "注意"}
    Public MSG_ERROR_TITLE() As String = {"Error", "エラー"}
    Public MSG_CHECKSUM_ERROR() As String = {"The checksum is wrong", "チェックサムが不正です"}
    Public MSG_SIGNATURE_ERROR() As String = {"This is an unsupported file", "サポートしていないファイルです"}
    Public MSG_DUPLICATE() As String = {"Duplicate COM port. Use another port or eliminate the duplication.", "COMポートが重複しています。他のCOMポートを使用するか、COMポートの重複を解消してください。"}
    ''' <summary>
    ''' Each language joins a warning and a question with a blank line, for a yes/no confirmation.
    ''' </summary>
    Public MSG_FORMAT_WARNING() As String = {"Updating this device will format the FlashDisk and you will lose all apps and data in the FlashDisk." _
                                             & vbCrLf & vbCrLf & _
                                             "Are you sure you want to update this device?", _
                                             "この端末を更新するとFlashDiskがフォーマットされ、FlashDisk内のすべてのアプリやデータが失われます。" _
                                             & vbCrLf & vbCrLf & _
                                             "この端末を更新してもよろしいですか?"}
End Module
