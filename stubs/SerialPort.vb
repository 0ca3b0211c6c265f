' Stand-in for System.IO.Ports.SerialPort, built on machines that are not Windows (Mono's port
' cannot open a pseudo-terminal and never raises DataReceived). Open connects to the stand-in
' scanner attached under the port name (ScannerBus.vb); what it sends is buffered and raised as
' DataReceived on this port's own background thread, never from inside Write.
Imports System.Threading

Namespace Global.System.IO.Ports
    Public Enum SerialData
        Chars = 1
        Eof = 2
    End Enum

    Public Class SerialDataReceivedEventArgs
        Inherits EventArgs
        Public ReadOnly Property EventType As SerialData
        Friend Sub New(ByVal type As SerialData)
            EventType = type
        End Sub
    End Class

    Public Delegate Sub SerialDataReceivedEventHandler(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)

    Public Class SerialPort
        Implements IDisposable

        Public Property PortName As String = "COM1"
        Public Property ReadBufferSize As Integer = 4096
        Public Property WriteBufferSize As Integer = 2048
        Public Property DtrEnable As Boolean
        Public Event DataReceived As SerialDataReceivedEventHandler

        Private scanner As Global.RemotePacInstaller.StandInScanner
        Private ReadOnly received As New List(Of Byte)
        Private ReadOnly dataArrived As New AutoResetEvent(False)
        Private isOpen As Boolean

        Public Sub Open()
            Dim s As Global.RemotePacInstaller.StandInScanner = Global.RemotePacInstaller.ScannerBus.AttachedScanners().FirstOrDefault(Function(x) x.PortName = PortName)
            If s Is Nothing Then Throw New IOException("The port '" & PortName & "' does not exist.")
            scanner = s
            isOpen = True
            s.Connect(Me)
            Dim th As New Thread(AddressOf RaiseDataReceived)
            th.IsBackground = True
            th.Start()
        End Sub

        Public Sub Close()
            isOpen = False
            If scanner IsNot Nothing Then scanner.Disconnect(Me)
            scanner = Nothing
            dataArrived.Set()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            If Not isOpen Then Throw New InvalidOperationException("The port is closed.")
            Dim s As Global.RemotePacInstaller.StandInScanner = scanner
            If s Is Nothing Then Throw New IOException("The device is not connected.")
            Dim data(count - 1) As Byte
            Array.Copy(buffer, offset, data, 0, count)
            s.Receive(data)
        End Sub

        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            SyncLock received
                count = Math.Min(count, received.Count)
                received.CopyTo(0, buffer, offset, count)
                received.RemoveRange(0, count)
            End SyncLock
            Return count
        End Function

        Public ReadOnly Property BytesToRead As Integer
            Get
                SyncLock received
                    Return received.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property BytesToWrite As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Called by the scanner with the bytes it sends.
        ''' </summary>
        Friend Sub Deliver(ByVal data() As Byte)
            SyncLock received
                received.AddRange(data)
            End SyncLock
            dataArrived.Set()
        End Sub

        ''' <summary>
        ''' Called by the scanner when it goes away: nothing more arrives and Write fails.
        ''' </summary>
        Friend Sub Detach()
            scanner = Nothing
        End Sub

        Private Sub RaiseDataReceived()
            While isOpen
                dataArrived.WaitOne(200)
                If isOpen And BytesToRead > 0 Then
                    RaiseEvent DataReceived(Me, New SerialDataReceivedEventArgs(SerialData.Chars))
                End If
            End While
        End Sub
    End Class
End Namespace
