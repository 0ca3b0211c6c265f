Imports System.Runtime.InteropServices

''' <summary>
''' Helper class to remove serial port driver dependancy
''' </summary>
''' <remarks>
''' This class is part of Serial COM Port abstraction layer.
''' </remarks>
Public Class ComportManagerPacInstaller

    ' Windows message structures
    <StructLayout(LayoutKind.Sequential)>
    Private Structure DEV_BROADCAST_HDR
        Public dbcp_size As UInteger
        Public dbcp_devicetype As UInteger
        Public dbcp_reserved As UInteger
    End Structure

    Private Const DBT_DEVTYP_PORT As UInteger = 3

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure DEV_BROADCAST_PORT
        Public dbcp_size As UInteger
        Public dbcp_devicetype As UInteger
        Public dbcp_reserved As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)>
        Public dbcp_name As String
    End Structure


    Private Enum DevChangeEvent As UInteger
        DBT_DEVICEARRIVAL = &H8000
        DBT_DEVICEREMOVECOMPLETE = &H8004
    End Enum

    Private _UserForm As FormPacInstall
    Private _LocationInfo As String

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal UserForm As FormPacInstall, ByVal LocationInfo As String)
        _UserForm = UserForm
        _LocationInfo = LocationInfo
        ' The constructor starts a polling pass at once, so the port is looked for every 200 ms
        ' until it opens, an error is raised or Abort is called.
        UpdatePorts(True)
    End Sub
    ''' <summary>
    ''' Raised when the comport is connected
    ''' </summary>
    Public Event ConnectedEvent(sender As Object, e As ConnectedEventArgs)
    Public Class ConnectedEventArgs
        Inherits System.EventArgs
        Public PortName As String
        Public Port As ComportPacInstaller
        Public Description As String
        Public SerialNumber As String
        Public SystemVersion As String
        Public Sub New(_port As ComportPacInstaller, _portName As String, _description As String, _serialNumber As String, _systemVersion As String)
            Port = _port
            PortName = _portName
            Description = _description
            SerialNumber = _serialNumber
            SystemVersion = _systemVersion
        End Sub
    End Class
    Private Delegate Sub delegateEventInUiThread(Of T)(e As T)
    ''' <summary>
    ''' BeginInvoke only posts the call, so this worker, which holds syncCurrentPort here, never
    ''' waits for the UI thread, and the UI thread may call CloseErrorPort meanwhile.
    ''' </summary>
    Private Sub Raise_ConnectedEvent(e As ConnectedEventArgs)
        ' this part of code is executing in Serial Port event thread 
        ' (async call)
        _UserForm.BeginInvoke(New delegateEventInUiThread(Of ConnectedEventArgs)(AddressOf ConnectedEventInUiThread), e)
    End Sub

    Private Sub ConnectedEventInUiThread(e As ConnectedEventArgs)
        ' this part of code is executing in main UI thread
        ' (sync call)
        RaiseEvent ConnectedEvent(Me, e)
    End Sub
    ''' <summary>
    ''' Raised when the comport is disconnected
    ''' </summary>
    Public Event DisconnectedEvent(sender As Object, e As DisconnectedEventArgs)
    Public Class DisconnectedEventArgs
        Inherits System.EventArgs
        Public PortName As String
        Public Port As ComportPacInstaller
        Public Sub New(_port As ComportPacInstaller, _portName As String)
            Port = _port
            PortName = _portName
        End Sub
    End Class
    ''' <summary>
    ''' BeginInvoke only posts the call, so the handler may run after the port is closed and
    ''' CurrentOpenedPort is cleared. The args carry their own reference to the port.
    ''' </summary>
    Private Sub Raise_DisconnectedEvent(e As DisconnectedEventArgs)
        ' this part of code is executing in Serial Port event thread 
        ' (async call)
        _UserForm.BeginInvoke(New delegateEventInUiThread(Of DisconnectedEventArgs)(AddressOf DisconnectedEventInUiThread), e)
    End Sub

    Private Sub DisconnectedEventInUiThread(e As DisconnectedEventArgs)
        ' this part of code is executing in main UI thread
        ' (sync call)
        RaiseEvent DisconnectedEvent(Me, e)
    End Sub
    ''' <summary>
    ''' Received data from comport
    ''' </summary>
    Public Event ReceivedEvent(sender As Object, e As ComportPacInstaller.ReceivedEventArgs)
    Private Sub Raise_ReceivedEvent(e As ComportPacInstaller.ReceivedEventArgs)
        ' this part of code is executing in Serial Port event thread 
        ' (async call)
        _UserForm.Invoke(New delegateEventInUiThread(Of ComportPacInstaller.ReceivedEventArgs)(AddressOf ReceivedEventInUiThread), e)
    End Sub

    Private Sub ReceivedEventInUiThread(e As ComportPacInstaller.ReceivedEventArgs)
        ' this part of code is executing in main UI thread
        ' (sync call)
        RaiseEvent ReceivedEvent(Me, e)
    End Sub
    ''' <summary>
    ''' Progress event
    ''' </summary>
    Public Event ProgressEvent(sender As Object, e As ComportPacInstaller.ProgressEventArgs)
    Private Sub Raise_ProgressEvent(e As ComportPacInstaller.ProgressEventArgs)
        ' this part of code is executing in Serial Port event thread 
        ' (async call)
        _UserForm.BeginInvoke(New delegateEventInUiThread(Of ComportPacInstaller.ProgressEventArgs)(AddressOf ProgressEventInUiThread), e)
    End Sub

    Private Sub ProgressEventInUiThread(e As ComportPacInstaller.ProgressEventArgs)
        ' this part of code is executing in main UI thread
        ' (sync call)
        RaiseEvent ProgressEvent(Me, e)
    End Sub
    ''' <summary>
    ''' Error event
    ''' </summary>
    Public Event ErrorEvent(sender As Object, e As ComportPacInstaller.ErrorEventArgs)
    Private Sub Raise_ErrorEvent(e As ComportPacInstaller.ErrorEventArgs)
        ' Set before posting, so onDeviceChanged and UpdatePorts stop at once. Nothing in this
        ' class clears it, so the instance stays inert after any error.
        _isError = True
        ' this part of code is executing in Serial Port event thread 
        ' (async call)
        _UserForm.BeginInvoke(New delegateEventInUiThread(Of ComportPacInstaller.ErrorEventArgs)(AddressOf ErrorEventInUiThread), e)
    End Sub

    Private Sub ErrorEventInUiThread(e As ComportPacInstaller.ErrorEventArgs)
        ' this part of code is executing in main UI thread
        ' (sync call)
        RaiseEvent ErrorEvent(Me, e)
    End Sub

    Private _isOpened As Boolean = False

    Private _isError As Boolean = False
    Private _abort As Boolean = False

    ''' <summary>
    ''' Opened port container
    ''' </summary>
    Private Class OpenedPort
        Public Com As ComportPacInstaller
        Public Descriptor As String
        Public SerialNumber As String
        Public SystemVersion As String
        Public Sub New(_com As ComportPacInstaller, _descriptor As String, _serialNumber As String, _systemVersion As String)
            Com = _com
            Descriptor = _descriptor
            SerialNumber = _serialNumber
            SystemVersion = _systemVersion
        End Sub
    End Class
    Private CurrentOpenedPort As OpenedPort = Nothing

    ''' <summary>
    ''' Parameters for UpdatePorts with two parameters
    ''' </summary>
    Private Class UpdatePortsParam
        Public Abort As Boolean
        Public reqFindConnectedPort As Boolean
        Public Sub New()
        End Sub
    End Class

    Private syncCurrentPort As Object = New Object()

    ''' <summary>
    ''' The loop tests _abort only after its 200 ms sleep, so the running pass finishes first. The
    ''' flag is never reset, so later device events each run a single pass.
    ''' </summary>
    Public Sub Abort()
        _abort = True
    End Sub
    ''' <summary>
    ''' Changing _LocationInfo makes the next pass treat the open port as removed: handlers are
    ''' detached, DisconnectedEvent is raised and the port is closed. This runs on another thread,
    ''' so the port may still be open when this returns.
    ''' </summary>
    Public Sub ClosePort()
        If CurrentOpenedPort IsNot Nothing Then
            _LocationInfo = ""
            UpdatePorts(False)
        End If
    End Sub
    ''' <summary>
    ''' Waits on the lock for any running pass to finish. It detaches no handlers and raises no
    ''' DisconnectedEvent. Setting _isError blocks every later update.
    ''' </summary>
    Public Sub CloseErrorPort()
        Abort()
        SyncLock (syncCurrentPort)
            If CurrentOpenedPort IsNot Nothing And Me._isOpened Then
                CurrentOpenedPort.Com.Close()
                CurrentOpenedPort = Nothing
                _isOpened = False
                _isError = True
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Must be called from WndProc on every device change event
    ''' </summary>
    ''' <param name="m"></param>
    ''' <remarks>This function will updates available ports on request</remarks>
    Public Sub onDeviceChanged(ByRef m As System.Windows.Forms.Message)
        Dim devEventType As DevChangeEvent = CType(m.WParam, DevChangeEvent)

        If _isError Then
            Exit Sub
        End If

        ' speedup logic for comport
        If (devEventType = DevChangeEvent.DBT_DEVICEARRIVAL Or devEventType = DevChangeEvent.DBT_DEVICEREMOVECOMPLETE) Then
            ' For arrival and remove-complete, lParam points to a structure that starts with this
            ' header. Only the header is read, because the rest depends on the device type.
            Dim hdr As DEV_BROADCAST_HDR = CType(Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_HDR)), DEV_BROADCAST_HDR)

            ' Only port-class devices trigger a rescan. Each such event starts its own thread, and
            ' passes from several threads are serialized by syncCurrentPort.
            If (hdr.dbcp_devicetype = DBT_DEVTYP_PORT) Then
                UpdatePorts(True)
            End If

        End If
    End Sub
    Private Sub UpdatePorts(ByVal findConnectedPort As Boolean)
        If _isError Then
            Exit Sub
        End If

        ' A new Thread is a foreground thread by default, so a polling loop that has not found its
        ' port keeps the process alive until Abort.
        Dim thr As New System.Threading.Thread(Sub(findPort) Me.UpdataThread(findPort))
        thr.Priority = System.Threading.ThreadPriority.Highest
        thr.Start(findConnectedPort)
    End Sub
    ''' <summary>
    ''' With findConnectedPort True this repeats every 200 ms. It stops when it opens the port,
    ''' finds it already opened, or Abort is set. With False it makes one pass.
    ''' </summary>
    Private Sub UpdataThread(findConnectedPort As Boolean)
        ' do it in the special thread 
        Do
            ' The lock is held for the whole pass, including the open and the posting of
            ' ConnectedEvent.
            SyncLock (syncCurrentPort)

                ' get available ports
                Dim ports As List(Of ScannerPort) = SearchScannerPorts(True)


                ' try find our port in list of available ports
                For Each port In ports
                    If port.LocationInfo = Me._LocationInfo Then

                        '  if port is not opened then create it and fire connected event
                        If ((Not Me._isOpened) And (Not Me._isError)) Then

                            ' create instance of our class for comport at this comport
                            Dim com As New ComportPacInstaller(port.PortName)
                            Try
                                ' Attached before Open and detached in the Catch, so a failed
                                ' attempt leaves no handlers behind.
                                AddHandler com._ReceivedEvent, AddressOf Raise_ReceivedEvent
                                AddHandler com._ProgressEvent, AddressOf Raise_ProgressEvent
                                AddHandler com._ErrorEvent, AddressOf Raise_ErrorEvent

                                ' open comport
                                System.Threading.Thread.Sleep(100)
                                com.Open()

                                ' port is opened, run event
                                Dim openedPort As New OpenedPort(com, port.Descriptor, port.SerialNumber, port.SystemVersion)
                                Me.CurrentOpenedPort = openedPort
                                Me._isOpened = True
                                _UserForm.g_FormMain.PortDetector.UpdatePorts(Nothing)
                                Raise_ConnectedEvent(New ConnectedEventArgs(com, com.portName, port.Descriptor, port.SerialNumber, port.SystemVersion))

                                ' we need only one port
                                If findConnectedPort Then
                                    Exit Do
                                Else
                                    Exit For
                                End If
                            Catch ex As Exception
                                RemoveHandler com._ReceivedEvent, AddressOf Raise_ReceivedEvent
                                RemoveHandler com._ProgressEvent, AddressOf Raise_ProgressEvent
                                RemoveHandler com._ErrorEvent, AddressOf Raise_ErrorEvent
                                com.Close()
                                Me._isOpened = False
                                Me.CurrentOpenedPort = Nothing
                                Exit For
                            End Try
                        Else
                            ' port is opened earlier & user terminated app code 
                            Exit Do
                        End If
                    End If

                Next

                ' find our existing port in available device list
                Dim foundexistingport As Boolean = False
                ' Rescan, because the loop above may have exited before reaching the matching
                ' port.
                For Each port In ports
                    If port.LocationInfo = Me._LocationInfo Then
                        foundexistingport = True
                        Exit For
                    End If
                Next

                ' yes we have opened port and existing but for some reason not in device list, close port and delete by timeout event
                If ((Not foundexistingport) And (Me._isOpened) And Not Me._isError) Then
                    ' Detached before Close so events raised while closing do not reach the form.
                    RemoveHandler CurrentOpenedPort.Com._ReceivedEvent, AddressOf Raise_ReceivedEvent
                    RemoveHandler CurrentOpenedPort.Com._ProgressEvent, AddressOf Raise_ProgressEvent
                    RemoveHandler CurrentOpenedPort.Com._ErrorEvent, AddressOf Raise_ErrorEvent
                    _UserForm.g_FormMain.PortDetector.UpdatePorts(Nothing)
                    ' No DisconnectedEvent is raised while the form is in the Terminate phase.
                    If _UserForm.PacPhase <> FormPacInstall.phasePac.Terminate Then
                        Raise_DisconnectedEvent(New DisconnectedEventArgs(CurrentOpenedPort.Com, CurrentOpenedPort.Com.portName))
                    End If
                    CurrentOpenedPort.Com.Close()
                    Me._isOpened = False
                    CurrentOpenedPort = Nothing
                End If

                ' exit from thread
                If Not findConnectedPort Then
                    Exit Do
                End If
            End SyncLock

            ' Sleeps outside the lock so other passes and CloseErrorPort can take it.
            System.Threading.Thread.Sleep(200)
        Loop While Not _abort

    End Sub

End Class
