' Runs a serial-port exchange with a device: framed records acknowledged one at a time with ACK or
' NACK, a raw version query answered by a CR-terminated line, and a periodic null record that
' keeps an idle link alive. Outgoing items go into SendQueue. portObj_SendData writes the head
' only when no reply is awaited, and portObj_DataReceived, on the port's event thread, consumes
' each reply, clears the matching waiting flag and writes the next head, so at most one queued
' item awaits a reply. A background thread started by the constructor waits on an abort and a
' reset event, using the shared interval as its timeout, and queues a null record when that wait
' times out. Callers must Open and then ConnectAppload before the link carries records. Exceptions
' latch _error, which turns every later send into a no-op until Open runs again.
Imports System.Threading
Public Class ComportAppload
    Private WithEvents portObj As IO.Ports.SerialPort
    Private ByteBuf As ByteBuffer
    ''' <summary>
    ''' FIFO of fully built byte arrays (framed records or raw commands); only index 0 is ever
    ''' written to the port, and it is removed right after the write.
    ''' </summary>
    Private SendQueue As List(Of Byte())
    ''' <summary>
    ''' Serializes the send/receive state machine. Every path that takes both locks takes lockObject
    ''' first and sendQueuelockObject second, so keep that order in any new code.
    ''' </summary>
    Private lockObject As Object
    Private sendQueuelockObject As Object
    Private KeepConnectionAliveThreadHandle As Threading.Thread = Nothing
    Private resetEventHandle As System.Threading.AutoResetEvent
    Private abortEventHandle As System.Threading.AutoResetEvent
    ''' <summary>
    ''' The order must match AbortEventIndex (0) and ResetEventIndex (1), because WaitAny returns
    ''' the array index of the event that fired.
    ''' </summary>
    Private waitHandles As System.Threading.WaitHandle()
    Private _opened As Boolean = False
    Private _error As Boolean = False
    Public Event _ProgressEvent(ByVal e As ProgressEventArgs)
    Public Event _ErrorEvent(ByVal e As ErrorEventArgs)

    ''' <summary>
    ''' Keep-alive timeout in milliseconds for WaitAny; -1 waits forever, so no null records are
    ''' sent until a connection ACK sets it to KeepAliveInterval.
    ''' </summary>
    Private interval As Integer = -1

    Public Enum progressEventType
        Connected
        OsVersion
        SendProgress
    End Enum

    'Event argument class
    Public Class ProgressEventArgs
        Inherits EventArgs

        Public Port As ComportAppload
        Public EventType As progressEventType
        Public Message As String
        ''' <summary>
        ''' Filled with SendQueue.Count when the event is raised, i.e. the number of items still
        ''' queued behind the one just handled.
        ''' </summary>
        Public RemainingRecodrs As Integer
        Public Sub New(ByVal _port As ComportAppload, ByVal type As progressEventType, _message As String, _RemainingRecodrs As Integer)
            Port = _port
            EventType = type
            Message = _message
            RemainingRecodrs = _RemainingRecodrs
        End Sub
    End Class

    'Event argument class
    Public Class ErrorEventArgs
        Inherits EventArgs

        Public Port As ComportAppload
        Public Message As String

        Public Sub New(ByVal _port As ComportAppload, Optional _message As String = "")
            Port = _port
            Message = _message
        End Sub
    End Class

    Public ReadOnly Property portName As String
        Get
            Return portObj.PortName
        End Get
    End Property

    ''' <summary>
    ''' Sizes the port buffers and the receive buffer to MAX_PACKET_LENGTH and starts the keep-alive
    ''' thread right away; with interval at -1 that thread stays blocked until an event is set.
    ''' </summary>
    Public Sub New(ByVal portName As String)
        portObj = New IO.Ports.SerialPort
        portObj.PortName = portName
        portObj.ReadBufferSize = MAX_PACKET_LENGTH
        portObj.WriteBufferSize = MAX_PACKET_LENGTH

        ByteBuf = New ByteBuffer(MAX_PACKET_LENGTH)

        SendQueue = New List(Of Byte())

        lockObject = New Object
        sendQueuelockObject = New Object

        resetEventHandle = New System.Threading.AutoResetEvent(False)
        abortEventHandle = New System.Threading.AutoResetEvent(False)

        waitHandles = New WaitHandle() {abortEventHandle, resetEventHandle}

        ' This is the only place the thread is created, so once Close has joined it, no further
        ' keep-alive null records are sent by this instance.
        KeepConnectionAliveThreadHandle = New Threading.Thread(New ThreadStart(AddressOf KeepConnectionAliveThread))
        KeepConnectionAliveThreadHandle.Priority = ThreadPriority.Highest
        KeepConnectionAliveThreadHandle.Start()
    End Sub

    ''' <summary>
    ''' Resets every waiting flag, the queue and the error latch before opening, so a previous
    ''' failed session cannot block sends on the new one. A failure is reported only through
    ''' _ErrorEvent; nothing is thrown to the caller.
    ''' </summary>
    Public Sub Open()
        Dim errorOccured As Boolean = False
        Try
            portObj.ReadBufferSize = MAX_PACKET_LENGTH

            waitingApploadConnection = False
            waitingApploadAck = False
            waitingNullAck = False
            waitingApploadVersionResponse = False
            SyncLock sendQueuelockObject
                SendQueue.Clear()
            End SyncLock
            _error = False
            portObj.DtrEnable = True
            portObj.Open()
            _opened = True

        Catch ex As Exception
            _error = True
            errorOccured = True
        End Try
        If (errorOccured) Then
            RaiseEvent _ErrorEvent(New ComportAppload.ErrorEventArgs(Me, "Failed to open COM port!"))
        End If
    End Sub

    ''' <summary>
    ''' Stops the keep-alive thread first, through the abort event, so it cannot queue a null record
    ''' on a port that is being closed; Join blocks until that thread has closed both events.
    ''' </summary>
    Public Sub Close()
        If KeepConnectionAliveThreadHandle IsNot Nothing Then
            abortEventHandle.Set()
            KeepConnectionAliveThreadHandle.Join()
            KeepConnectionAliveThreadHandle = Nothing
        End If
        Try
            _opened = False
            ' Exceptions from closing or disposing the port are swallowed, so Close finishes and
            ' still empties the queue.
            portObj.Close()
            portObj.Dispose()
        Catch ex As Exception

        End Try
        SyncLock sendQueuelockObject
            SendQueue.Clear()
        End SyncLock
    End Sub

    Private Const MAX_PACKET_LENGTH As Integer = 1024

    Private ReadOnly CONNECT_APPLOAD As Byte() = {&H1B, &H58, &H4C, &H54, &HA} ' "<ESC>XLT<LF>"
    Private ReadOnly CONNECT_APPLOAD_CR As Byte() = {&HD} ' "<CR>"
    Const HEAD_LENGTH As Integer = 2
    Const END_LENGTH As Integer = 2
    Const DLE As Byte = &H10
    Const STX As Byte = &H2
    Const ETX As Byte = &H3
    Const ACK As Byte = &H6
    Const NACK As Byte = &H15

    ''' <summary>
    ''' Enter applaod state
    ''' </summary>
    Public Sub ConnectAppload()
        ' Returns silently when the port is not open or an error has been latched.
        If _opened = False Or _error Then
            Exit Sub
        End If
        Try
            ' Set before the first byte goes out, so the first reply byte is read as the
            ' connection answer (ACK means connected) rather than as a record reply.
            waitingApploadConnection = True
            portObj.Write(CONNECT_APPLOAD, 0, CONNECT_APPLOAD.Length)
            ' Polls until the driver's output buffer is empty, so the pauses below are measured
            ' from the moment the bytes have actually left. The whole call blocks the caller for
            ' at least 600 ms.
            Do While portObj.BytesToWrite <> 0
                Thread.Sleep(10)
            Loop
            Thread.Sleep(100)
            portObj.Write(CONNECT_APPLOAD_CR, 0, 1)
            Do While portObj.BytesToWrite <> 0
                Thread.Sleep(10)
            Loop
            Thread.Sleep(500)
        Catch ex As Exception
            _error = True
            RaiseEvent _ErrorEvent(New ComportAppload.ErrorEventArgs(Me, MSG_SEND_EXCEPTION(g_lang) + ":" + ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' A pre-framed record with one zero data byte, the same bytes Send would produce for
    ''' {&amp;H0}. It is written raw, and portObj_SendData recognizes it by content to wait for its
    ''' ACK.
    ''' </summary>
    Private ReadOnly NULL_RECORD As Byte() = {DLE, STX, &H0, DLE, ETX, &H3}
    Public Sub SendNullRecord()
        SendRaw(NULL_RECORD)
    End Sub

    Private ReadOnly VERSION_COMMAND As Byte() = {&H1B, &H5A, &H31, &HD} '<ESC>Z1<CR>
    Public Sub SendVersionCommand()
        SendRaw(VERSION_COMMAND)
    End Sub

    Private ReadOnly RESET_TIME_COMMAND As Byte() = {&H44, &H4C, &H54, &H4, &H0, &HC, &H1F, &HC, 50, &H0}
    Private ReadOnly RESET_WAIT_COMMAND As Byte() = {&H44, &H4C, &H54, &H81, &H52, &H50, &H41, &H43}
    Private ReadOnly DLT3_COMMAND As Byte() = {&H44, &H4C, &H54, &H3}
    ''' <summary>
    ''' RESET_TIME_COMMAND is only queued, and the DLT3 call then starts transmission. FIFO order
    ''' sends the reset frame first and the DLT3 frame only after the first ACK arrives in
    ''' portObj_DataReceived.
    ''' </summary>
    Public Sub SendOsUpdateCommand()
        Send(RESET_TIME_COMMAND, True)
        Send(DLT3_COMMAND, False)
    End Sub

    Public Sub SendOsUpdateCommand2()
        Send(RESET_WAIT_COMMAND, True)
        Send(DLT3_COMMAND, False)
    End Sub

    ''' <summary>
    ''' The method who calls this method doesn't need to add DLE, STX, ETX as this method add automatically, but DLE, STX, ETX as normal data inside ACS data come with a additional DLE
    ''' </summary>
    ''' <param name="data"></param>
    Public Sub Send(ByVal data As Byte(), Optional ByVal enqueue_only As Boolean = False)
        ' Returns silently on a closed or failed port. A Nothing data argument queues nothing but
        ' still (unless enqueue_only) starts sending whatever is already queued.
        If _opened = False Or _error Then
            Exit Sub
        End If

        If data IsNot Nothing Then
            ' Worst-case size when every byte is DLE: 2 header bytes + 2 per data byte + 2 trailer
            ' bytes + 1 checksum. For data {&H10, &H41} that is 9 slots, of which 8 are used.
            Dim buf(HEAD_LENGTH + data.Length * 2 + END_LENGTH + 1 - 1) As Byte
            Dim len As Integer = 0
            buf(0) = DLE
            buf(1) = STX
            len += HEAD_LENGTH

            For index = 0 To data.Length - 1
                Dim d As Byte = data(index)
                If d = DLE Then
                    buf(len) = DLE
                    len += 1
                    buf(len) = DLE
                    len += 1
                Else
                    buf(len) = d
                    len += 1
                End If
            Next

            buf(len) = DLE
            buf(len + 1) = ETX
            len += END_LENGTH

            ' The checksum is the XOR of the data bytes, before DLE doubling, and ETX, as in the null
            ' record 10 02 00 10 03 03. For data {&H41} it is &H42, so the record sent is 10 02 41
            ' 10 03 42.
            Dim bcc As Byte = ETX
            For index = 0 To data.Length - 1
                bcc = bcc Xor data(index)
            Next
            buf(len) = bcc

            ' Trims the array to indices 0..len, keeping the checksum at index len. In the {&H10,
            ' &H41} example the frame is 10 02 10 10 41 10 03 52 (8 bytes, checksum 03 xor 10 xor
            ' 41).
            ReDim Preserve buf(len)

            SyncLock sendQueuelockObject
                SendQueue.Add(buf)
            End SyncLock
        End If

        ' With enqueue_only the frame waits in the queue until a later Send or an ACK handled in
        ' portObj_DataReceived writes it; this is how several records are chained without
        ' caller-side waiting.
        If enqueue_only = False Then
            portObj_SendData()
        End If
    End Sub

    ''' <summary>
    ''' Appends whatever bytes have arrived to ByteBuf, then interprets them according to the single
    ''' waiting flag that is set. The branches that consume a reply fall through to the dispatch
    ''' block, which writes the next queued item. A branch exits early when the buffer does not yet
    ''' hold a complete reply.
    ''' </summary>
    Private Sub portObj_DataReceived(sender As Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles portObj.DataReceived
        Dim errorOccured As Boolean = False
        Dim message As String = ""

        If e.EventType = IO.Ports.SerialData.Eof Then
            Exit Sub
        End If
        If _opened = False Or _error Then
            Exit Sub
        End If
        SyncLock lockObject
            Try
                Dim availLen As Integer = portObj.BytesToRead

                ' Reads at the current fill position; ByteBuf was sized to MAX_PACKET_LENGTH, so
                ' the count requested is what the port reports available.
                If availLen > 0 Then
                    ByteBuf.Length += portObj.Read(ByteBuf.Buf, ByteBuf.Length, availLen)
                End If

                If waitingApploadConnection Then
                    If ByteBuf.Length >= 1 Then
                        If ByteBuf.Buf(0) = ACK Then
                            waitingApploadConnection = False
                            ByteBuf.Remove(1)
                            ' Arms the keep-alive timer. Setting the reset event wakes the
                            ' keep-alive thread, which re-reads interval and starts a 2000 ms
                            ' wait.
                            interval = KeepAliveInterval
                            resetEventHandle.Set()
                            RaiseEvent _ProgressEvent(New ComportAppload.ProgressEventArgs(Me, ComportAppload.progressEventType.Connected, "", SendQueue.Count))
                        Else
                            ' Any first byte other than ACK fails the connection: keep-alive is
                            ' disabled and all buffered input is dropped.
                            interval = -1
                            resetEventHandle.Set()
                            RaiseEvent _ErrorEvent(New ComportAppload.ErrorEventArgs(Me, MSG_COMM_ERROR(g_lang)))
                            waitingApploadConnection = False
                            ByteBuf.Clear()
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If

                ElseIf waitingApploadAck Then
                    If ByteBuf.Length >= 1 Then
                        If ByteBuf.Buf(0) = ACK Then
                            waitingApploadAck = False
                            ByteBuf.Remove(1)
                            ' Each ACK also restarts the keep-alive wait, so a null record follows
                            ' only after 2000 ms with no traffic.
                            resetEventHandle.Set()
                            ' Raised only when the remaining count is a multiple of 100. With 250
                            ' queued items it fires at 200, 100 and 0, the last being the ACK with
                            ' an empty queue.
                            If SendQueue.Count Mod 100 = 0 Then
                                RaiseEvent _ProgressEvent(New ComportAppload.ProgressEventArgs(Me, ComportAppload.progressEventType.SendProgress, "", SendQueue.Count))
                            End If
                        ElseIf ByteBuf.Buf(0) = NACK Then
                            ByteBuf.Remove(1)
                            interval = -1
                            resetEventHandle.Set()
                            RaiseEvent _ErrorEvent(New ComportAppload.ErrorEventArgs(Me, MSG_COMM_ERROR(g_lang)))
                            waitingApploadAck = False
                            waitingNullAck = False
                            ByteBuf.Clear()
                            SyncLock sendQueuelockObject
                                SendQueue.Clear()
                            End SyncLock
                            Exit Sub
                        Else
                            interval = -1
                            resetEventHandle.Set()
                            RaiseEvent _ErrorEvent(New ComportAppload.ErrorEventArgs(Me, MSG_COMM_ERROR(g_lang)))
                            waitingApploadAck = False
                            waitingNullAck = False
                            ByteBuf.Clear()
                            SyncLock sendQueuelockObject
                                SendQueue.Clear()
                            End SyncLock
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If

                ElseIf waitingNullAck Then
                    ' Same handling as the record ACK above, without progress reporting, for the
                    ' reply to a keep-alive null record.
                    If ByteBuf.Length >= 1 Then
                        If ByteBuf.Buf(0) = ACK Then
                            waitingNullAck = False
                            ByteBuf.Remove(1)
                            resetEventHandle.Set()
                        ElseIf ByteBuf.Buf(0) = NACK Then
                            ByteBuf.Remove(1)
                            interval = -1
                            resetEventHandle.Set()
                            RaiseEvent _ErrorEvent(New ComportAppload.ErrorEventArgs(Me, MSG_COMM_ERROR(g_lang)))
                            waitingApploadAck = False
                            waitingNullAck = False
                            ByteBuf.Clear()
                            SyncLock sendQueuelockObject
                                SendQueue.Clear()
                            End SyncLock
                            Exit Sub
                        Else
                            interval = -1
                            resetEventHandle.Set()
                            RaiseEvent _ErrorEvent(New ComportAppload.ErrorEventArgs(Me, MSG_COMM_ERROR(g_lang)))
                            waitingApploadAck = False
                            waitingNullAck = False
                            ByteBuf.Clear()
                            SyncLock sendQueuelockObject
                                SendQueue.Clear()
                            End SyncLock
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If

                ElseIf waitingApploadVersionResponse Then
                    'Just to skip the initial ACK
                    If ByteBuf.Length > 0 Then
                        If ByteBuf.Buf(0) = ACK Then
                            ByteBuf.Remove(1)
                        End If
                    End If

                    ' The version reply counts as complete only once a CR is buffered; until then
                    ' the bytes stay in ByteBuf for the next DataReceived call.
                    Dim pos As Integer = ByteBuf.IndexOf(&HD)
                    If pos < 0 Then
                        Exit Sub
                    End If

                    ' A leading line matching BOOT_VERSION is discarded through its CR, and the
                    ' search restarts for the next CR, which must also have arrived.
                    If ByteArrayCompare(ByteBuf.Buf, BOOT_VERSION, BOOT_VERSION.Length) Then
                        ByteBuf.Remove(pos + 1) 'bypass the boot version return from the KIS-II image load
                        pos = ByteBuf.IndexOf(&HD)
                        If pos < 0 Then
                            Exit Sub
                        End If
                    End If

                    ' Drops an LF left at the start by a CR LF line ending and moves pos back one,
                    ' so the decoded text excludes both.
                    If ByteBuf.Buf(0) = &HA Then
                        ByteBuf.Remove(1)
                        pos -= 1
                    End If

                    ' Decodes the bytes before the CR. For buffered bytes 06 41 42 0D, the ACK is
                    ' removed first, pos is 2 and the version is "AB".
                    Dim version As String = System.Text.Encoding.ASCII.GetString(ByteBuf.Buf, 0, pos)

                    ByteBuf.Remove(pos + 1)
                    waitingApploadVersionResponse = False
                    resetEventHandle.Set()

                    RaiseEvent _ProgressEvent(New ComportAppload.ProgressEventArgs(Me, ComportAppload.progressEventType.OsVersion, version, SendQueue.Count))

                End If

                ' Same dispatch as in portObj_SendData, with no waiting-flag check. Every branch
                ' above either exits or has just cleared its flag, so the next item is written
                ' only once the previous reply is consumed; keep both copies identical.
                SyncLock sendQueuelockObject
                    If SendQueue.Count > 0 Then
                        Dim data As Byte() = SendQueue.Item(0)
                        If data(0) = DLE And data(1) = STX Then
                            If ByteArrayCompare(data, NULL_RECORD, data.Length) Then
                                waitingNullAck = True
                                Thread.Sleep(1)
                            Else
                                ' When the payload starts with DLT3_COMMAND, keep-alive is
                                ' switched off before writing, so no null record follows that
                                ' frame.
                                If data.Length > 5 AndAlso data(2) = DLT3_COMMAND(0) And data(3) = DLT3_COMMAND(1) And data(4) = DLT3_COMMAND(2) And data(5) = DLT3_COMMAND(3) Then
                                    interval = -1
                                    resetEventHandle.Set()
                                    Thread.Sleep(1)
                                End If
                                waitingApploadAck = True
                            End If
                        ElseIf data.Length = VERSION_COMMAND.Length AndAlso ByteArrayCompare(data, VERSION_COMMAND, data.Length) Then
                            waitingApploadVersionResponse = True
                        End If
                        portObj.Write(data, 0, data.Length)
                        SendQueue.RemoveAt(0)
                        Exit Sub
                    End If
                End SyncLock
            Catch ex As Exception
                errorOccured = True
                message = ex.ToString
            End Try
            If (errorOccured) Then
                _error = True
                interval = -1
                ' Guarded because the keep-alive thread closes this event on abort, and Set on a
                ' closed handle throws.
                Try
                    resetEventHandle.Set()
                Catch ex As Exception

                End Try
                RaiseEvent _ErrorEvent(New ComportAppload.ErrorEventArgs(Me, MSG_RECEIVE_EXCEPTION(g_lang) + ":" + message))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queues bytes exactly as given (no framing or DLE doubling) and tries to send at once.
    ''' </summary>
    Private Sub SendRaw(data As Byte())
        If _opened = False Or _error Then
            Exit Sub
        End If

        SyncLock sendQueuelockObject
            SendQueue.Add(data)
        End SyncLock
        portObj_SendData()
    End Sub


    ''' <summary>
    ''' Writes the queue head only when no record, null or version reply is outstanding. Otherwise
    ''' the item stays queued and portObj_DataReceived sends it after the awaited reply.
    ''' </summary>
    Private Sub portObj_SendData()
        Dim errorOccured As Boolean = False
        Dim message As String = ""

        If _opened = False Or _error Then
            Exit Sub
        End If
        SyncLock lockObject
            Try
                If waitingApploadAck Or waitingNullAck Or waitingApploadVersionResponse Then
                    Exit Sub
                End If

                SyncLock sendQueuelockObject
                    If SendQueue.Count > 0 Then
                        Dim data As Byte() = SendQueue.Item(0)
                        If data(0) = DLE And data(1) = STX Then
                            If ByteArrayCompare(data, NULL_RECORD, data.Length) Then
                                waitingNullAck = True
                                Thread.Sleep(1)
                            Else
                                If data.Length > 5 AndAlso data(2) = DLT3_COMMAND(0) And data(3) = DLT3_COMMAND(1) And data(4) = DLT3_COMMAND(2) And data(5) = DLT3_COMMAND(3) Then
                                    interval = -1
                                    resetEventHandle.Set()
                                    Thread.Sleep(1)
                                End If
                                waitingApploadAck = True
                            End If
                        ElseIf data.Length = VERSION_COMMAND.Length AndAlso ByteArrayCompare(data, VERSION_COMMAND, data.Length) Then
                            waitingApploadVersionResponse = True
                        End If
                        portObj.Write(data, 0, data.Length)
                        SendQueue.RemoveAt(0)
                        Exit Sub
                    End If
                End SyncLock
            Catch ex As Exception
                errorOccured = True
                message = ex.ToString
            End Try
            If (errorOccured) Then
                _error = True
                interval = -1
                Try
                    resetEventHandle.Set()
                Catch ex As Exception

                End Try
                RaiseEvent _ErrorEvent(New ComportAppload.ErrorEventArgs(Me, MSG_SEND_EXCEPTION(g_lang) + ":" + message))
            End If
        End SyncLock
    End Sub

    Const AbortEventIndex As Integer = 0
    Const ResetEventIndex As Integer = 1
    Const KeepAliveInterval As Integer = 2000
    Private Sub KeepConnectionAliveThread()
        While True
            ' Read once per iteration. Any change to interval takes effect only when the reset
            ' event wakes the thread or the current wait times out.
            Dim milliseconds As Integer = interval
            Dim index As Integer = WaitHandle.WaitAny(waitHandles, milliseconds)
            If index = WaitHandle.WaitTimeout Then
                SyncLock lockObject
                    SyncLock sendQueuelockObject
                        ' Holds both locks in the class-wide order. SendNullRecord re-enters both
                        ' locks on this same thread through SendRaw and portObj_SendData; monitors
                        ' are re-entrant, so this does not deadlock. No null record is sent while
                        ' items are queued, a reply is pending or an error is latched.
                        If SendQueue.Count = 0 AndAlso _error = False AndAlso waitingApploadAck = False AndAlso waitingNullAck = False AndAlso waitingApploadVersionResponse = False Then
                            SendNullRecord()
                        End If
                    End SyncLock
                End SyncLock
            ElseIf (index = AbortEventIndex) Then
                ' After the abort the thread closes both events itself, which is why later Set
                ' calls elsewhere are wrapped in Try.
                resetEventHandle.Close()
                abortEventHandle.Close()
                Exit While
            ElseIf (index = ResetEventIndex) Then
            End If
        End While
    End Sub

    ''' <summary>
    ''' Each flag marks one kind of awaited reply. They are set before the matching write and
    ''' cleared when portObj_DataReceived consumes the reply, or reset together on Open or on a
    ''' NACK.
    ''' </summary>
    Private waitingApploadConnection As Boolean = False
    Private waitingApploadAck As Boolean = False
    Private waitingNullAck As Boolean = False
    Private waitingApploadVersionResponse As Boolean = False

    Private ReadOnly BOOT_VERSION As Byte() = {&H54, &H48, &H31, &H34}

End Class
