' Keeps a list of serial ports found by CommonModule.SearchScannerPorts and raises detected and
' removed events on the form's UI thread as that list changes. The form's window procedure passes
' each message to onDeviceChanged. When a port arrives or is removed, that method calls
' UpdatePorts, which starts a new thread running ComportDetector_UpdataThread. That method holds a
' lock while it compares a fresh scan with CurrentDetectedComports, updates the list and raises
' events through Form.Invoke. If Invoke throws, the exception is swallowed, so the port stays
' recorded but no event reaches listeners.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Detect the com port plug/unplug event, and update the status.
''' </summary>
Public Class ComportDetector
    ''' <summary>
    ''' Form whose Invoke moves every event onto its UI thread.
    ''' </summary>
    Private _UserForm As Form

    ''' <summary>
    ''' Common header at the start of the broadcast block that LParam points to. Only the
    ''' device-type field is read, but the three 32-bit fields must stay in this order so that field
    ''' lands at offset 4.
    ''' </summary>
    Private Structure DEV_BROADCAST_HDR
        Public dbcp_size As UInt32
        Public dbcp_devicetype As UInt32
        Public dbcp_reserved As UInt32
    End Structure

    Private Const DBT_DEVTYP_PORT As UInt32 = &H3 ' serial or parallel
    Private Const WM_DEVICECHANGE As Integer = &H219
    ''' <summary>
    ''' WParam codes of WM_DEVICECHANGE that can trigger a rescan.
    ''' </summary>
    Private Enum DevChangeEvent As UInteger
        DBT_DEVICEARRIVAL = &H8000UI
        DBT_DEVICEREMOVECOMPLETE = &H8004UI
    End Enum

    ''' <summary>
    ''' The event informs the port is detected. (Com port cable is plugged on the host.)
    ''' </summary>
    Public Event DetectedEvent(ByVal sender As Object, ByVal e As DetectedEventArgs)
    ''' <summary>
    ''' Copy of one scanned port's fields, handed to DetectedEvent handlers.
    ''' </summary>
    Public Class DetectedEventArgs
        Inherits EventArgs
        Public PortName As String
        Public LocationInfo As String
        Public Description As String
        Public SerialNumber As String
        Public SystemVersion As String
        Public IsFormatRequired As Boolean
        Public IsDuplicate As Boolean


        Public Sub New(ByVal _portName As String, ByVal _location As String, ByVal _description As String, ByVal _serialNumber As String, ByVal _systemVersion As String, ByVal _IsFormatRequired As Boolean, ByVal _IsDuplicate As Boolean)
            Me.PortName = _portName
            Me.LocationInfo = _location
            Me.Description = _description
            Me.SerialNumber = _serialNumber
            Me.SystemVersion = _systemVersion
            Me.IsFormatRequired = _IsFormatRequired
            Me.IsDuplicate = _IsDuplicate
        End Sub
    End Class

    ''' <summary>
    ''' The event informs the port is removed. (Com port cable is unplugged on the host.)
    ''' </summary>
    Public Event RemovedEvent(ByVal sender As Object, ByVal e As RemovedEventArgs)
    Public Class RemovedEventArgs
        Inherits EventArgs
        Public PortName As String

        Public LocationInfo As String

        Public Sub New(ByVal _portName As String, ByVal _locationInfo As String)
            Me.PortName = _portName
            Me.LocationInfo = _locationInfo
        End Sub
    End Class

    ''' <summary>
    ''' Record of a port the detector currently counts as present, built from the same scan fields.
    ''' </summary>
    Private Class DetectedPort
        Public PortName As String
        Public LocationInfo As String
        Public Descriptor As String
        Public SerialNumber As String
        Public SystemVersion As String
        Public IsFormatRequired As Boolean
        Public IsDuplicate As Boolean

        Public Sub New(ByVal _portName As String, ByVal _location As String, ByVal _descriptor As String, ByVal _serialNumber As String, ByVal _systemVersion As String, ByVal _IsFormatRequired As Boolean, ByVal _IsDuplicate As Boolean)
            Me.PortName = _portName
            Me.LocationInfo = _location
            Me.Descriptor = _descriptor
            Me.SerialNumber = _serialNumber
            Me.SystemVersion = _systemVersion
            Me.IsFormatRequired = _IsFormatRequired
            Me.IsDuplicate = _IsDuplicate
        End Sub
    End Class

    ''' <summary>
    ''' Ports currently known, in the order they were added. The list is read and changed only
    ''' inside SyncLock syncCurrentPorts.
    ''' </summary>
    Private CurrentDetectedComports As New System.Collections.Generic.List(Of DetectedPort)
    ''' <summary>
    ''' Lock object that makes overlapping update threads run one after another.
    ''' </summary>
    Private syncCurrentPorts As New Object


    ''' <summary>
    ''' Starts a full scan right away on a background thread, so ports already plugged in are
    ''' recorded and reported.
    ''' </summary>
    Public Sub New(ByVal UserForm As Form)
        _UserForm = UserForm
        UpdatePorts(Nothing)
    End Sub

    ''' <summary>
    ''' This is the monitoring function of the USB com port plug/unplug event.
    ''' </summary>
    ''' <remarks>
    ''' This function should be called in the WinProc() function.
    '''  Protected Overrides Sub WndProc(ByRef m As Message)
    '''          'Use the method to detect COM port event 
    '''          Select Case m.Msg
    '''                  Case Else
    '''                          m_comportDetector.onDeviceChanged(m)
    ''' </remarks>
    Public Sub onDeviceChanged(ByRef m As Message)
        ' Called for every window message; anything other than a device change returns at once.
        If m.Msg <> WM_DEVICECHANGE Then Exit Sub
        ' Codes other than the two named ones give unnamed enum values, which fail the check
        ' below.
        Dim devEventType As DevChangeEvent = CType(CInt(m.WParam), DevChangeEvent)

        If (devEventType = DevChangeEvent.DBT_DEVICEARRIVAL) Or _
           (devEventType = DevChangeEvent.DBT_DEVICEREMOVECOMPLETE) Then
            ' For arrival and remove-complete, LParam points to a broadcast block whose header
            ' gives the device type.
            Dim obj As Object = Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_HDR))
            ' A Nothing result becomes a zeroed header, and its device type of 0 never matches the
            ' port type, so no rescan happens.
            Dim hdr As DEV_BROADCAST_HDR = If(obj Is Nothing, CType(Nothing, DEV_BROADCAST_HDR), _
                                              CType(obj, DEV_BROADCAST_HDR))

            ' Only port devices trigger a rescan, and it is always a full one (Nothing).
            If hdr.dbcp_devicetype = DBT_DEVTYP_PORT Then
                Call UpdatePorts(Nothing)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Create a new thread for USB detection.
    ''' </summary>
    Public Sub UpdatePorts(ByVal offlineLocationList As List(Of String))
        'Create a new thread for USB detection
        Dim th As New Thread(Sub(locations As Object) Me.ComportDetector_UpdataThread(DirectCast(locations, List(Of String))))
        ' Each call gets its own thread; overlapping scans queue on syncCurrentPorts.
        th.Priority = ThreadPriority.Highest
        th.Start(offlineLocationList)
    End Sub

    ''' <summary>
    ''' Create a thread to detect the USB port plug/unplug event.
    ''' </summary>
    Public Sub ComportDetector_UpdataThread(ByVal offlineLocationList As List(Of String))

        ' The lock is held while events are raised, and Invoke waits for UI handlers to finish.
        ' Calling this method directly on the form's thread while another update holds the lock
        ' would leave both waiting.
        SyncLock syncCurrentPorts

            ' A fresh scan is taken on every run, inside the lock.
            Dim currentScannerPorts As List(Of ScannerPort) = CommonModule.SearchScannerPorts(False)

            ' Nothing means a full comparison by port name; a list means only ports at those
            ' locations are refreshed.
            If offlineLocationList Is Nothing Then
                ' First pass: any scanned port whose name is not yet known is added and reported.
                For Each scanner As ScannerPort In currentScannerPorts
                    Dim found As Boolean = False
                    For Each knownPort As DetectedPort In CurrentDetectedComports
                        If scanner.PortName = knownPort.PortName Then
                            found = True
                            Exit For
                        End If
                    Next

                    ' Matching uses PortName alone, so a known name whose other details changed
                    ' raises nothing here.
                    If Not found Then
                        ' A failure for one port is swallowed, so the remaining scanned ports are
                        ' still processed.
                        Try
                            ' Usb unplug event has a risk to failed to removed. 
                            ' Therefore, a new plug event is forced to notify user.
                            Dim dp1 As New DetectedPort(scanner.PortName, scanner.LocationInfo, scanner.Descriptor, scanner.SerialNumber, scanner.SystemVersion, scanner.IsFormatRequired, scanner.IsDuplicate)
                            CurrentDetectedComports.Add(dp1)
                            Raise_DetectedEvent(New DetectedEventArgs(scanner.PortName, scanner.LocationInfo, scanner.Descriptor, scanner.SerialNumber, scanner.SystemVersion, scanner.IsFormatRequired, scanner.IsDuplicate))
                        Catch ex As Exception
                            ' Handle the exception and continue the processing.
                        End Try
                    End If
                Next

                ' Second pass walks backwards so RemoveAt does not shift entries that have not
                ' been visited yet.
                For i As Integer = CurrentDetectedComports.Count - 1 To 0 Step -1
                    Dim knownPort As DetectedPort = CurrentDetectedComports.Item(i)

                    Dim found As Boolean = False
                    For Each scanner As ScannerPort In currentScannerPorts
                        If scanner.PortName = knownPort.PortName Then
                            found = True
                            Exit For
                        End If
                    Next

                    ' Check the number of detected port information to existed scanner.
                    If found = False Then
                        ' Removes the last entry with this name. With the list [A, B, A2] and A
                        ' and A2 sharing a name that is gone, i=2 removes A2 and i=0 removes A, so
                        ' each entry goes once.
                        For idx As Integer = CurrentDetectedComports.Count - 1 To 0 Step -1
                            Dim detectedPortItem As DetectedPort = CurrentDetectedComports.Item(idx)
                            If knownPort.PortName = detectedPortItem.PortName Then
                                CurrentDetectedComports.RemoveAt(idx)

                                Raise_RemovedEvent(New RemovedEventArgs(knownPort.PortName, knownPort.LocationInfo))
                                Exit For
                            End If
                        Next
                    End If
                Next
            Else

                ' For each scanned port at a listed location, the known entry there is replaced.
                For Each scanner As ScannerPort In currentScannerPorts

                    For Each offlineLocation As String In offlineLocationList

                        ' Ports whose SystemVersion equals "@Updating" are left untouched at this
                        ' step.
                        If scanner.LocationInfo = offlineLocation And scanner.SystemVersion <> "@Updating" Then

                            ' Removes the last known entry at this location and reports it, then
                            ' re-adds the scanned port. If nothing was known there, the port is
                            ' only added. Example: list {"L1"} with COM5 known at L1 gives
                            ' Removed(COM5), then Detected(COM5).
                            For i As Integer = CurrentDetectedComports.Count - 1 To 0 Step -1
                                Dim knownPort As DetectedPort = CurrentDetectedComports.Item(i)
                                If offlineLocation = knownPort.LocationInfo Then
                                    CurrentDetectedComports.RemoveAt(i)
                                    Raise_RemovedEvent(New RemovedEventArgs(knownPort.PortName, knownPort.LocationInfo))
                                    Exit For
                                End If
                            Next

                            Dim dp As New DetectedPort(scanner.PortName, scanner.LocationInfo, scanner.Descriptor, scanner.SerialNumber, scanner.SystemVersion, scanner.IsFormatRequired, scanner.IsDuplicate)
                            CurrentDetectedComports.Add(dp)
                            ' The event passes False for IsFormatRequired, while the stored record
                            ' keeps the scanned value.
                            Raise_DetectedEvent(New DetectedEventArgs(scanner.PortName, scanner.LocationInfo, scanner.Descriptor, scanner.SerialNumber, scanner.SystemVersion, False, scanner.IsDuplicate))
                        End If
                    Next

                Next
            End If

        End SyncLock
    End Sub


    ''' <summary>
    ''' Invoke blocks this worker until the handlers finish on the UI thread. Exceptions, including
    ''' those from handlers, are discarded.
    ''' </summary>
    Private Sub Raise_DetectedEvent(ByVal e As DetectedEventArgs)
        Try
            _UserForm.Invoke(New delegateEventInUiThread(Of DetectedEventArgs)(AddressOf DetectedEventInUiThread), New Object() {e})
        Catch ex As Exception
            ' Do nothing on closing the window.
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so DetectedEvent handlers may touch controls.
    ''' </summary>
    Private Sub DetectedEventInUiThread(ByVal e As DetectedEventArgs)
        RaiseEvent DetectedEvent(Me, e)
    End Sub

    Private Sub Raise_RemovedEvent(ByVal e As RemovedEventArgs)
        Try
            _UserForm.Invoke(New delegateEventInUiThread(Of RemovedEventArgs)(AddressOf RemovedEventInUiThread), New Object() {e})
        Catch ex As Exception
            ' Do nothing on closing the window.
        End Try
    End Sub

    Private Sub RemovedEventInUiThread(ByVal e As RemovedEventArgs)
        RaiseEvent RemovedEvent(Me, e)
    End Sub

    ''' <summary>
    ''' One-argument delegate that Invoke uses to call the UI-thread raisers.
    ''' </summary>
    Private Delegate Sub delegateEventInUiThread(Of T)(ByVal e As T)
End Class
