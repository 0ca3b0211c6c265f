' Stand-in for a handheld scanner attached by USB, built on machines that are not Windows. It
' answers the Appload and remote PAC protocols (shared/PROJECT.md, "The serial protocols") from
' its own state, which starts from its bus line and changes only through what the program sends.
' Everything it does runs on its own worker thread.
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Threading

Friend Class StandInScanner
    Friend ReadOnly Line As String
    Friend ReadOnly PortName As String
    Friend ReadOnly Serial As String
    Friend ReadOnly Location As String
    Friend ReadOnly HardwareId As String
    ''' <summary>
    ''' True while its port is there: on the bus and not rebooting.
    ''' </summary>
    Friend Present As Boolean = False

    Private Enum Mode
        Normal
        Loader
        RemotePac
    End Enum

    Private version, os, boot, opnstd, wlan, decoder As String
    Private osCheckSum As UInt32 = 0
    Private regulatory As Byte
    Private storage As Long
    Private noSerial As Boolean
    Private updating As Boolean = False
    Private kitInfo(23) As Byte

    Private port As IO.Ports.SerialPort
    Private ReadOnly work As New BlockingCollection(Of Action)
    Private session As Integer = 0
    Private currentMode As Mode = Mode.Normal
    Private ReadOnly inBuf As New List(Of Byte)
    Private connectPending As Boolean = False
    Private image As New IO.MemoryStream
    ' Remote PAC
    Private sendSeq As UInt16 = 1
    Private ReadOnly outQueue As New Queue(Of Byte())
    Private awaitingAck As Boolean = False
    Private lastFrame() As Byte
    Private gathering As Boolean = False
    Private gatherKit As Boolean = False
    Private gatherLength As Long
    Private ReadOnly gathered As New List(Of Byte)
    Private installed As Boolean = False
    Private kitLength As Long = 0

    Private Const ACK As Byte = &H6
    Private Const NACK As Byte = &H15
    Private Const DLE As Byte = &H10
    Private Const IMAGE_BASE As UInt32 = &HFFE00000UI
    Private ReadOnly FRAME_ACK() As Byte = {&HF9, &HF8, &HF7, &HF6}
    Private ReadOnly FRAME_NACK() As Byte = {&HE1, &HE0, &HDF, &HDE}
    Private ReadOnly DISCONNECT_REQ() As Byte = {&HF5, &HF4, &HF3, &HF2}

    Friend Sub New(ByVal busLine As String)
        Line = busLine
        Dim keys As New Dictionary(Of String, String)
        For Each pair As String In busLine.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Dim i As Integer = pair.IndexOf("="c)
            If i > 0 Then keys(pair.Substring(0, i)) = pair.Substring(i + 1)
        Next
        Dim valueOf = Function(key As String, def As String) If(keys.ContainsKey(key), keys(key), def)
        PortName = valueOf("port", "")
        Serial = valueOf("serial", "")
        os = valueOf("os", "TH15J17M")
        version = valueOf("version", os)
        boot = valueOf("boot", "")
        opnstd = valueOf("opnstd", "")
        wlan = valueOf("wlan", "")
        decoder = valueOf("decoder", "")
        regulatory = CByte(valueOf("regulatory", "0"))
        Location = valueOf("location", "")
        HardwareId = valueOf("hwid", "USB\VID_065A&PID_A002&REV_" & valueOf("rev", "5000"))
        storage = CLng(valueOf("storage", "16777216"))
        noSerial = valueOf("noserial", "0") = "1"
        Dim th As New Thread(Sub()
                                 For Each action As Action In work.GetConsumingEnumerable()
                                     action()
                                 Next
                             End Sub)
        th.IsBackground = True
        th.Start()
    End Sub

    ''' <summary>
    ''' The text its USB descriptor reports.
    ''' </summary>
    Friend ReadOnly Property Description As String
        Get
            If noSerial Then Return "OPH-5000i"
            Return "OPH-5000i[" & Serial & "]:" & If(updating, "@Updating", version)
        End Get
    End Property

    Friend Sub PlugIn()
        Present = True
        ScannerBus.Broadcast(True, PortName)
    End Sub

    Friend Sub PullOut()
        work.Add(Sub() GoAway())
    End Sub

    Friend Sub Connect(ByVal p As IO.Ports.SerialPort)
        work.Add(Sub() port = p)
    End Sub

    Friend Sub Disconnect(ByVal p As IO.Ports.SerialPort)
        work.Add(Sub() If port Is p Then port = Nothing)
    End Sub

    Friend Sub Receive(ByVal data() As Byte)
        work.Add(Sub()
                     inBuf.AddRange(data)
                     Parse()
                 End Sub)
    End Sub

    ''' <summary>
    ''' Runs action on the worker thread after ms milliseconds, unless the scanner went away or
    ''' rebooted meanwhile.
    ''' </summary>
    Private Sub Later(ByVal ms As Integer, ByVal action As Action)
        Dim s As Integer = session
        Task.Delay(ms).ContinueWith(Sub(t) work.Add(Sub() If s = session Then action()))
    End Sub

    Private Sub Out(ByVal data() As Byte)
        Dim p As IO.Ports.SerialPort = port
        If p IsNot Nothing Then p.Deliver(data)
    End Sub

    Private Sub GoAway()
        session += 1
        Present = False
        If port IsNot Nothing Then port.Detach()
        port = Nothing
        inBuf.Clear()
        outQueue.Clear()
        awaitingAck = False
        gathering = False
        connectPending = False
        sendSeq = 1
        ScannerBus.Broadcast(False, PortName)
    End Sub

    ''' <summary>
    ''' The port goes away and comes back a second later if the scanner is still on the bus. After
    ''' an install its descriptor shows "@Updating" for two more seconds, with no device change.
    ''' </summary>
    Private Sub Reboot(ByVal nextMode As Mode)
        GoAway()
        currentMode = nextMode
        If image.Length > 0 Then
            Dim img() As Byte = image.ToArray()
            os = Encoding.ASCII.GetString(img, 0, Math.Min(16, img.Length)).TrimEnd(Chr(0))
            If img.Length >= 36 Then osCheckSum = BitConverter.ToUInt32(img, 32)
            noSerial = False
            image = New IO.MemoryStream
        End If
        updating = installed
        installed = False
        Later(1000, Sub()
                        If Not ScannerBus.IsOnBus(Me) Then Return
                        Present = True
                        ScannerBus.Broadcast(True, PortName)
                        If updating Then Later(2000, Sub() updating = False)
                    End Sub)
    End Sub

    Private Function Take(ByVal count As Integer) As Byte()
        Dim data() As Byte = inBuf.GetRange(0, count).ToArray()
        inBuf.RemoveRange(0, count)
        Return data
    End Function

    Private Function StartsWith(ByVal mark() As Byte) As Boolean
        Return inBuf.Count >= mark.Length AndAlso mark.Select(Function(b, i) inBuf(i) = b).All(Function(x) x)
    End Function

    Private Sub Parse()
        While inBuf.Count > 0
            Select Case inBuf(0)
                Case &H1B ' ESC X L T LF (connect) or ESC Z 1 CR (version)
                    If inBuf.Count < 4 Then Return
                    If inBuf(1) = Asc("X") Then
                        If inBuf.Count < 5 Then Return
                        Take(5)
                        connectPending = True
                    ElseIf inBuf(1) = Asc("Z") Then
                        Take(4)
                        If currentMode = Mode.Loader Then SendVersion()
                    Else
                        Take(1)
                    End If
                Case &HD
                    Take(1)
                    If connectPending Then
                        connectPending = False
                        currentMode = Mode.Loader
                        Out({ACK})
                    End If
                Case DLE
                    If Not ParseRecord() Then Return
                Case &HFD
                    If Not ParseFrame() Then Return
                Case &HF9, &HE1, &HE5
                    If inBuf.Count < 4 Then Return
                    Dim signal() As Byte = Take(4)
                    If currentMode <> Mode.RemotePac Then Continue While
                    If signal(0) = &HF9 Then
                        awaitingAck = False
                        Pump()
                    ElseIf signal(0) = &HE1 And awaitingAck Then
                        Out(lastFrame)
                    ElseIf signal(0) = &HE5 Then
                        Reboot(Mode.Normal)
                    End If
                Case Else
                    Take(1)
            End Select
        End While
    End Sub

    Private Sub SendVersion()
        Dim reply As New List(Of Byte) From {ACK}
        If noSerial Then reply.AddRange(Encoding.ASCII.GetBytes("TH14" & boot & vbCr))
        reply.AddRange(Encoding.ASCII.GetBytes(os & vbCr))
        Out(reply.ToArray())
    End Sub

    ''' <summary>
    ''' DLE STX, data with each DLE doubled, DLE ETX, then the XOR of the data (DLE once) and ETX.
    ''' Returns False while the record is incomplete.
    ''' </summary>
    Private Function ParseRecord() As Boolean
        If inBuf.Count < 2 Then Return False
        If inBuf(1) <> &H2 Then
            Take(1)
            Return True
        End If
        Dim data As New List(Of Byte)
        Dim i As Integer = 2
        While True
            If i + 1 >= inBuf.Count Then Return False
            If inBuf(i) = DLE And inBuf(i + 1) = DLE Then
                data.Add(DLE)
                i += 2
            ElseIf inBuf(i) = DLE And inBuf(i + 1) = &H3 Then
                Exit While
            Else
                data.Add(inBuf(i))
                i += 1
            End If
        End While
        If i + 2 >= inBuf.Count Then Return False
        Dim record() As Byte = Take(i + 3)
        Dim bcc As Byte = &H3
        For Each b As Byte In data
            bcc = bcc Xor b
        Next
        If currentMode <> Mode.Loader Then Return True
        If bcc <> record(record.Length - 1) Then
            Out({NACK})
            Return True
        End If
        Out({ACK})
        If data.Count >= 4 AndAlso Encoding.ASCII.GetString(data.ToArray(), 0, 3) = "DLT" Then
            If data(3) = &H3 Then Later(200, Sub() Reboot(Mode.RemotePac))
        ElseIf data.Count > 4 Then
            Dim address As UInt32 = (CUInt(data(0)) << 24) Or (CUInt(data(1)) << 16) Or (CUInt(data(2)) << 8) Or data(3)
            image.Position = address - IMAGE_BASE
            image.Write(data.ToArray(), 4, data.Count - 4)
        End If
        Return True
    End Function

    ''' <summary>
    ''' FD FC FB FA, sequence, length, data and the sum of the data. Returns False while the frame
    ''' is incomplete.
    ''' </summary>
    Private Function ParseFrame() As Boolean
        If inBuf.Count < 8 Then Return False
        If inBuf(1) <> &HFC Or inBuf(2) <> &HFB Or inBuf(3) <> &HFA Then
            Take(1)
            Return True
        End If
        Dim length As Integer = inBuf(6) + inBuf(7) * 256
        If inBuf.Count < 8 + length + 2 Then Return False
        Dim frame() As Byte = Take(8 + length + 2)
        If currentMode <> Mode.RemotePac Then Return True
        Dim data(length - 1) As Byte
        Array.Copy(frame, 8, data, 0, length)
        Dim sum As Integer = data.Sum(Function(b) CInt(b)) And &HFFFF
        If sum <> frame(8 + length) + frame(9 + length) * 256 Then
            Out(FRAME_NACK)
            Return True
        End If
        Out(FRAME_ACK)
        OnMessage(data)
        Return True
    End Function

    Private Sub SendFrame(ByVal data() As Byte)
        Dim frame(8 + data.Length + 1) As Byte
        Array.Copy({CByte(&HFD), CByte(&HFC), CByte(&HFB), CByte(&HFA)}, frame, 4)
        BitConverter.GetBytes(sendSeq).CopyTo(frame, 4)
        sendSeq = CUShort((sendSeq + 1) And &HFFFF)
        BitConverter.GetBytes(CUShort(data.Length)).CopyTo(frame, 6)
        data.CopyTo(frame, 8)
        BitConverter.GetBytes(CUShort(data.Sum(Function(b) CInt(b)) And &HFFFF)).CopyTo(frame, 8 + data.Length)
        outQueue.Enqueue(frame)
        Pump()
    End Sub

    Private Sub SendDisconnectRequest()
        outQueue.Enqueue(DISCONNECT_REQ)
        Pump()
    End Sub

    ''' <summary>
    ''' Sends what is queued; after each frame it waits for the program's ACK.
    ''' </summary>
    Private Sub Pump()
        While Not awaitingAck And outQueue.Count > 0
            Dim data() As Byte = outQueue.Dequeue()
            Out(data)
            If data.Length > 4 Then
                lastFrame = data
                awaitingAck = True
            End If
        End While
    End Sub

    Private Shared Function Command(ByVal cmd As Integer) As Byte()
        Return BitConverter.GetBytes(cmd)
    End Function

    Private Shared Sub PutText(ByVal buf() As Byte, ByVal pos As Integer, ByVal size As Integer, ByVal text As String)
        Dim b() As Byte = Encoding.ASCII.GetBytes(text)
        Array.Copy(b, 0, buf, pos, Math.Min(size, b.Length))
    End Sub

    Private Sub OnMessage(ByVal data() As Byte)
        If gathering Then
            gathered.AddRange(data)
            If gathered.Count >= gatherLength Then
                gathering = False
                If gatherKit Then OnKit(gathered.ToArray()) Else OnPackage(gathered.ToArray())
            End If
            Return
        End If
        Select Case BitConverter.ToInt32(data, 0)
            Case 0 ' REQUEST: what it runs
                Dim msg(131) As Byte
                Command(1).CopyTo(msg, 0)
                PutText(msg, 4, 16, version)
                PutText(msg, 20, 16, decoder)
                PutText(msg, 36, 16, wlan)
                PutText(msg, 52, 16, opnstd)
                PutText(msg, 68, 12, boot)
                PutText(msg, 80, 12, os)
                BitConverter.GetBytes(osCheckSum).CopyTo(msg, 92)
                PutText(msg, 96, 20, decoder)
                PutText(msg, 116, 12, wlan)
                msg(128) = regulatory
                SendFrame(msg)
            Case 2, 8 ' BEGIN_PAC_DATA, KIT_BEGIN_PAC_DATA
                gathering = True
                gatherKit = (BitConverter.ToInt32(data, 0) = 8)
                gatherLength = BitConverter.ToUInt32(data, 4)
                gathered.Clear()
            Case 4 ' NO_PAC_DATA
                SendFrame(Command(3))
                Later(500, AddressOf SendDisconnectRequest)
            Case 5 ' KIT_REQUEST
                kitLength = BitConverter.ToUInt32(data, 4)
            Case 6 ' KIT_OPTION
                Dim result As Integer = If(kitLength > storage, 1, 0)
                Dim msg(31) As Byte
                Command(7).CopyTo(msg, 0)
                BitConverter.GetBytes(result).CopyTo(msg, 4)
                kitInfo.CopyTo(msg, 8)
                SendFrame(msg)
                If result <> 0 Then Later(500, AddressOf SendDisconnectRequest)
            Case 10 ' KIT_NO_PAC_DATA
                SendFrame(Command(9))
                SendFrame(Command(11))
                Later(500, AddressOf SendDisconnectRequest)
        End Select
    End Sub

    Private Sub OnPackage(ByVal bytes() As Byte)
        Dim pac As New PacData(bytes)
        If Not (pac.readable And pac.isCheckSumCollect) Then
            SendFrame(Command(&HFF))
            Return
        End If
        SendFrame(Command(3))
        version = pac.pacHead.pac_version
        Dim versionOf = Function(kind As PAC_DATA_INFO.DataKind, current As String) If(pac.itemInfoOf(kind) Is Nothing, current, pac.itemInfoOf(kind).version)
        boot = versionOf(PAC_DATA_INFO.DataKind.BOOTLOADER, boot)
        opnstd = versionOf(PAC_DATA_INFO.DataKind.OPNSTD, opnstd)
        wlan = versionOf(PAC_DATA_INFO.DataKind.WLANFW, wlan)
        decoder = versionOf(PAC_DATA_INFO.DataKind.SCANNERFW_BIG, versionOf(PAC_DATA_INFO.DataKind.SCANNERFW, decoder))
        If pac.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE) IsNot Nothing Then
            os = pac.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE).version
            osCheckSum = BitConverter.ToUInt32(pac.itemOf(PAC_DATA_INFO.DataKind.OSIMAGE), 32)
        End If
        If pac.itemOf(PAC_DATA_INFO.DataKind.REGULATORY) IsNot Nothing Then regulatory = pac.itemOf(PAC_DATA_INFO.DataKind.REGULATORY)(0)
        installed = True
        Later(500, AddressOf SendDisconnectRequest)
    End Sub

    Private Sub OnKit(ByVal bytes() As Byte)
        SendFrame(Command(9))
        Dim kit As New PacData(bytes, "JALVINIX.KIT.1")
        Dim cloneSet() As Byte = kit.itemOf(PAC_DATA_INFO.DataKind.PAC_MASTER_KIND_CLONESET)
        Later(500, Sub()
                       If kit.readable And kit.isCheckSumCollect And cloneSet IsNot Nothing AndAlso cloneSet.Length >= 24 Then
                           Array.Copy(cloneSet, kitInfo, 24)
                           SendFrame(Command(11))
                       Else
                           SendFrame(Command(12))
                       End If
                       Later(500, AddressOf SendDisconnectRequest)
                   End Sub)
    End Sub
End Class
