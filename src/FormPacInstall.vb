' Drives one device through a remote PAC update, or an optional kit update, as a phase machine
' held in PacPhase. Loading the form starts an Appload transfer. Once that succeeds, a
' ComportManagerPacInstaller watches for the target's serial port. After connecting, the form
' sends a request and compares the versions the target reports with the PAC's items. It then
' streams either a rebuilt PAC holding only the differing items or the kit image. Every transition
' goes through UpdatePhase, which also rearms TimerTimeout, and the event handlers from Appload,
' the port manager and both timers act only when PacPhase is the phase they expect.
Imports System.Runtime.InteropServices
Public Class FormPacInstall

    ''' <summary>
    ''' Raw PAC image; Load parses it into g_pacData, so it must be set before the form is shown.
    ''' </summary>
    Public g_pacImage() As Byte
    ''' <summary>
    ''' Optional kit image; when Nothing, g_kitData stays Nothing, and the kit phases, which read
    ''' g_kitImage.Length and g_kitData, must not be entered.
    ''' </summary>
    Public g_kitImage() As Byte
    ''' <summary>
    ''' When True, the choice in g_Regulatory replaces the PAC's own regulatory item; only "ETSI"
    ''' and "FCC" are acted on, and any other text queues no regulatory item.
    ''' </summary>
    Public g_OverridesPacRegulatory As Boolean = False
    Public g_Regulatory As String = ""
    ''' <summary>
    ''' List row for the target: status, progress, message, serial, version and port are written as
    ''' phases advance, and its PortName and LocationInfo are read once on Load.
    ''' </summary>
    Public g_item As DeviceListItem
    ''' <summary>
    ''' Used here only to drop the connected serial number from the device history.
    ''' </summary>
    Public g_device As DeviceList
    ''' <summary>
    ''' When False, the log window is closed with the form after a successful update; after a
    ''' failure it stays open either way.
    ''' </summary>
    Public g_keepLog As Boolean = False
    ''' <summary>
    ''' Source of the g_kitEnable and g_kitDeleteUserfile settings read on the kit route.
    ''' </summary>
    Public g_FormMain As FormMain
    Private g_PortName As String
    ''' <summary>
    ''' Physical USB location; handed to both Appload and the port manager, and used as the log
    ''' window title.
    ''' </summary>
    Private g_LocationInfo As String
    ''' <summary>
    ''' Set only on entering the Success phase; read by the Closed handler.
    ''' </summary>
    Private g_success As Boolean = False
    ''' <summary>
    ''' Together with g_FormMain.g_kitEnable, selects the kit route instead of the PAC route once
    ''' the target is detected, and makes Success arm a 30 s timer.
    ''' </summary>
    Public g_kitSend As Boolean = False

#Region "UsbDeviceNotification"
    '
    ' These windows Message is sent when a USB device is inserted or removed.
    '
    Private Const WM_DEVICECHANGE As UInt32 = &H219

    ''' <summary>
    ''' Base processing runs first; device-change messages are then forwarded to whichever of
    ''' Appload and the port manager currently exist, which is how both learn of USB inserts and
    ''' removals. After Appload succeeds or fails its reference is cleared, so later notifications
    ''' reach only the port manager.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = WM_DEVICECHANGE Then
            If AppLoadObject IsNot Nothing Then
                AppLoadObject.onDeviceChanged(m)
            End If

            If ComportMngrPac IsNot Nothing Then
                ComportMngrPac.onDeviceChanged(m)
            End If
        End If

    End Sub
#End Region

#Region "Initialize"
    Private WithEvents AppLoadObject As Appload
    ''' <summary>
    ''' Latches the first Transmitting event so the row's status switches to sendingOS once rather
    ''' than on every progress update.
    ''' </summary>
    Private sendingOS As Boolean = False
    ''' <summary>
    ''' Parsed from g_pacImage on Load; its header version becomes the file name and its items are
    ''' compared with the target's reported versions.
    ''' </summary>
    Private g_pacData As PacData  'PAC data to be copied to the target.
    Private g_pac_file_name As String   'pac file name to be copied.
    Private WithEvents ComportMngrPac As ComportManagerPacInstaller
    ''' <summary>
    ''' Port of the connected target, taken from the ConnectedEvent; every Send and
    ''' SendDisconnectAck goes through it, so it is Nothing until DetectUSBFromTarget sees a
    ''' connection.
    ''' </summary>
    Private TargetPort As ComportPacInstaller   '
    Private packetCount As Integer     'The number of packets sent for the phase. It is set during the SEND REQUEST or COPY PAC FILE phase and is used to calculate the progress bar percentage.
    ''' <summary>
    ''' Rebuilt PAC holding only the items the target needs; Nothing makes CopyPacFile send
    ''' NO_PAC_DATA instead of data.
    ''' </summary>
    Private g_pacDataSending As PacData
    Private g_kit_file_name As String   ' kit file name to be copied.
    Private g_kitData As PacData  'KIT data to be copied to the target.
    ''' <summary>
    ''' Kit image repackaged after an OK kit version reply; Nothing makes CopyKitFile send
    ''' KIT_NO_PAC_DATA.
    ''' </summary>
    Private g_kitDataSending As PacData

    ''' <summary>
    ''' Copies port and location from the row, parses the PAC, starts Appload and arms the 40 s
    ''' ApploadRequest timeout; the kit is parsed only when a kit image was supplied.
    ''' </summary>
    Private Sub FormPacInstaller_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        g_PortName = g_item.PortName
        g_LocationInfo = g_item.LocationInfo

        g_pacData = New PacData(g_pacImage)
        ' Dots become underscores, so version "1.2.3" gives "1_2_3"; the name is later copied as
        ' ASCII into a 16-byte field, so it must be at most 16 bytes or Array.Copy throws, and
        ' shorter names are zero-padded.
        g_pac_file_name = g_pacData.pacHead.pac_version.Replace(".", "_")
        If g_kitImage IsNot Nothing Then g_kitData = New PacData(g_kitImage)

        g_item.status = DeviceListItem.statusValue.connecting

        ' Appload runs on its own from here; its results come back only through
        ' AppLoadObject_ProgressEvent.
        AppLoadObject = New Appload(Me, g_pacData, g_PortName, g_LocationInfo)

        UpdatePhase(phasePac.ApploadRequest)
    End Sub

    ''' <summary>
    ''' ActivityCount lives on FormMain and is decremented once per closed installer form. The log
    ''' window is closed only when the update succeeded and g_keepLog is False, so failure logs
    ''' remain visible.
    ''' </summary>
    Private Sub FormPacInstall_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        FormMain.ActivityCount -= 1
        If (g_success And Not g_keepLog And log IsNot Nothing) Then
            log.Close()
        End If
    End Sub

    ''' <summary>
    ''' Maps Appload states onto the row: Transmitting updates progress, Success moves to
    ''' Initialize, and Failed records the message and goes straight to Terminate. The Failed phase
    ''' is skipped here because it calls ComportMngrPac.CloseErrorPort, and the port manager does
    ''' not exist yet.
    ''' </summary>
    Private Sub AppLoadObject_ProgressEvent(e As Appload.ProgressEventArgs) Handles AppLoadObject.ProgressEvent
        Select Case e.State
            Case Appload.AppLoadState.Connected

            Case Appload.AppLoadState.Transmitting
                If Not sendingOS Then
                    g_item.status = DeviceListItem.statusValue.sendingOS
                    sendingOS = True
                End If
                g_item.Progress = e.Percent

            Case Appload.AppLoadState.Success
                ' Clearing the reference detaches the WithEvents handler and stops WndProc from
                ' forwarding to it.
                AppLoadObject = Nothing
                UpdatePhase(phasePac.Initialize)

            Case Appload.AppLoadState.Failed
                g_item.StatusMsg = e.Message
                g_item.status = DeviceListItem.statusValue.ErrorMessage_discardable
                AppLoadObject = Nothing
                UpdatePhase(phasePac.Terminate)

        End Select
    End Sub

    Public Enum phasePac As Integer
        ApploadRequest
        Initialize          'Dispose Appload, register ComportMngrPac event handler
        DetectUSBFromTarget 'Wait for INERT message from ComportMngrPac
        SendRequest         'Receipt of INSERT message from ComportMngrPac will send a "PAC REMOTE" message to the target device.
        CopyPacFile         'Copy the PAC file to the target PC.
        WaitDisconnect      'Waiting for the Disconnect message from the target device.
        RequestAppload      'Wait for Appload to start (normal Insert event for a target device).
        SendKitRequest      ' Send Kit request to target
        SendKitOption       ' Send Kit option
        CopyKitFile         ' Copy Kit files 
        WaitKitResult       ' Wait kit result
        Success
        Failed
        Terminate
        WaitErrorDisconnect
        ErrorReceived
    End Enum
    ''' <summary>
    ''' Set only by UpdatePhase, and only after that case has sent its messages and armed its timer.
    ''' </summary>
    Public PacPhase As phasePac

    ''' <summary>
    ''' Enters newPhase. Each case performs its entry action (sending messages, closing ports or
    ''' closing the form), rearms TimerTimeout with that phase's limit and then records PacPhase.
    ''' Initialize and Failed record nothing and recurse into DetectUSBFromTarget and Terminate, so
    ''' PacPhase never holds those two values.
    ''' </summary>
    Private Sub UpdatePhase(ByVal newPhase As phasePac)
        Select Case newPhase
            Case phasePac.ApploadRequest
                '
                ' Wait for Appload to start. No action required.
                ' 
                TimerTimeout.Stop()                     ' Wait for Appload up to 40 seconds.
                TimerTimeout.Interval = 40000
                TimerTimeout.Start()

                PacPhase = newPhase

            Case phasePac.Initialize
                '
                ' Dispose Appload, register ComportMngrPac event handler        
                '
                ComportMngrPac = New ComportManagerPacInstaller(Me, g_LocationInfo)

                UpdatePhase(phasePac.DetectUSBFromTarget)


            Case phasePac.DetectUSBFromTarget
                '
                ' Wait for INERT message from ComportMngrPac. No action required.
                '
                TimerTimeout.Stop()
                TimerTimeout.Interval = 40000            'Wait for the target device to be detected until AppLoad is completed.
                TimerTimeout.Start()

                PacPhase = newPhase

            Case phasePac.SendRequest
                '
                ' Receipt of INSERT message from ComportMngrPac will send a "PAC REMOTE" message 
                ' to the target device. Start a 20 secs timer and proceed to the copy phase.
                '
                TimerTimeout.Stop()
                ' The request carries the local date and time and the PAC file name with
                ' dataLength 0; the target's CMD_PACREMOTE_NOTIFY_VERSION reply is handled in
                ' ComportMngr_ReceivedEvent.
                g_item.status = DeviceListItem.statusValue.SendingPac

                ' send a message.
                Dim msgSend As PacRemoteUpdateRequestMessage
                ' Marshal.SizeOf measures the type's layout, not the field contents; 4 + 4 + 16 +
                ' 2 + 5 bytes make 31, rounded to 32 by the 4-byte alignment.
                Dim sizeOFMsg As Integer = Marshal.SizeOf(msgSend)
                Dim sysDate As Date = Date.Now
                msgSend.year = sysDate.Year
                msgSend.mon = sysDate.Month
                msgSend.day = sysDate.Day
                msgSend.hour = sysDate.Hour
                msgSend.min = sysDate.Minute
                msgSend.sec = sysDate.Second
                msgSend.cmd = CMD_PACREMOTE.CMD_PACREMOTE_REQUEST
                msgSend.dataLength = 0
                msgSend.pacFileName = New Byte(15) {}
                Dim tmpArray() As Byte = System.Text.Encoding.ASCII.GetBytes(g_pac_file_name)
                Array.Copy(tmpArray, msgSend.pacFileName, tmpArray.Length)
                '
                Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                Marshal.StructureToPtr(msgSend, ptr, False)
                Dim sendData(0 To sizeOFMsg - 1) As Byte
                Marshal.Copy(ptr, sendData, 0, sizeOFMsg)
                Marshal.FreeHGlobal(ptr)
                TargetPort.Send(sendData, False)
                ' Counts the single request packet; progress is computed only in the copy phases,
                ' which reset this count.
                packetCount = 1

                TimerTimeout.Interval = 20000               'Set the time to wait for the execution of RMCS.exe and the installation of the update on the target device to complete at 20 seconds.
                TimerTimeout.Start()

                PacPhase = newPhase

            Case phasePac.CopyPacFile
                '
                ' Copy the PAC file to the target PC.
                '
                TimerTimeout.Stop()

                ' send a message.
                Dim msgSend As PacRemoteUpdateRequestMessage
                Dim sizeOFMsg As Integer = Marshal.SizeOf(msgSend)
                Dim sysDate As Date = Date.Now
                msgSend.year = sysDate.Year
                msgSend.mon = sysDate.Month
                msgSend.day = sysDate.Day
                msgSend.hour = sysDate.Hour
                msgSend.min = sysDate.Minute
                msgSend.sec = sysDate.Second

                If g_pacDataSending IsNot Nothing Then

                    msgSend.cmd = CMD_PACREMOTE.CMD_PACREMOTE_BEGIN_PAC_DATA
                    msgSend.dataLength = g_pacDataSending.pacImage.Length
                    msgSend.pacFileName = New Byte(15) {}
                    Dim tmpArray() As Byte = System.Text.Encoding.ASCII.GetBytes(g_pac_file_name)
                    Array.Copy(tmpArray, msgSend.pacFileName, tmpArray.Length)

                    Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                    Marshal.StructureToPtr(msgSend, ptr, False)
                    Dim sendData(0 To sizeOFMsg - 1) As Byte
                    Marshal.Copy(ptr, sendData, 0, sizeOFMsg)
                    Marshal.FreeHGlobal(ptr)
                    TargetPort.Send(sendData, True)
                    packetCount = 1

                    ' after that, send data from PAC file
                    Dim offset As Integer = 0
                    ' Example: a 10,000-byte PAC goes out as 3776, 3776 and 2448 bytes, so
                    ' packetCount becomes 4; an empty image sends only the header.
                    While offset < g_pacDataSending.pacImage.Length
                        Dim send_length As Integer
                        If g_pacDataSending.pacImage.Length - offset >= 3776 Then
                            send_length = 3776
                        Else
                            send_length = g_pacDataSending.pacImage.Length - offset
                        End If
                        Dim pacData(0 To send_length - 1) As Byte
                        Array.Copy(g_pacDataSending.pacImage, offset, pacData, 0, send_length)
                        TargetPort.Send(pacData, True)
                        packetCount += 1
                        offset += send_length
                    End While
                Else
                    '
                    msgSend.cmd = CMD_PACREMOTE.CMD_PACREMOTE_NO_PAC_DATA
                    Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                    Marshal.StructureToPtr(msgSend, ptr, False)
                    Dim sendData(0 To sizeOFMsg - 1) As Byte
                    Marshal.Copy(ptr, sendData, 0, sizeOFMsg)
                    Marshal.FreeHGlobal(ptr)
                    TargetPort.Send(sendData, True)
                    packetCount = 1
                End If

                ' A final Send of Nothing with False follows every PAC transfer, whichever header
                ' was sent.
                TargetPort.Send(Nothing, False)

                ' Progress restarts at 0 for the copy; ComportMngr_ProgressEvent raises it as
                ' packets drain.
                g_item.Progress = 0

                ' Every Progress event during the copy restarts this 20 s limit, so it bounds the
                ' gap between events rather than the whole transfer.
                TimerTimeout.Interval = 20000            ' Wait for the PAC file to be copied in 20 seconds.
                TimerTimeout.Start()

                PacPhase = newPhase

            Case phasePac.SendKitRequest
                '
                ' Receipt of INSERT message from ComportMngrPac will send a "PAC REMOTE" message 
                ' to the target device. Start a 20 secs timer and proceed to the copy phase.
                '
                TimerTimeout.Stop()
                ' Kit route: KIT_REQUEST, carrying the kit length and the fixed name "DateTime",
                ' is followed at once by a KitOptionMessage, both before any reply, and
                ' packetCount counts the two. The target's KIT_NOTIFY_VERSION reply is handled in
                ' ComportMngr_ReceivedEvent.
                g_item.status = DeviceListItem.statusValue.SendingKit

                ' send a message.
                Dim msgSend As PacRemoteUpdateRequestMessage
                Dim sizeOFMsg As Integer = Marshal.SizeOf(msgSend)
                Dim sysDate As Date = Date.Now
                msgSend.year = sysDate.Year
                msgSend.mon = sysDate.Month
                msgSend.day = sysDate.Day
                msgSend.hour = sysDate.Hour
                msgSend.min = sysDate.Minute
                msgSend.sec = sysDate.Second
                msgSend.cmd = CMD_PACREMOTE.KIT_REQUEST
                ' g_kitImage must not be Nothing here; this route is chosen by g_kitEnable and
                ' g_kitSend alone, not by whether a kit image was loaded.
                msgSend.dataLength = g_kitImage.Length
                msgSend.pacFileName = New Byte(15) {}
                Dim tmpArray() As Byte = System.Text.Encoding.ASCII.GetBytes("DateTime")
                Array.Copy(tmpArray, msgSend.pacFileName, tmpArray.Length)
                '
                Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                Marshal.StructureToPtr(msgSend, ptr, False)
                Dim sendData(0 To sizeOFMsg - 1) As Byte
                Marshal.Copy(ptr, sendData, 0, sizeOFMsg)
                Marshal.FreeHGlobal(ptr)
                TargetPort.Send(sendData, False)
                packetCount = 1

                ' send a KitOPtionMessage right after request
                Dim msgOption As KitOptionMessage
                sizeOFMsg = Marshal.SizeOf(msgOption)
                msgOption.cmd = CMD_PACREMOTE.KIT_OPTION
                ' userfileDelete comes from the main form setting, and userfileLength is the
                ' summed size of the kit's PAC_MASTER_KIND_FILE items as returned by
                ' itemTotalSizeOf.
                msgOption.userfileDelete = g_FormMain.g_kitDeleteUserfile
                msgOption.userfileLength = g_kitData.itemTotalSizeOf(PAC_DATA_INFO.DataKind.PAC_MASTER_KIND_FILE)
                ptr = Marshal.AllocHGlobal(sizeOFMsg)
                Marshal.StructureToPtr(msgOption, ptr, False)
                Dim sendData1(0 To sizeOFMsg - 1) As Byte
                Marshal.Copy(ptr, sendData1, 0, sizeOFMsg)
                Marshal.FreeHGlobal(ptr)
                TargetPort.Send(sendData1, False)
                packetCount += 1

                TimerTimeout.Interval = 20000            'Set the time to wait for the execution of RMCS.exe and the installation of the update on the target device to complete at 20 seconds.
                TimerTimeout.Start()

                PacPhase = newPhase

            Case phasePac.CopyKitFile
                '
                ' Copy the KIT file to the target PC.
                '
                TimerTimeout.Stop()

                ' send a message.
                Dim msgSend As PacRemoteUpdateRequestMessage
                Dim sizeOFMsg As Integer = Marshal.SizeOf(msgSend)
                Dim sysDate As Date = Date.Now
                msgSend.year = sysDate.Year
                msgSend.mon = sysDate.Month
                msgSend.day = sysDate.Day
                msgSend.hour = sysDate.Hour
                msgSend.min = sysDate.Minute
                msgSend.sec = sysDate.Second

                If g_kitDataSending IsNot Nothing Then

                    msgSend.cmd = CMD_PACREMOTE.KIT_BEGIN_PAC_DATA
                    msgSend.dataLength = g_kitDataSending.pacImage.Length
                    msgSend.pacFileName = New Byte(15) {}
                    Dim tmpArray() As Byte = System.Text.Encoding.ASCII.GetBytes("KIT")
                    Array.Copy(tmpArray, msgSend.pacFileName, tmpArray.Length)

                    Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                    Marshal.StructureToPtr(msgSend, ptr, False)
                    Dim sendData(0 To sizeOFMsg - 1) As Byte
                    Marshal.Copy(ptr, sendData, 0, sizeOFMsg)
                    Marshal.FreeHGlobal(ptr)
                    TargetPort.Send(sendData, True)
                    packetCount = 1

                    ' after that, send data from PAC file
                    Dim offset As Integer = 0
                    While offset < g_kitDataSending.pacImage.Length
                        Dim send_length As Integer
                        If g_kitDataSending.pacImage.Length - offset >= 3776 Then
                            send_length = 3776
                        Else
                            send_length = g_kitDataSending.pacImage.Length - offset
                        End If
                        Dim kitData(0 To send_length - 1) As Byte
                        Array.Copy(g_kitDataSending.pacImage, offset, kitData, 0, send_length)
                        TargetPort.Send(kitData, True)
                        packetCount += 1
                        offset += send_length
                    End While
                Else
                    msgSend.cmd = CMD_PACREMOTE.KIT_NO_PAC_DATA
                    Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                    Marshal.StructureToPtr(msgSend, ptr, False)
                    Dim sendData(0 To sizeOFMsg - 1) As Byte
                    Marshal.Copy(ptr, sendData, 0, sizeOFMsg)
                    Marshal.FreeHGlobal(ptr)
                    TargetPort.Send(sendData, True)
                    packetCount = 1
                End If

                TargetPort.Send(Nothing, False)

                ' Progress restarts at 0; ComportMngr_ProgressEvent raises it and restarts the 20
                ' s limit while packets drain.
                g_item.Progress = 0

                TimerTimeout.Interval = 20000            ' Wait for the KIT file to be copied in 20 seconds.
                TimerTimeout.Start()

                PacPhase = newPhase

            Case phasePac.WaitKitResult
                '
                ' Wait Kit result reponse (approximate time estimated from Kit size)
                '

                TimerTimeout.Stop()
                ' In Visual Basic, integer division binds more loosely than multiplication, so the
                ' kit size is divided by 10240. A 10,485,760-byte kit adds 1024 ms, giving a limit
                ' of 21,024 ms. Progress events do not extend this timer.
                TimerTimeout.Interval = (20000 + g_kitData.pacImage.Length \ 1024 * 10)
                TimerTimeout.Start()

                PacPhase = newPhase

            Case phasePac.WaitDisconnect
                '
                ' Waiting for the Disconnect message from the target device.
                '
                TimerTimeout.Stop()
                TimerTimeout.Interval = 20000
                TimerTimeout.Start()

                PacPhase = newPhase

            Case phasePac.WaitErrorDisconnect
                '
                ' Waiting for the Disconnect message from the target device.
                '
                TimerTimeout.Stop()
                TimerTimeout.Interval = 20000
                TimerTimeout.Start()

                PacPhase = newPhase

            Case phasePac.RequestAppload
                '
                ' Wait for Appload to start (normal Insert event for a target device).
                '
                TimerTimeout.Stop()
                TimerTimeout.Interval = 20000
                TimerTimeout.Start()
                TimerSendRequest.Interval = 5000
                TimerSendRequest.Start()

                PacPhase = newPhase

            Case phasePac.Success
                '
                'The update is complete and the update was successful.
                'Close the remote PAC connection and display the success information on form.
                '
                TimerTimeout.Stop()
                g_item.Progress = 100
                If g_FormMain.g_kitEnable And g_kitSend Then
                    g_item.status = DeviceListItem.statusValue.SendingKitSuccess
                    TimerTimeout.Interval = 30000
                    TimerTimeout.Start()
                Else
                    g_item.status = DeviceListItem.statusValue.SendingPacSuccess
                End If

                ComportMngrPac.ClosePort()          'Disconnect COM port to avoid the plug & play of target device during RMCS installation.
                PacPhase = newPhase
                g_success = True

            Case phasePac.ErrorReceived
                '
                TimerTimeout.Stop()
                ComportMngrPac.ClosePort()          'Disconnect COM port to avoid the plug & play of target device during RMCS installation.
                PacPhase = newPhase

            Case phasePac.Failed
                '
                'The update failed.
                'Abort the connection and start Appload as usual.
                '
                TimerTimeout.Stop()
                ComportMngrPac.CloseErrorPort()
                UpdatePhase(phasePac.Terminate)

            Case phasePac.Terminate
                '
                TimerTimeout.Stop()
                PacPhase = newPhase
                If ComportMngrPac IsNot Nothing Then ComportMngrPac.Abort()
                Me.Close()

        End Select
    End Sub

    ''' <summary>
    ''' In Success, an expiry is the normal end of the kit wait. In any other phase, the row gets
    ''' the timeout message and the phase decides between Terminate and Failed.
    ''' </summary>
    Private Sub TimerTimeout_Tick(sender As Object, e As EventArgs) Handles TimerTimeout.Tick
        TimerTimeout.Stop()
        If PacPhase = phasePac.Success Then
            UpdatePhase(phasePac.Terminate)
        Else
            g_item.StatusMsg = MSG_TOMEOUT_ERROR(g_lang)
            g_item.status = DeviceListItem.statusValue.ErrorMessage
            Select Case PacPhase

                ' Before Initialize there is no port manager, and in the two disconnect waits the
                ' data exchange has finished, so these phases end without going through the Failed
                ' path's CloseErrorPort.
                Case phasePac.ApploadRequest
                    UpdatePhase(phasePac.Terminate)

                Case phasePac.WaitDisconnect
                    UpdatePhase(phasePac.Terminate)

                Case phasePac.WaitErrorDisconnect
                    UpdatePhase(phasePac.Terminate)

                ' Covers DetectUSBFromTarget, SendRequest, both copy phases, SendKitRequest,
                ' WaitKitResult and RequestAppload.
                Case Else
                    UpdatePhase(phasePac.Failed)

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Fires once, 2 s after the Connected event, and picks the route: kit when g_kitEnable and
    ''' g_kitSend are both True, PAC otherwise. If the phase has moved on, the tick is ignored.
    ''' </summary>
    Private Sub TimerSendRequest_Tick(sender As Object, e As EventArgs) Handles TimerSendRequest.Tick
        '
        ' Timer has expired and not detected from target PC.
        '
        TimerSendRequest.Stop()

        Select Case PacPhase
            Case phasePac.DetectUSBFromTarget
                If g_FormMain.g_kitEnable And g_kitSend Then
                    UpdatePhase(phasePac.SendKitRequest)
                Else
                    UpdatePhase(phasePac.SendRequest)
                End If

        End Select

    End Sub
    '
    Private Sub ComportMngr_ConectedEvent(sender As Object, e As ComportManagerPacInstaller.ConnectedEventArgs) Handles ComportMngrPac.ConnectedEvent
        ' Connections are acted on only during DetectUSBFromTarget. The handler records serial,
        ' version and port on the row and keeps e.Port as TargetPort for all later sends.
        Select Case PacPhase
            Case phasePac.DetectUSBFromTarget
                g_item.Serial = e.SerialNumber
                g_item.Version = e.SystemVersion
                g_item.PortName = e.PortName
                '
                ' remove device from Serial No history
                '
                g_device.RemoveOldDeviceHistory(e.SerialNumber)

                TargetPort = e.Port

                ' The 40 s detection timeout keeps running until SendRequest or SendKitRequest
                ' stops it.
                TimerSendRequest.Interval = 2000            ' Wait for the target device to be detected until the target PC starts automatically by AppLoad.
                TimerSendRequest.Start()
        End Select

    End Sub

    ''' <summary>
    ''' A disconnect is expected only in Success or ErrorReceived, where it ends the form; in any
    ''' other phase it is treated as a communication error and goes through Failed.
    ''' </summary>
    Private Sub ComportMngr_DisconectedEvent(sender As Object, e As ComportManagerPacInstaller.DisconnectedEventArgs) Handles ComportMngrPac.DisconnectedEvent

        Select Case PacPhase


            Case phasePac.Success
                '
                ' DisconnectedEvent is send when the PC is turned of, at the end of the reboot after installed
                '
                UpdatePhase(phasePac.Terminate)

            Case phasePac.ErrorReceived
                '
                ' DisconnectedEvent is send when the PC is turned on, at the end of the reboot after installed
                '
                UpdatePhase(phasePac.Terminate)

            Case Else
                g_item.StatusMsg = MSG_COMM_ERROR(g_lang)
                g_item.status = DeviceListItem.statusValue.ErrorMessage

                UpdatePhase(phasePac.Failed)

        End Select
    End Sub

    ''' <summary>
    ''' During either copy phase, each progress event restarts the 20 s timeout and sets progress
    ''' from the packets still queued. Example: packetCount 3 and RemainingPackets 1 give (3 - 1) *
    ''' 100 / 3 = 66.67, which CInt rounds to 67.
    ''' </summary>
    Private Sub ComportMngr_ProgressEvent(sender As Object, e As ComportPacInstaller.ProgressEventArgs) Handles ComportMngrPac.ProgressEvent
        Select Case PacPhase
            Case phasePac.CopyPacFile
                TimerTimeout.Stop()
                TimerTimeout.Interval = 20000            'Set the time to wait for the execution of RMCS.exe and the installation of the update on the target device to complete at 20 seconds.
                TimerTimeout.Start()
                Dim pctSent As Integer = CInt((packetCount - e.RemainingPackets) * 100 / packetCount)
                g_item.Progress = pctSent

            Case phasePac.CopyKitFile
                TimerTimeout.Stop()
                TimerTimeout.Interval = 20000            'Set the time to wait for the execution of RMCS.exe and the installation of the update on the target device to complete at 20 seconds.
                TimerTimeout.Start()
                Dim pctSent As Integer = CInt((packetCount - e.RemainingPackets) * 100 / packetCount)
                g_item.Progress = pctSent

        End Select

    End Sub

    ''' <summary>
    ''' Any port error, in any phase, sets the communication error message and goes through Failed.
    ''' </summary>
    Private Sub ComportMngr_ErrorEvent(sender As Object, e As ComportPacInstaller.ErrorEventArgs) Handles ComportMngrPac.ErrorEvent
        g_item.StatusMsg = MSG_COMM_ERROR(g_lang)
        g_item.status = DeviceListItem.statusValue.ErrorMessage

        UpdatePhase(phasePac.Failed)
    End Sub
    'Kit message struct
    Public Enum KIT_RESPONSE
        ''' <summary>
        ''' Codes returned in KitVersionMessage.result; any value but 0 ends the kit route, and the
        ''' number appears in the error text, for example "(1)".
        ''' </summary>
        KIT_RESPONSE_OK = 0
        KIT_RESPONSE_STORAGE_NOT_CAPACITY
        KIT_RESPONSE_STORAGE_ERROR
    End Enum

    ''' <summary>
    ''' Reply to KIT_REQUEST; the received bytes are copied over this marshalled layout, so field
    ''' order must match what the target sends, and kitInfo is stored on the row as received.
    ''' </summary>
    Private Structure KitVersionMessage
        Dim cmd As CMD_PACREMOTE                'PAC_OPTION:0x06
        Dim result As KIT_RESPONSE
        Dim kitInfo As KitInfo
    End Structure

    ''' <summary>
    ''' Sent right after KIT_REQUEST; laid out sequentially, 4 + 4 + 1 + 61 bytes make 70, rounded
    ''' to 72 by the 4-byte alignment.
    ''' </summary>
    Private Structure KitOptionMessage
        Dim cmd As CMD_PACREMOTE   'PAC_OPTION:0x06
        Dim userfileLength As UInt32
        Dim userfileDelete As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=61)>
        Dim reserve() As Byte ' reserve for future use
    End Structure


    ''' <summary>
    ''' Incoming data is read according to the current phase. SendRequest expects the version
    ''' report, the copy phases expect an image ACK, WaitKitResult expects the install result, and
    ''' the disconnect waits react only to DisconnectReqEvent. Each message is copied from the first
    ''' Marshal.SizeOf bytes of e.Message, so a shorter message makes Marshal.Copy throw.
    ''' </summary>
    Private Sub ComportMngr_ReceivedEvent(sender As Object, e As ComportPacInstaller.ReceivedEventArgs) Handles ComportMngrPac.ReceivedEvent

        If PacPhase = phasePac.SendRequest Then
            Select Case e.EventType
                Case ComportPacInstaller.receivedEventType.DataEvent
                    '
                    ' read message from peer
                    '
                    Dim msgNotify As New PacRemoteVersionMessage
                    Dim sizeOFMsg As Integer = Marshal.SizeOf(msgNotify)
                    Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                    Marshal.Copy(e.Message, 0, ptr, sizeOFMsg)
                    msgNotify = CType(Marshal.PtrToStructure(ptr,
                        GetType(PacRemoteVersionMessage)),
                        PacRemoteVersionMessage)
                    Marshal.FreeHGlobal(ptr)

                    Select Case msgNotify.cmd
                        Case CMD_PACREMOTE.CMD_PACREMOTE_NOTIFY_VERSION
                            '
                            ' Notify version message response (Pac satus message)
                            '
                            g_PacVer = g_pacData.pacHead.pac_version
                            ' A differing PAC version is remembered even if no item gets queued,
                            ' so makePacFile still builds a header-only PAC carrying the new
                            ' version.
                            If Not g_PacVer = System.Text.Encoding.ASCII.GetString(msgNotify.RDSEC_PacVer).Trim(Chr(0)) Then
                                g_PacVer_different = True
                            End If
                            ' assume uses new BT driver > ver 2.0.0, check old payload to send latest item
                            If g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.BOOTLOADER).version <> System.Text.Encoding.ASCII.GetString(msgNotify.BootVer).Trim(Chr(0)) _
                                Or g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE).version = "TH15J18" _
                                Or g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE).version = "TH21J06" Then
                                g_binBT = g_pacData.itemOf(PAC_DATA_INFO.DataKind.BOOTLOADER)
                                g_DataInfoBL = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.BOOTLOADER)
                            End If
                            Dim tmp_os() As Byte = g_pacData.itemOf(PAC_DATA_INFO.DataKind.OSIMAGE)
                            ' Reads the OS image's checksum as a little-endian UInt32 from bytes
                            ' 32 to 35; bytes 01 02 03 04 give &H04030201.
                            Dim tmp_checkSum As UInt32 = (((CUInt(tmp_os(35)) * 256 + CUInt(tmp_os(34))) * 256 + CUInt(tmp_os(33))) * 256 + CUInt(tmp_os(32)))
                            Dim os_version As String = System.Text.Encoding.ASCII.GetString(msgNotify.OsVer).Trim(Chr(0))
                            ' The OS is resent when its version differs, when
                            ' CommonModule.IsRemotePacSupported rejects the target's current OS
                            ' version, or when the checksums differ.
                            If g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE).version <> os_version _
                               Or Not CommonModule.IsRemotePacSupported(os_version) _
                                Or tmp_checkSum <> msgNotify.OsCheckSum Then
                                g_binOS = g_pacData.itemOf(PAC_DATA_INFO.DataKind.OSIMAGE)
                                g_DataInfoOS = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE)
                            End If
                            If g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.OPNSTD).version <> System.Text.Encoding.ASCII.GetString(msgNotify.RDSEC_OPNSTDVer).Trim(Chr(0)) Then
                                g_binOPNSTD = g_pacData.itemOf(PAC_DATA_INFO.DataKind.OPNSTD)
                                g_DataInfoOPNSTD = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.OPNSTD)
                            End If
                            If g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.WLANFW).version <> System.Text.Encoding.ASCII.GetString(msgNotify.WLANVer).Trim(Chr(0)) Then
                                g_binWLAN = g_pacData.itemOf(PAC_DATA_INFO.DataKind.WLANFW)
                                g_DataInfoWLAN = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.WLANFW)
                            End If
                            ' Decoder firmware comes from SCANNERFW, or from SCANNERFW_BIG only
                            ' when SCANNERFW is absent; it is queued when either the target's
                            ' current or its RDSEC decoder version differs.
                            If g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.SCANNERFW) IsNot Nothing Then
                                Dim tmp_version As String = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.SCANNERFW).version
                                If tmp_version <> System.Text.Encoding.ASCII.GetString(msgNotify.DecoderVer).Trim(Chr(0)) _
                                Or tmp_version <> System.Text.Encoding.ASCII.GetString(msgNotify.RDSEC_DecoderVer).Trim(Chr(0)) Then
                                    g_binDecoder = g_pacData.itemOf(PAC_DATA_INFO.DataKind.SCANNERFW)
                                    g_DataInfoDecoder = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.SCANNERFW)
                                End If
                            Else
                                If g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.SCANNERFW_BIG) IsNot Nothing Then
                                    Dim tmp_version As String = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.SCANNERFW_BIG).version
                                    If tmp_version <> System.Text.Encoding.ASCII.GetString(msgNotify.DecoderVer).Trim(Chr(0)) _
                                   Or tmp_version <> System.Text.Encoding.ASCII.GetString(msgNotify.RDSEC_DecoderVer).Trim(Chr(0)) Then
                                        g_binDecoder = g_pacData.itemOf(PAC_DATA_INFO.DataKind.SCANNERFW_BIG)
                                        g_DataInfoDecoder = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.SCANNERFW_BIG)
                                    End If
                                End If
                            End If
                            ' The booster item follows the decoder and is queued whenever a
                            ' decoder item is queued.
                            If g_DataInfoDecoder IsNot Nothing Then
                                g_binDecoderBooster = g_pacData.itemOf(PAC_DATA_INFO.DataKind.SCANNERFW_BOOSTER)
                                g_DataInfoDecoderBooster = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.SCANNERFW_BOOSTER)
                            End If
                            ' With the override, a regulatory item is built only if the target's
                            ' current value differs: a 512-byte item, version "1.0", whose first
                            ' byte is 0 for ETSI or 1 for FCC. Without it, the PAC's own
                            ' regulatory item is sent when its first byte differs from
                            ' WlanRegulatory.
                            If g_OverridesPacRegulatory Then
                                If g_Regulatory = "ETSI" And msgNotify.WlanRegulatory <> 0 Then
                                    ' Create binary file data containing the desired regulatory information
                                    Dim fileData() As Byte = New Byte(511) {}
                                    g_DataInfoRegulatory = New PAC_DATA_INFO(PAC_DATA_INFO.DataKind.REGULATORY, "1.0", fileData.Length, 0)
                                    ' Modify byte in array containing regulatory to 0 (indicates = ETSI)
                                    fileData(0) = 0
                                    ' Set global data definitions in order to indicate that a new item must be added to the existing PAC file
                                    g_binRegulatory = fileData
                                ElseIf g_Regulatory = "FCC" And msgNotify.WlanRegulatory <> 1 Then
                                    ' Create binary file data containing the desired regulatory information
                                    Dim fileData() As Byte = New Byte(511) {}
                                    g_DataInfoRegulatory = New PAC_DATA_INFO(PAC_DATA_INFO.DataKind.REGULATORY, "1.0", fileData.Length, 1)
                                    fileData(0) = 1
                                    ' Set global data definitions in order to indicate that a new item must be added to the existing PAC file
                                    g_binRegulatory = fileData
                                End If
                            Else
                                ' compare current regulatory on PAC file is same as PngData
                                If g_pacData.itemOf(PAC_DATA_INFO.DataKind.REGULATORY) IsNot Nothing Then
                                    If g_pacData.itemOf(PAC_DATA_INFO.DataKind.REGULATORY)(0) <> msgNotify.WlanRegulatory Then
                                        ' set regulatory data from PNG file
                                        g_binRegulatory = g_pacData.itemOf(PAC_DATA_INFO.DataKind.REGULATORY)
                                        g_DataInfoRegulatory = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.REGULATORY)
                                    End If
                                End If
                            End If

                            ' Nothing from makePacFile means nothing differs, and CopyPacFile
                            ' turns that into a NO_PAC_DATA message.
                            Dim tmpPac() As Byte = makePacFile()
                            If tmpPac IsNot Nothing Then
                                g_pacDataSending = New PacData(tmpPac)
                            Else
                                g_pacDataSending = Nothing
                            End If

                            UpdatePhase(phasePac.CopyPacFile)
                    End Select
                    '
            End Select
        ElseIf PacPhase = phasePac.CopyPacFile Then
            Select Case e.EventType
                Case ComportPacInstaller.receivedEventType.DataEvent
                    '
                    '
                    Dim msgStorageInfo As New PacRemoteMessageResponse
                    Dim sizeOFMsg As Integer = Marshal.SizeOf(msgStorageInfo)
                    Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                    Marshal.Copy(e.Message, 0, ptr, sizeOFMsg)
                    msgStorageInfo = CType(Marshal.PtrToStructure(ptr,
                        GetType(PacRemoteMessageResponse)),
                        PacRemoteMessageResponse)
                    Marshal.FreeHGlobal(ptr)
                    ' Any reply other than the image ACK fails the update.
                    Select Case msgStorageInfo.cmd
                        Case CMD_PACREMOTE.CMD_PACREMOTE_UPDATE_IMAGE_ACK
                            UpdatePhase(phasePac.WaitDisconnect)
                        Case Else
                            UpdatePhase(phasePac.Failed)
                    End Select

            End Select
            '
        ElseIf PacPhase = phasePac.SendKitRequest Then
            Select Case e.EventType
                Case ComportPacInstaller.receivedEventType.DataEvent
                    '
                    ' read message from peer
                    '
                    Dim msgNotify As New KitVersionMessage
                    Dim sizeOFMsg As Integer = Marshal.SizeOf(msgNotify)
                    Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                    Marshal.Copy(e.Message, 0, ptr, sizeOFMsg)
                    msgNotify = CType(Marshal.PtrToStructure(ptr,
                        GetType(KitVersionMessage)),
                        KitVersionMessage)
                    Marshal.FreeHGlobal(ptr)

                    Select Case msgNotify.cmd
                        Case CMD_PACREMOTE.KIT_NOTIFY_VERSION
                            '
                            ' Notify version message response (Pac satus message)
                            '
                            g_item.Kit = msgNotify.kitInfo

                            ' An OK result repackages g_kitImage for sending. Any other result
                            ' shows the storage error with its numeric code and waits for the
                            ' target to disconnect instead of failing at once.
                            If msgNotify.result = KIT_RESPONSE.KIT_RESPONSE_OK Then
                                If g_kitImage IsNot Nothing Then
                                    g_kitDataSending = New PacData(g_kitImage)
                                Else
                                    g_kitDataSending = Nothing
                                End If

                                UpdatePhase(phasePac.CopyKitFile)
                            Else

                                g_item.StatusMsg = MSG_KIT_RESPONSE_STORAGE_ERROR(g_lang) & "(" & msgNotify.result & ")"
                                g_item.status = DeviceListItem.statusValue.ErrorMessage
                                UpdatePhase(phasePac.WaitErrorDisconnect)

                            End If

                        Case Else
                            UpdatePhase(phasePac.Failed)
                    End Select
                    '
            End Select
            '
        ElseIf PacPhase = phasePac.CopyKitFile Then
            Select Case e.EventType
                Case ComportPacInstaller.receivedEventType.DataEvent
                    '
                    '
                    Dim msgStorageInfo As New PacRemoteMessageResponse
                    Dim sizeOFMsg As Integer = Marshal.SizeOf(msgStorageInfo)
                    Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                    Marshal.Copy(e.Message, 0, ptr, sizeOFMsg)
                    msgStorageInfo = CType(Marshal.PtrToStructure(ptr,
                        GetType(PacRemoteMessageResponse)),
                        PacRemoteMessageResponse)
                    Marshal.FreeHGlobal(ptr)
                    Select Case msgStorageInfo.cmd
                        Case CMD_PACREMOTE.KIT_UPDATE_IMAGE_ACK
                            UpdatePhase(phasePac.WaitKitResult)
                        Case Else
                            UpdatePhase(phasePac.Failed)
                    End Select

            End Select
            '
        ElseIf PacPhase = phasePac.WaitKitResult Then
            Select Case e.EventType
                Case ComportPacInstaller.receivedEventType.DataEvent
                    '
                    '
                    Dim msgUpdateResult As New PacRemoteMessageResponse
                    Dim sizeOFMsg As Integer = Marshal.SizeOf(msgUpdateResult)
                    Dim ptr As IntPtr = Marshal.AllocHGlobal(sizeOFMsg)
                    Marshal.Copy(e.Message, 0, ptr, sizeOFMsg)
                    msgUpdateResult = CType(Marshal.PtrToStructure(ptr,
                        GetType(PacRemoteMessageResponse)),
                        PacRemoteMessageResponse)
                    Marshal.FreeHGlobal(ptr)
                    ' ACK leads to the normal disconnect wait. NACK and any other reply go to
                    ' WaitErrorDisconnect, and only NACK replaces the row's message with the
                    ' install error.
                    Select Case msgUpdateResult.cmd
                        Case CMD_PACREMOTE.KIT_UPDATE_RESULT_ACK
                            UpdatePhase(phasePac.WaitDisconnect)
                        Case CMD_PACREMOTE.KIT_UPDATE_RESULT_NACK
                            g_item.StatusMsg = MSG_KIT_RESPONSE_INSTALL_ERROR(g_lang)
                            g_item.status = DeviceListItem.statusValue.ErrorMessage
                            UpdatePhase(phasePac.WaitErrorDisconnect)
                        Case Else
                            UpdatePhase(phasePac.WaitErrorDisconnect)
                    End Select

            End Select
            '
        ElseIf PacPhase = phasePac.WaitDisconnect Then
            Select Case e.EventType
                Case ComportPacInstaller.receivedEventType.DisconnectReqEvent
                    ' The disconnect request is acknowledged before entering Success, which closes
                    ' the port.
                    TargetPort.SendDisconnectAck()
                    UpdatePhase(phasePac.Success)
            End Select
        ElseIf PacPhase = phasePac.WaitErrorDisconnect Then
            Select Case e.EventType
                Case ComportPacInstaller.receivedEventType.DisconnectReqEvent
                    TargetPort.SendDisconnectAck()
                    UpdatePhase(phasePac.ErrorReceived)
                ' Other event types in this phase are ignored.
                Case Else
            End Select
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Numbering runs implicitly from 0, so member order fixes the wire values: REQUEST is 0,
    ''' KIT_OPTION is 6 and KIT_UPDATE_RESULT_NACK is 12. Inserting a member shifts every later
    ''' value.
    ''' </summary>
    Private Enum CMD_PACREMOTE As Integer
        CMD_PACREMOTE_REQUEST = 0
        CMD_PACREMOTE_NOTIFY_VERSION
        CMD_PACREMOTE_BEGIN_PAC_DATA
        CMD_PACREMOTE_UPDATE_IMAGE_ACK
        CMD_PACREMOTE_NO_PAC_DATA
        KIT_REQUEST
        KIT_OPTION
        KIT_NOTIFY_VERSION
        KIT_BEGIN_PAC_DATA
        KIT_UPDATE_IMAGE_ACK
        KIT_NO_PAC_DATA
        KIT_UPDATE_RESULT_ACK
        KIT_UPDATE_RESULT_NACK
    End Enum

    ''' <summary>
    ''' Header for requests and data transfers, marshalled in declaration order, so day precedes
    ''' month on the wire.
    ''' </summary>
    Private Structure PacRemoteUpdateRequestMessage
        Dim cmd As CMD_PACREMOTE
        Dim dataLength As UInt32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Dim pacFileName() As Byte
        Dim year As Int16
        Dim day As Byte
        Dim mon As Byte
        Dim hour As Byte
        Dim min As Byte
        Dim sec As Byte
    End Structure

    ''' <summary>
    ''' Only the leading command is read from ACK and result replies; any further bytes are ignored.
    ''' </summary>
    Private Structure PacRemoteMessageResponse
        Dim cmd As CMD_PACREMOTE                'PAC_OPTION:0x06
    End Structure

    '
    ' cmd:0x01
    '
    Private Structure PacRemoteVersionMessage                             ' pac status
        ''' <summary>
        ''' Layout check: 4 + 4 × 16 + 12 + 12 bytes put OsCheckSum at offset 92, and 20 + 12 + 1
        ''' more bring the size to 129, padded to 132. Version fields are NUL-padded ASCII and are
        ''' trimmed of Chr(0) before comparison.
        ''' </summary>
        Dim cmd As CMD_PACREMOTE                'PAC_OPTION:0x06
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Dim RDSEC_PacVer() As Byte              ' Rdsacen version in PAC file at the time of RDSEC.exe is started. meaningless if already update completed
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Dim RDSEC_DecoderVer() As Byte          ' Decoder version in PAC file at the time of RDSEC.exe is started. meaningless if already update completed
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Dim RDSEC_WLANVer() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Dim RDSEC_OPNSTDVer() As Byte           ' OPNSTD version in PAC file at the time of RDSEC.exe is started. meaningless if already update completed
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=12)>
        Dim BootVer() As Byte                   ' Current Bootloader version of target device
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=12)>
        Dim OsVer() As Byte                     ' Current OS version of target device
        Dim OsCheckSum As UInt32                ' Current OS checksum of target device
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Dim DecoderVer() As Byte                ' Current DecoderFW version of target device
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=12)>
        Dim WLANVer() As Byte                   ' Current WLANFW version of target device
        Dim WlanRegulatory As Byte

    End Structure
    '
    '

#Region "Process PACfile write on target device"
    'Data definitions for  phasePac.CopyPacFile
    Private g_PacVer As String
    ''' <summary>
    ''' Set from the version report; makes makePacFile build a PAC even when no item is queued.
    ''' </summary>
    Private g_PacVer_different As Boolean = False
    ''' <summary>
    ''' Each g_DataInfo* entry pairs with a g_bin* array below; makePacFile writes the info record
    ''' and the bytes only for entries that are not Nothing, and rewrites each entry's offset.
    ''' </summary>
    Private g_DataInfoBL As PAC_DATA_INFO = Nothing
    Private g_DataInfoOS As PAC_DATA_INFO = Nothing
    Private g_DataInfoOPNSTD As PAC_DATA_INFO = Nothing
    Private g_DataInfoWLAN As PAC_DATA_INFO = Nothing
    Private g_DataInfoDecoder As PAC_DATA_INFO = Nothing
    Private g_DataInfoDecoderBooster As PAC_DATA_INFO = Nothing
    Private g_DataInfoRegulatory As PAC_DATA_INFO = Nothing

    ''' <summary>
    ''' Filled only together with the matching g_DataInfo*; makePacFile copies these by testing the
    ''' info entry, so both must be set together.
    ''' </summary>
    Private g_binBT() As Byte = Nothing
    Private g_binOS() As Byte = Nothing
    Private g_binOPNSTD() As Byte = Nothing
    Private g_binWLAN() As Byte = Nothing
    Private g_binDecoder() As Byte = Nothing
    Private g_binDecoderBooster() As Byte = Nothing
    Private g_binRegulatory() As Byte = Nothing
    ''' <summary>
    ''' Lays out a header, then one info record per queued item, then each item's bytes followed by
    ''' its padding. Offsets stored in the info records count from the start of the data area, not
    ''' the file. Returns Nothing when no item is queued and the PAC version is unchanged.
    ''' </summary>
    Private Function makePacFile() As Byte()
        Dim header As New PAC_HEADER
        ' Fixed signature written into every rebuilt header; pac_version is the source PAC's
        ' version.
        header.signature = "OPTO.PAC.1"
        header.pac_version = g_PacVer
        header.items = 0
        If g_DataInfoBL IsNot Nothing Then
            header.items += 1
        End If
        If g_DataInfoOS IsNot Nothing Then
            header.items += 1
        End If
        If g_DataInfoOPNSTD IsNot Nothing Then
            header.items += 1
        End If
        If g_DataInfoWLAN IsNot Nothing Then
            header.items += 1
        End If
        If g_DataInfoDecoder IsNot Nothing Then
            header.items += 1
        End If
        If g_DataInfoDecoderBooster IsNot Nothing Then
            header.items += 1
        End If
        If g_DataInfoRegulatory IsNot Nothing Then
            header.items += 1
        End If
        ' Example: with no items queued but a different PAC version, the result is the header
        ' alone, still sent as BEGIN_PAC_DATA.
        If header.items = 0 And Not g_PacVer_different Then
            Return Nothing
        End If

        Dim pacFile() As Byte
        ' 64 MiB working buffer, trimmed at the end to the bytes written; larger contents would
        ' make Array.Copy throw.
        ReDim pacFile(64 * 1024 * 1024 - 1)

        Dim offset As Integer = 0
        Array.Copy(header.GetBytes, 0, pacFile, offset, Marshal.SizeOf(header))
        offset += Marshal.SizeOf(header)
        ' Example: a 1000-byte bootloader whose info yields 24 padding bytes places the next
        ' queued item at data offset 1024.
        Dim item_offset As Integer = 0
        If g_DataInfoBL IsNot Nothing Then
            ' set correct offset
            g_DataInfoBL.offset = item_offset
            Array.Copy(g_DataInfoBL.GetBytes, 0, pacFile, offset, g_DataInfoBL.GetBytes.Length)
            offset += g_DataInfoBL.GetBytes.Length
            item_offset += g_DataInfoBL.length
            item_offset += g_DataInfoBL.GetPaddingBytes.Length
        End If
        If g_DataInfoOS IsNot Nothing Then
            ' set correct offset
            g_DataInfoOS.offset = item_offset
            Array.Copy(g_DataInfoOS.GetBytes, 0, pacFile, offset, g_DataInfoOS.GetBytes.Length)
            offset += g_DataInfoOS.GetBytes.Length
            item_offset += g_DataInfoOS.length
            item_offset += g_DataInfoOS.GetPaddingBytes.Length
        End If
        If g_DataInfoOPNSTD IsNot Nothing Then
            ' set correct offset
            g_DataInfoOPNSTD.offset = item_offset
            Array.Copy(g_DataInfoOPNSTD.GetBytes, 0, pacFile, offset, g_DataInfoOPNSTD.GetBytes.Length)
            offset += g_DataInfoOPNSTD.GetBytes.Length
            item_offset += g_DataInfoOPNSTD.length
            item_offset += g_DataInfoOPNSTD.GetPaddingBytes.Length
        End If
        If g_DataInfoWLAN IsNot Nothing Then
            ' set correct offset
            g_DataInfoWLAN.offset = item_offset
            Array.Copy(g_DataInfoWLAN.GetBytes, 0, pacFile, offset, g_DataInfoWLAN.GetBytes.Length)
            offset += g_DataInfoWLAN.GetBytes.Length
            item_offset += g_DataInfoWLAN.length
            item_offset += g_DataInfoWLAN.GetPaddingBytes.Length
        End If
        If g_DataInfoDecoder IsNot Nothing Then
            ' set correct offset
            g_DataInfoDecoder.offset = item_offset
            Array.Copy(g_DataInfoDecoder.GetBytes, 0, pacFile, offset, g_DataInfoDecoder.GetBytes.Length)
            offset += g_DataInfoDecoder.GetBytes.Length
            item_offset += g_DataInfoDecoder.length
            item_offset += g_DataInfoDecoder.GetPaddingBytes.Length
        End If
        If g_DataInfoRegulatory IsNot Nothing Then
            ' set correct offset
            g_DataInfoRegulatory.offset = item_offset
            Array.Copy(g_DataInfoRegulatory.GetBytes, 0, pacFile, offset, g_DataInfoRegulatory.GetBytes.Length)
            offset += g_DataInfoRegulatory.GetBytes.Length
            item_offset += g_DataInfoRegulatory.length
            item_offset += g_DataInfoRegulatory.GetPaddingBytes.Length
        End If
        If g_DataInfoDecoderBooster IsNot Nothing Then
            ' set correct offset
            g_DataInfoDecoderBooster.offset = item_offset
            Array.Copy(g_DataInfoDecoderBooster.GetBytes, 0, pacFile, offset, g_DataInfoDecoderBooster.GetBytes.Length)
            offset += g_DataInfoDecoderBooster.GetBytes.Length
            item_offset += g_DataInfoDecoderBooster.length
            item_offset += g_DataInfoDecoderBooster.GetPaddingBytes.Length
        End If
        ' Payloads follow in the same order as the info records, with decoder, regulatory and
        ' booster last, so each lands at the offset recorded above. Padding is skipped rather than
        ' written, because the new array is already zero there.
        If g_DataInfoBL IsNot Nothing Then
            Array.Copy(g_binBT, 0, pacFile, offset, g_binBT.Length)
            offset += g_binBT.Length
            offset += g_DataInfoBL.GetPaddingBytes.Length
        End If
        If g_DataInfoOS IsNot Nothing Then
            Array.Copy(g_binOS, 0, pacFile, offset, g_binOS.Length)
            offset += g_binOS.Length
            offset += g_DataInfoOS.GetPaddingBytes.Length
        End If
        If g_DataInfoOPNSTD IsNot Nothing Then
            Array.Copy(g_binOPNSTD, 0, pacFile, offset, g_binOPNSTD.Length)
            offset += g_binOPNSTD.Length
            offset += g_DataInfoOPNSTD.GetPaddingBytes.Length
        End If
        If g_DataInfoWLAN IsNot Nothing Then
            Array.Copy(g_binWLAN, 0, pacFile, offset, g_binWLAN.Length)
            offset += g_binWLAN.Length
            offset += g_DataInfoWLAN.GetPaddingBytes.Length
        End If
        If g_DataInfoDecoder IsNot Nothing Then
            Array.Copy(g_binDecoder, 0, pacFile, offset, g_binDecoder.Length)
            offset += g_binDecoder.Length
            offset += g_DataInfoDecoder.GetPaddingBytes.Length
        End If
        If g_DataInfoRegulatory IsNot Nothing Then
            Array.Copy(g_binRegulatory, 0, pacFile, offset, g_binRegulatory.Length)
            offset += g_binRegulatory.Length
            offset += g_DataInfoRegulatory.GetPaddingBytes.Length
        End If
        If g_DataInfoDecoderBooster IsNot Nothing Then
            Array.Copy(g_binDecoderBooster, 0, pacFile, offset, g_binDecoderBooster.Length)
            offset += g_binDecoderBooster.Length
            offset += g_DataInfoDecoderBooster.GetPaddingBytes.Length
        End If
        ' Trims the buffer to the bytes used, including the last item's padding.
        ReDim Preserve pacFile(offset - 1)
        Return pacFile
    End Function
#End Region

    ''' <summary>
    ''' Calls are dropped from non-DEBUG builds. On the first call a log window titled with the USB
    ''' location is opened; each call then appends a timestamped line.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")>
    Public Sub LOG_PRINT(ByVal msg As String)
        If log Is Nothing Then
            log = New Formlog
            log.Text = g_LocationInfo
            log.AllowClose = True
            log.Show()
        End If
        With log.TextBox1
            .Text += Now.ToString + ":" + msg + vbNewLine
        End With

    End Sub
    ''' <summary>
    ''' Shared by LOG_PRINT and the Closed handler; stays Nothing when nothing was logged.
    ''' </summary>
    Private log As Formlog
    Private Sub FormPacInstall_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub
End Class
