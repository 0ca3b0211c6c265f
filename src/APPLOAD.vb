' Drives an OS update of one device over a serial port as a phase machine. The constructor enters
' the connect phase, and each ComportManagerAppload progress event is checked against the current
' phase before UpdatePhaseAppload moves to the next one. After reading the device's OS version, it
' either sends only the update command or first streams the OS image in address-prefixed packets.
' It then waits for ComportDetector to report the same port removed before declaring success. A
' single 30-second one-shot timer guards the waiting phases, and its expiry is moved onto the
' form's thread and reported as a failure.
Imports System.Threading

Public Class Appload
    ' message of thhis class
    Public Delegate Sub ProgressEventEventHandler(ByVal e As ProgressEventArgs)
    ''' <summary>
    ''' Payload of ProgressEvent: Percent is filled only for Transmitting, and Message carries the
    ''' port name on Connected and the error text on Failed.
    ''' </summary>
    Public Class ProgressEventArgs
        Inherits EventArgs
        Public Percent As Integer
        Public State As AppLoadState
        Public Message As String
        Public Sub New(ByVal _state As AppLoadState, Optional ByVal _percent As Integer = 0, Optional ByVal _message As String = "")
            Percent = _percent
            State = _state
            Message = _message
        End Sub
    End Class
    Public Enum AppLoadState
        Connected = 0
        Transmitting
        Success
        Failed
    End Enum
    Public Event ProgressEvent As ProgressEventEventHandler
    ''' <summary>
    ''' Lets Form.Invoke run the timer callback on the form's UI thread.
    ''' </summary>
    Private Delegate Sub delegateEventInUiThread(Of T)(ByVal e As T)

    ''' <summary>
    ''' The timer is created disabled (due time -1); entering Connect then arms it and starts the
    ''' connection.
    ''' </summary>
    Public Sub New(ByVal frm As FormPacInstall, ByVal pac_data As PacData, ByVal PortName As String, ByVal LocationInfo As String)
        g_pacData = pac_data
        _UserForm = frm
        g_PortName = PortName
        g_LocationInfo = LocationInfo
        ComportMngrAppload = New ComportManagerAppload(_UserForm, PortName, LocationInfo)
        PortDetector = New ComportDetector(frm)
        g_ConnectionTimer = New Threading.Timer(AddressOf ConnectionTimer_handler, Nothing, -1, -1)
        UpdatePhaseAppload(phaseAppload.Connect)
    End Sub
    ''' <summary>
    ''' Forwards the form's device-change window messages to the detector, whose RemovedEvent is
    ''' what ends the WaitRemoval phase.
    ''' </summary>
    Public Sub onDeviceChanged(ByRef m As System.Windows.Forms.Message)
        PortDetector.onDeviceChanged(m)
    End Sub
    Private Enum phaseAppload
        Connect
        GetDeviceOsVersion
        SendOsImage
        SendOsUpdateCommand
        WaitRemoval
        Succeeded
        Failed
    End Enum
    Private g_ConnectionTimer As System.Threading.Timer
    Private g_pacData As PacData
    Private _UserForm As FormPacInstall
    Private g_PortName As String
    Private g_LocationInfo As String
    Private WithEvents ComportMngrAppload As ComportManagerAppload
    Private WithEvents PortDetector As ComportDetector
    Private ApploadPhase As phaseAppload
    ''' <summary>
    ''' Milliseconds for the one-shot timer: Change(CONNECTION_TIMEOUT, -1) fires once after 30 s,
    ''' and Change(-1, -1) stops it.
    ''' </summary>
    Private Const CONNECTION_TIMEOUT = 30000
    ''' <summary>
    ''' Packets queued in the current image transfer, used as the denominator of the progress
    ''' percentage.
    ''' </summary>
    Private sent_packet_count As Integer

    ''' <summary>
    ''' Runs the entry actions of a phase and then records it, so anything that reads ApploadPhase
    ''' during those actions still sees the previous phase.
    ''' </summary>
    Private Sub UpdatePhaseAppload(ByVal newPhase As phaseAppload)
        Select Case newPhase
            Case phaseAppload.Connect
                g_ConnectionTimer.Change(CONNECTION_TIMEOUT, -1)
                ComportMngrAppload.Port.ConnectAppload()
            Case phaseAppload.GetDeviceOsVersion
                g_ConnectionTimer.Change(CONNECTION_TIMEOUT, -1)
                ComportMngrAppload.Port.SendVersionCommand()

            Case phaseAppload.SendOsImage
                ' The timer is paused while the image is queued and re-armed after the update
                ' command.
                g_ConnectionTimer.Change(-1, -1)
                RaiseEvent ProgressEvent(New ProgressEventArgs(AppLoadState.Connected, _
                                                                0, ComportMngrAppload.Port.portName
                                                                ))
                Dim osData() As Byte
                ' Packages whose OS version supports remote installs send their own image;
                ' otherwise the image comes from the PAC embedded in this assembly as the resource
                ' "<namespace>.BUILTIN.PAC".
                If CommonModule.IsRemotePacSupported( _
                    g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE).version
                ) Then
                    osData = g_pacData.itemOf(PAC_DATA_INFO.DataKind.OSIMAGE)
                Else
                    Dim stream_ As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream( _
                            Me.GetType().Namespace & ".BUILTIN.PAC")
                    Dim builtin_raw(stream_.Length - 1) As Byte
                    stream_.Read(builtin_raw, 0, stream_.Length)
                    stream_.Close()
                    osData = (New PacData(builtin_raw)).itemOf(PAC_DATA_INFO.DataKind.OSIMAGE)
                End If

                ' Each packet is a 4-byte target address followed by up to 256 image bytes, and
                ' the address advances by the payload length. For example, a 600-byte image gives
                ' packets of 256, 256 and 88 bytes, and sent_packet_count ends at 3.
                Dim addr As UInt32 = 4292870144L
                Dim pos As UInt32 = 0
                sent_packet_count = 0
                While pos < osData.Length
                    Dim l As UInt32
                    If pos + 256 < osData.Length Then
                        l = 256
                    Else
                        l = osData.Length - pos
                    End If
                    Dim buf(l + 4 - 1) As Byte
                    ' Visual Basic masks a UInt32 shift count to its low five bits, so shifts of
                    ' 56, 48, 40 and 32 act as 24, 16, 8 and 0, and the header holds addr most
                    ' significant byte first.
                    For i As Integer = 0 To 3
                        buf(i) = (addr >> (8 * (7 - i))) And &HFF
                    Next
                    Array.Copy(osData, pos, buf, 4, l)
                    ComportMngrAppload.Port.Send(buf, True)
                    pos += l
                    addr += l
                    sent_packet_count += 1
                End While

                ' The update command is queued right after the last packet, and the re-armed timer
                ' then covers the wait for transfer progress.
                ComportMngrAppload.Port.SendOsUpdateCommand()
                g_ConnectionTimer.Change(CONNECTION_TIMEOUT, -1)
            Case phaseAppload.SendOsUpdateCommand
                g_ConnectionTimer.Change(-1, -1)
                Dim appliedOsVersion As String = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE).version
                ' Picks one of the two update commands by the first seven characters of the
                ' package's OS version, so that version needs at least seven characters.
                Select Case appliedOsVersion.Substring(0, 7)
                    Case "TH15J01", "TH15J02", "TH15J03", "TH15J04", "TH15J05", "TH15J06", "TH15J07", "TH15J08", "TH15J09", _
                         "TH15J11", "TH15J12", "TH15J13", "TH15J16", "TH15J17", "TH15J18", "TH15J19", _
                         "TH15J20", "TH15J20A", _
                         "TH21J01", "TH21J04", "TH21J05", "TH21J06", "TH21J07", "TH21J08", "TH21J08A"
                        ComportMngrAppload.Port.SendOsUpdateCommand()
                    Case Else
                        ComportMngrAppload.Port.SendOsUpdateCommand2()
                End Select
            ' Only the port is closed here; success comes later, when the detector reports this
            ' port removed.
            Case phaseAppload.WaitRemoval
                g_ConnectionTimer.Change(-1, -1)
                ComportMngrAppload.Close()
            Case phaseAppload.Succeeded
                g_ConnectionTimer.Change(-1, -1)
                g_ConnectionTimer.Dispose()
                ComportMngrAppload.Close()
                RaiseEvent ProgressEvent(New ProgressEventArgs(AppLoadState.Success))
            ' Failed raises no event itself; each caller raises a Failed ProgressEvent before
            ' switching.
            Case phaseAppload.Failed
                g_ConnectionTimer.Change(-1, -1)
                g_ConnectionTimer.Dispose()
                ComportMngrAppload.Close()
        End Select
        ApploadPhase = newPhase
    End Sub

    ''' <summary>
    ''' Advances the phase machine; an event that does not match what the current phase waits for is
    ''' ignored.
    ''' </summary>
    Private Sub ComportMngrAppload_ProgressEvent(ByVal sender As Object, ByVal e As ComportAppload.ProgressEventArgs) Handles ComportMngrAppload.ProgressEvent
        Select Case ApploadPhase
            Case phaseAppload.Connect
                If e.EventType = ComportAppload.progressEventType.Connected Then
                    UpdatePhaseAppload(phaseAppload.GetDeviceOsVersion)
                End If
            Case phaseAppload.GetDeviceOsVersion
                If e.EventType = ComportAppload.progressEventType.OsVersion Then
                    g_ConnectionTimer.Change(-1, -1)
                    ' The image is skipped, and only the update command is sent, when the device
                    ' already runs exactly the package's OS version and that version supports
                    ' remote installs.
                    If e.Message = g_pacData.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE).version _
                        And IsRemotePacSupported(e.Message) Then
                        UpdatePhaseAppload(phaseAppload.SendOsUpdateCommand)
                    Else
                        UpdatePhaseAppload(phaseAppload.SendOsImage)
                    End If
                End If
            Case phaseAppload.SendOsImage
                If e.EventType = ComportAppload.progressEventType.SendProgress Then
                    ' For example, 3 packets with 1 remaining gives (3 - 1) * 100 / 3 = 66.67,
                    ' stored as the Integer 67; each report also re-arms the timeout.
                    Dim percent As Integer = ((sent_packet_count - e.RemainingRecodrs) * 100) / (sent_packet_count)
                    g_ConnectionTimer.Change(CONNECTION_TIMEOUT, -1)
                    RaiseEvent ProgressEvent(New ProgressEventArgs(AppLoadState.Transmitting, percent))
                    If e.RemainingRecodrs = 0 Then
                        UpdatePhaseAppload(phaseAppload.WaitRemoval)
                    End If
                End If
            Case phaseAppload.SendOsUpdateCommand
                If e.EventType = ComportAppload.progressEventType.SendProgress And e.RemainingRecodrs = 0 Then
                    UpdatePhaseAppload(phaseAppload.WaitRemoval)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Errors up to the image transfer fail the run. An error in SendOsUpdateCommand is treated as
    ''' success, with the form's log flag set. Errors in later phases are ignored.
    ''' </summary>
    Private Sub ComportMngrAppload_ErrorEvent(ByVal sender As Object, ByVal e As ComportAppload.ErrorEventArgs) Handles ComportMngrAppload.ErrorEvent
        If ApploadPhase = phaseAppload.Connect Or _
            ApploadPhase = phaseAppload.GetDeviceOsVersion Or _
            ApploadPhase = phaseAppload.SendOsImage Then
            RaiseEvent ProgressEvent(New ProgressEventArgs( _
                                     AppLoadState.Failed, , e.Message))
            UpdatePhaseAppload(phaseAppload.Failed)
        ElseIf ApploadPhase = phaseAppload.SendOsUpdateCommand Then
            _UserForm.g_keepLog = True
            UpdatePhaseAppload(phaseAppload.Succeeded)
        End If
    End Sub

    ''' <summary>
    ''' Only removal of this run's own port, and only while waiting for removal, completes the
    ''' update.
    ''' </summary>
    Private Sub PortDetector_RemovedEvent(ByVal sender As Object, ByVal e As ComportDetector.RemovedEventArgs) Handles PortDetector.RemovedEvent
        Select Case ApploadPhase
            Case phaseAppload.WaitRemoval
                ' deivce is detached
                If e.PortName = g_PortName Then
                    UpdatePhaseAppload(phaseAppload.Succeeded)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when the timer expires; Invoke waits until the UI-thread
    ''' callback finishes, so the phase change happens on the form's thread.
    ''' </summary>
    Private Sub ConnectionTimer_handler(ByVal e As Object)
        _UserForm.Invoke(New delegateEventInUiThread(Of Object)(AddressOf ConnectionTimerCallbackInUiThread), New Object() {e})
    End Sub

    Private Sub ConnectionTimerCallbackInUiThread(ByVal e As Object)
        RaiseEvent ProgressEvent(New ProgressEventArgs(AppLoadState.Failed, 0, MSG_TOMEOUT_ERROR(g_lang)))
        UpdatePhaseAppload(phaseAppload.Failed)
    End Sub
End Class

''' <summary>
''' Fixed-capacity byte store where Length counts the valid bytes from index 0; callers fill Buf
''' directly and then set Length.
''' </summary>
Class ByteBuffer
    Private _buf As Byte()
    Private _length As Integer
    Sub New(ByVal length)
        ' ReDim with an upper bound gives length + 1 bytes of capacity.
        ReDim _buf(length)
        _length = 0
    End Sub
    Public ReadOnly Property Buf() As Byte()
        Get
            Return _buf
        End Get
    End Property
    Public Property Length() As Integer
        Get
            Return _length
        End Get
        Set(ByVal value As Integer)
            _length = value
        End Set
    End Property
    ''' <summary>
    ''' Drops len bytes from the front by shifting the rest down; len must not exceed Length.
    ''' </summary>
    Public Sub Remove(ByVal len As Integer)
        If len > 0 Then
            Array.Copy(_buf, len, _buf, 0, _length - len)
            _length -= len
        End If
    End Sub
    Public Sub Clear()
        _length = 0
    End Sub
    Public Function Read(ByVal pos As Integer, ByVal length As Integer) As Byte()
        Dim dest(length - 1) As Byte
        Array.Copy(_buf, pos, dest, 0, length)
        Return dest
    End Function
    ''' <summary>
    ''' Adds the bytes into 32 bits and keeps the low 16. For example, 255, 255 and 2 give 512; it
    ''' reads the raw array, so the range is not limited to Length.
    ''' </summary>
    Public Function CalcSum(ByVal pos As Integer, ByVal length As Integer) As UInt16
        Dim sum As UInt32 = 0
        For i = pos To pos + length - 1
            sum += _buf(i)
        Next
        Return sum And &HFFFF
    End Function
    ''' <summary>
    ''' Searches only the valid bytes and returns -1 when the value is absent.
    ''' </summary>
    Public Function IndexOf(ByVal data As Byte) As Integer
        For i = 0 To _length - 1
            If _buf(i) = data Then
                Return i
            End If
        Next
        Return -1
    End Function
End Class
