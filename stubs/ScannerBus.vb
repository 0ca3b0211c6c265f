' Stand-in for the USB bus and for Windows' WM_DEVICECHANGE broadcast, built on machines that are
' not Windows. It reads the bus file (the environment variable SCANNERS, default scanners.txt)
' when first used and every half second: a line that appears plugs a stand-in scanner in, a line
' that goes pulls it out. Each time a port comes or goes it sends WM_DEVICECHANGE to every open
' form, on that form's own thread, as Windows does.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading

Friend Class ScannerBus
    Private Shared ReadOnly scanners As New List(Of StandInScanner)
    Private Shared ReadOnly lockObject As New Object
    Private Shared started As Boolean = False
    Private Shared ReadOnly WndProcMethod As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)

    ''' <summary>
    ''' The scanners on the bus whose port is there now.
    ''' </summary>
    Friend Shared Function AttachedScanners() As List(Of StandInScanner)
        Start()
        SyncLock lockObject
            Return scanners.Where(Function(s) s.Present).ToList()
        End SyncLock
    End Function

    Friend Shared Function IsOnBus(ByVal scanner As StandInScanner) As Boolean
        SyncLock lockObject
            Return scanners.Contains(scanner)
        End SyncLock
    End Function

    Private Shared Sub Start()
        SyncLock lockObject
            If started Then Return
            started = True
            ReadBusFile()
        End SyncLock
        Dim th As New Thread(Sub()
                                 While True
                                     Thread.Sleep(500)
                                     ReadBusFile()
                                 End While
                             End Sub)
        th.IsBackground = True
        th.Start()
    End Sub

    Private Shared Sub ReadBusFile()
        Dim path As String = If(Environment.GetEnvironmentVariable("SCANNERS"), "scanners.txt")
        Dim lines As New List(Of String)
        Try
            If IO.File.Exists(path) Then
                For Each raw As String In IO.File.ReadAllLines(path)
                    Dim line As String = raw.Split("#"c)(0).Trim()
                    If line <> "" Then lines.Add(line)
                Next
            End If
        Catch ex As IO.IOException
            Return
        End Try
        SyncLock lockObject
            For Each s As StandInScanner In scanners.Where(Function(x) Not lines.Contains(x.Line)).ToList()
                scanners.Remove(s)
                s.PullOut()
            Next
            For Each line As String In lines.Where(Function(x) Not scanners.Any(Function(s) s.Line = x)).ToList()
                Dim s As New StandInScanner(line)
                scanners.Add(s)
                s.PlugIn()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' WM_DEVICECHANGE with DBT_DEVICEARRIVAL or DBT_DEVICEREMOVECOMPLETE, to every open form.
    ''' </summary>
    Friend Shared Sub Broadcast(ByVal arrival As Boolean, ByVal portName As String)
        Dim forms As New List(Of Form)
        Try
            forms.AddRange(Application.OpenForms.Cast(Of Form)())
        Catch ex As InvalidOperationException
        End Try
        For Each f As Form In forms
            Try
                f.BeginInvoke(New Action(Sub() SendDeviceChange(f, arrival, portName)))
            Catch ex As Exception
            End Try
        Next
    End Sub

    Private Shared Sub SendDeviceChange(ByVal f As Form, ByVal arrival As Boolean, ByVal portName As String)
        If f.IsDisposed Then Return
        ' DEV_BROADCAST_PORT: size, device type 3 (port), reserved, then the port name in UTF-16.
        Dim name() As Byte = Text.Encoding.Unicode.GetBytes(portName & ChrW(0))
        Dim ptr As IntPtr = Marshal.AllocHGlobal(12 + name.Length)
        Try
            Marshal.WriteInt32(ptr, 0, 12 + name.Length)
            Marshal.WriteInt32(ptr, 4, 3)
            Marshal.WriteInt32(ptr, 8, 0)
            Marshal.Copy(name, 0, ptr + 12, name.Length)
            Dim m As Message = Message.Create(f.Handle, &H219, New IntPtr(If(arrival, &H8000, &H8004)), ptr)
            WndProcMethod.Invoke(f, New Object() {m})
        Finally
            Marshal.FreeHGlobal(ptr)
        End Try
    End Sub
End Class
