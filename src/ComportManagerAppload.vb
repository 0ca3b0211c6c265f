Option Strict On
Option Explicit On

''' <summary>
''' The class to manage the com port connection between host and SH.
''' </summary>
Public Class ComportManagerAppload
    Private _UserForm As FormPacInstall
    Private _opendPort As ComportAppload
    Private _LocationInfo As String

    ''' <summary>
    ''' New instance of the com port manager with the specifig com port name.
    ''' </summary>
    Public Sub New(ByVal UserForm As FormPacInstall, ByVal PortName As String, ByVal LocationInfo As String)
        _UserForm = UserForm
        _LocationInfo = LocationInfo
        ' Open the serial port.
        _opendPort = New ComportAppload(PortName)
        ' Handlers are attached before Open, so any progress or error raised while opening is
        ' passed on.
        AddHandler _opendPort._ProgressEvent, AddressOf Raise_ProgressEvent
        AddHandler _opendPort._ErrorEvent, AddressOf Raise_ErrorEvent
        _opendPort.Open()
    End Sub

    ''' <summary>
    ''' Event for the progress of processing for the connected SH.
    ''' </summary>
    Public Event ProgressEvent(ByVal sender As Object, ByVal e As ComportAppload.ProgressEventArgs)

    Public Event ErrorEvent(ByVal sender As Object, ByVal e As ComportAppload.ErrorEventArgs)

    ''' <summary>
    ''' Com port的レスポンスを返すインスタンス
    ''' </summary>
    Public ReadOnly Property Port() As ComportAppload
        Get
            Return _opendPort
        End Get
    End Property

    ''' <summary>
    ''' The routine to close the connected com port.
    ''' </summary>
    Public Sub Close()
        ' Calling Close again does nothing.
        If _opendPort IsNot Nothing Then
            Try
                ' Handlers are detached before closing, so notices raised during the close are not
                ' forwarded.
                RemoveHandler _opendPort._ProgressEvent, AddressOf Raise_ProgressEvent
                RemoveHandler _opendPort._ErrorEvent, AddressOf Raise_ErrorEvent
                _opendPort.Close()

            Catch ex As Exception
                ' Do nothing because the interrupted port close is permitted.
            End Try
            ' The port is cleared even when closing throws.
            _opendPort = Nothing
        End If
    End Sub

    Private Sub Raise_ProgressEvent(ByVal e As ComportAppload.ProgressEventArgs)
        ' BeginInvoke does not block the port's thread. Notices already queued may still reach the
        ' form after Close.
        _UserForm.BeginInvoke(New delegateEventInUiThread(Of ComportAppload.ProgressEventArgs)(AddressOf ProgressEventInUiThread), New Object() {e})
    End Sub

    Private Sub ProgressEventInUiThread(ByVal e As ComportAppload.ProgressEventArgs)
        RaiseEvent ProgressEvent(Me, e)
    End Sub

    Private Sub Raise_ErrorEvent(ByVal e As ComportAppload.ErrorEventArgs)
        _UserForm.BeginInvoke(New delegateEventInUiThread(Of ComportAppload.ErrorEventArgs)(AddressOf ErrorEventInUiThread), New Object() {e})
    End Sub

    Private Sub ErrorEventInUiThread(ByVal e As ComportAppload.ErrorEventArgs)
        RaiseEvent ErrorEvent(Me, e)
    End Sub

    Private Delegate Sub delegateEventInUiThread(Of T)(ByVal e As T)

End Class
