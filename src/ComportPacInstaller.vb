''' <summary>
''' Implements a framed, acknowledged packet protocol over a serial port. Send wraps each payload in
''' a frame made of a start mark, a 16-bit sequence number, a 16-bit length, the data and a 16-bit
''' checksum, then queues it. A queued frame is written only when no earlier frame is awaiting a
''' reply. The DataReceived handler advances the queue on ACK, resends the last frame on NACK and
''' drops the queue on any other reply; it also reassembles incoming frames, checks them, answers
''' ACK and raises _ReceivedEvent. Any failure sets _error, which stops all sending and receiving
''' until Open runs again.
''' </summary>
Public Class ComportPacInstaller
    Public Class ReceivedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Message is Nothing for DisconnectReqEvent and holds the frame payload for DataEvent.
        ''' </summary>
        Public Port As ComportPacInstaller, EventType As receivedEventType, Message() As Byte

        Public Sub New(ByVal _port As ComportPacInstaller, ByVal type As receivedEventType, ByVal _message() As Byte)
            MyClass.Port = _port
            EventType = type
            MyClass.Message = _message
        End Sub
    End Class
    Public Class ErrorEventArgs
        Inherits EventArgs

        Public Port As ComportPacInstaller

        Public Sub New(ByVal _port As ComportPacInstaller)
            MyClass.Port = _port
        End Sub
    End Class
    Public Class ProgressEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' RemainingPackets is the count of frames still queued after an ACK, not the count already
        ''' sent.
        ''' </summary>
        Public Port As ComportPacInstaller, RemainingPackets As Integer

        Public Sub New(ByVal _port As ComportPacInstaller, ByVal _RemainingPackets As Integer)
            MyClass.Port = _port
            MyClass.RemainingPackets = _RemainingPackets
        End Sub
    End Class
    Public Delegate Sub _ErrorEventEventHandler(ByVal e As ErrorEventArgs)
    Public Delegate Sub _ProgressEventEventHandler(ByVal e As ProgressEventArgs)
    Public Delegate Sub _ReceivedEventEventHandler(ByVal e As ReceivedEventArgs)
    Public Event _ReceivedEvent As _ReceivedEventEventHandler
    Public Event _ErrorEvent As _ErrorEventEventHandler
    Public Event _ProgressEvent As _ProgressEventEventHandler

    ReadOnly Property portName As String
        Get
            portName = portObj.PortName
        End Get
    End Property

    Private WithEvents portObj As System.IO.Ports.SerialPort
    Private ByteBuf As ByteBuffer
    Private SendQueue As New List(Of Byte())
    ''' <summary>
    ''' lockObject serializes the receive handler and portObj_SendData, so that the waitingAck,
    ''' ByteBuf and queue-head decisions are never interleaved; sendQueuelockObject guards only
    ''' SendQueue and is always taken inside lockObject when both are held.
    ''' </summary>
    Private lockObject As New Object
    Private sendQueuelockObject As New Object
    Private _opened As Boolean = False
    Private _error As Boolean = False
    Private receiveSeqNo, sendSeqNo As UInt16
    ''' <summary>
    ''' True from writing a data frame until the peer's next 4-byte reply; while it is set,
    ''' portObj_SendData writes nothing.
    ''' </summary>
    Private waitingAck As Boolean
    ''' <summary>
    ''' Set once the start mark sits at the front of ByteBuf, so later calls resume at the header;
    ''' it is reset after each complete frame or error.
    ''' </summary>
    Private StartDone As Boolean = False
    Private DataLength, NewReceivedSeqNo As Integer
    Private lastSentData() As Byte

    Enum receivedEventType
        DataEvent
        DisconnectReqEvent
    End Enum
    'Constants
    Private Const MAX_PACKET_LENGTH As Integer = 65536
    Private Const HEAD_LENGTH As Integer = 4
    Private ReadOnly START_MARK() As Byte = {&HFD, &HFC, &HFB, &HFA}
    Private ReadOnly ACK() As Byte = {&HF9, &HF8, &HF7, &HF6}
    Private ReadOnly NACK() As Byte = {&HE1, &HE0, &HDF, &HDE}
    Private ReadOnly DISCONNECT_REQ() As Byte = {&HF5, &HF4, &HF3, &HF2}
    Private DISCONNECT_ACK() As Byte = {&HE5, &HE4, &HE3, &HE2}

    Sub New(ByVal portName As String)
        portObj = New System.IO.Ports.SerialPort
        portObj.PortName = portName
        portObj.ReadBufferSize = 8192
        portObj.WriteBufferSize = 8192
        ByteBuf = New ByteBuffer(8192)
    End Sub
    Sub Open()
        ' SerialPort accepts a new buffer size only while closed, so it is raised here before the
        ' port is opened.
        portObj.ReadBufferSize = MAX_PACKET_LENGTH

        receiveSeqNo = 0
        ' Sequence numbers begin at 1 on both sides: the first frame sent carries 1, and
        ' receiveSeqNo is incremented before comparing, so the first frame expected also carries
        ' 1.
        sendSeqNo = 1
        waitingAck = False
        SyncLock sendQueuelockObject
            SendQueue.Clear()
        End SyncLock
        _error = False
        portObj.DtrEnable = True
        portObj.Open()
        _opened = True
    End Sub
    Sub Close()
        Try
            ' Clearing _opened first makes the receive handler and Send return early while the
            ' port is shutting down; failures during close are ignored.
            _opened = False
            portObj.Close()
            portObj.Dispose()
        Catch ex As Exception

        End Try
        SyncLock sendQueuelockObject
            SendQueue.Clear()
        End SyncLock
    End Sub
    Private Sub portObj_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) _
        Handles portObj.DataReceived
        Dim retv(-1) As Byte
        Dim IsError As Boolean = False
        Dim bytes2read As Integer

        If e.EventType = System.IO.Ports.SerialData.Eof = True Then
            Exit Sub
        End If

        If _opened = False Then Exit Sub
        If _error = True Then Exit Sub

        SyncLock lockObject
            Try
                bytes2read = portObj.BytesToRead
                If bytes2read > 0 Then
                    ' Appends at the current fill point and grows Length by the count actually
                    ' read, so partial frames accumulate across events.
                    ByteBuf.Length += portObj.Read(ByteBuf.Buf, ByteBuf.Length, bytes2read)
                End If
                If waitingAck Then
                    If ByteBuf.Length >= HEAD_LENGTH Then
                        If ByteArrayCompare(ByteBuf.Buf, ACK, HEAD_LENGTH) = True Then
                            waitingAck = False
                            ByteBuf.Remove(HEAD_LENGTH) 'Remove ACK from Buffer
                            ' Reports at every multiple of 20 remaining, including 0: with 40
                            ' queued the event carries 40, and the last ACK reports 0.
                            If (SendQueue.Count Mod 20) = 0 Then
                                RaiseEvent _ProgressEvent(New ProgressEventArgs(Me, SendQueue.Count))
                            End If
                        Else
                            If ByteArrayCompare(ByteBuf.Buf, NACK, HEAD_LENGTH) = True Then
                                ByteBuf.Remove(HEAD_LENGTH) 'Remove NACK from Buffer
                                ' Resends the same byte array unchanged, with the same sequence
                                ' number, and keeps waitingAck set for its reply.
                                portObj.Write(lastSentData, 0, lastSentData.Length)
                                Exit Sub
                            Else
                                ' Any reply other than ACK or NACK ends the exchange: the buffer
                                ' and every queued frame are dropped, and only a DISCONNECT_REQ
                                ' also raises an event. Handlers of that event run while
                                ' lockObject is held.
                                If ByteArrayCompare(ByteBuf.Buf, DISCONNECT_REQ, HEAD_LENGTH) = True Then
                                    RaiseEvent _ReceivedEvent(New ReceivedEventArgs(Me, receivedEventType.DisconnectReqEvent, Nothing))
                                End If
                                waitingAck = False
                                ByteBuf.Clear()
                                SyncLock sendQueuelockObject
                                    SendQueue.Clear()
                                End SyncLock
                                Exit Sub
                            End If
                        End If
                    Else
                        ' Fewer than 4 bytes cannot yet be classified as a reply, so the handler
                        ' waits for more data.
                        Exit Sub
                    End If
                End If
                SyncLock sendQueuelockObject
                    ' Sending the next queued frame takes priority; received bytes stay in ByteBuf
                    ' and are parsed on a later event, once the queue is empty.
                    If SendQueue.Count > 0 Then 'うまく理解できてないけど、こっちを優先するっぽ
                        Dim tmp() As Byte
                        tmp = SendQueue(0)
                        portObj.Write(tmp, 0, tmp.Length)  'Start Sending
                        ' Send always builds frames of at least 10 bytes, so only a 4-byte control
                        ' code is written without waiting for a reply.
                        If tmp.Length > HEAD_LENGTH Then 'If Not ACK/NACK...
                            '----- Save Sent Data for NACK -----
                            lastSentData = tmp
                            '----- Wait Reply -----
                            waitingAck = True
                        End If
                        SendQueue.RemoveAt(0) 'Remove Sent Data
                        Exit Sub
                    End If
                End SyncLock
                If MyClass.ByteBuf.Length = 0 Then Exit Sub

                'Find Start mark
                If StartDone = False Then
                    ' The buffer is scanned in 4-byte steps, and a group that is not the mark is
                    ' dropped whole, so the mark is found only where it starts at the front after
                    ' such drops.
                    If MyClass.ByteBuf.Length >= HEAD_LENGTH Then
                        If ByteArrayCompare(ByteBuf.Buf, START_MARK, HEAD_LENGTH) = True Then
                            StartDone = True
                        Else
                            If ByteArrayCompare(ByteBuf.Buf, DISCONNECT_REQ, HEAD_LENGTH) = True Then
                                RaiseEvent _ReceivedEvent(New ReceivedEventArgs(Me, receivedEventType.DisconnectReqEvent, Nothing))
                            End If
                            MyClass.ByteBuf.Remove(HEAD_LENGTH)
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If
                End If
                ' The header is 8 bytes: 4 for the mark, 2 for the sequence number and 2 for the
                ' length, both stored low byte first.
                If MyClass.ByteBuf.Length < (4 + 4) Then Exit Sub
                '----- Find Length -----
                NewReceivedSeqNo = ByteBuf.Buf(4) + ByteBuf.Buf(5) * &H100
                DataLength = ByteBuf.Buf(6) + ByteBuf.Buf(7) * &H100

                ' The whole frame must be buffered, checksum included: a 3-byte payload needs 4 +
                ' 4 + 3 + 2 = 13 bytes.
                If MyClass.ByteBuf.Length < (4 + 4 + DataLength + 2) Then Exit Sub
                '-----CheckSum-----
                If MyClass.ByteBuf.CalcSum(4 + 4, DataLength) <> MyClass.ByteBuf.Buf(4 + 4 + DataLength) + (MyClass.ByteBuf.Buf(4 + 4 + DataLength + 1) * &H100) Then
                    StartDone = False
                    MyClass.ByteBuf.Clear()
                    _error = True
                    ' This exception is caught by the Catch below, so the caller sees only
                    ' _ErrorEvent, and _error blocks all further traffic.
                    Throw New System.Exception(portObj.PortName & ":portObj_DataReceived:Invalid CheckSum")
                End If
                '----- Check Sequence -----
                receiveSeqNo = CUShort((receiveSeqNo + 1) And &HFFFF)
                If NewReceivedSeqNo <> receiveSeqNo Then
                    StartDone = False
                    MyClass.ByteBuf.Clear()
                    _error = True
                    Throw New System.Exception("portObj_DataReceived:Invalid SeqNo")
                End If
                ' Copies the payload after the 8-byte header, then removes the whole frame, so any
                ' bytes of the next frame move to the front.
                retv = MyClass.ByteBuf.Read(4 + 4, DataLength)
                MyClass.ByteBuf.Remove(4 + 4 + DataLength + 2)
                StartDone = False
                '----- Send Ack -----
                portObj.Write(ACK, 0, HEAD_LENGTH)
            Catch ex As Exception
                IsError = True
            End Try

            If IsError Then
                _error = True
                RaiseEvent _ErrorEvent(New ErrorEventArgs(Me))
                Exit Sub
            End If
        End SyncLock

        ' Reached only after a full frame passes both checks, since every other path leaves the
        ' method earlier; the event is raised after lockObject is released.
        RaiseEvent _ReceivedEvent(New ReceivedEventArgs(Me, receivedEventType.DataEvent, retv))
    End Sub
    
    ''' <summary>
    ''' With enqueue_only set, frames are only queued; a later call with it cleared, even with
    ''' Nothing as data, starts writing the queue head.
    ''' </summary>
    Sub Send(ByVal data() As Byte, Optional ByVal enqueue_only As Boolean = False)
        If _opened = False Then Exit Sub
        If _error = True Then Exit Sub
        If data IsNot Nothing Then
            ' Example: data {1, 2, 3} with sendSeqNo 1 gives 13 bytes: the mark, then 1, 0
            ' (sequence), then 3, 0 (length), then 1, 2, 3, then 6, 0 (checksum). Afterwards
            ' sendSeqNo is 2.
            Dim tmp(4 + 4 + data.Length + 2 - 1) As Byte
            'Mark
            Array.Copy(START_MARK, tmp, 4)
            'Seq No
            tmp(4) = sendSeqNo And &HFF
            tmp(4 + 1) = sendSeqNo >> 8
            sendSeqNo = CUShort((sendSeqNo + 1) And &HFFFF)
            'Packet Length
            tmp(4 + 2) = data.Length And &HFF
            tmp(4 + 3) = (data.Length >> 8) And &HFF
            'Data
            Array.Copy(data, 0, tmp, 4 + 4, data.Length)
            'Add Checksum
            Dim sum As UInt32 = 0, i As Integer
            For i = 0 To data.Length - 1 Step 1
                sum += data(i)
            Next
            ' The checksum is the byte sum of the payload; only its low 16 bits are sent, low byte
            ' first.
            tmp(data.Length + 4 + 4) = sum And &HFF
            tmp(data.Length + 4 + 5) = (sum >> 8) And &HFF

            SyncLock sendQueuelockObject
                SendQueue.Add(tmp)  'SendQueue にコマンドのデータを追加
            End SyncLock
        End If

        If enqueue_only Then Exit Sub   'この場合は送信せず終了
        ' Writes at most the queue head; each later frame is written from the receive handler once
        ' its predecessor is acknowledged.
        portObj_SendData()  'Start Sending

    End Sub

    Public Sub SendDisconnectAck()
        SendConnectionControl(DISCONNECT_ACK)
    End Sub

    Private Sub portObj_SendData()
        Dim IsError As Boolean = False

        If _opened = False Then Exit Sub
        If _error = True Then Exit Sub

        SyncLock lockObject
            Try
                ' A frame already awaiting its reply blocks this path; the ACK handler sends the
                ' next frame instead.
                If waitingAck Then Exit Sub
                '----- if ACK And NACK No Timeout -----
                SyncLock sendQueuelockObject
                    If SendQueue.Count > 0 Then
                        Dim tmp() As Byte
                        tmp = SendQueue(0)
                        portObj.Write(tmp, 0, tmp.Length) 'Start Sending
                        If tmp.Length > HEAD_LENGTH Then 'If Not ACK/NACK...
                            lastSentData = tmp
                            waitingAck = True
                        End If
                        SendQueue.RemoveAt(0)  'Remove Sent Data
                        Exit Sub
                    End If
                End SyncLock
            Catch ex As Exception
                IsError = True
            End Try
            If IsError Then
                _error = True
                RaiseEvent _ErrorEvent(New ErrorEventArgs(Me))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes a 4-byte control code directly, bypassing SendQueue and waitingAck, and spins until
    ''' the driver's output buffer is empty before returning.
    ''' </summary>
    Private Sub SendConnectionControl(ByVal data() As Byte)
        If _opened = False Then Exit Sub
        If _error = True Then Exit Sub

        portObj.Write(data, 0, HEAD_LENGTH)

        While portObj.BytesToWrite > 0
        End While
    End Sub

End Class
