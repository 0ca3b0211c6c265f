''' <summary>
''' Holds one device row and turns each status assignment into the message, button label and
''' progress reset that the bound view shows. The text properties raise PropertyChanged only when
''' their value changes, while the port, location and flag properties are stored silently. The
''' status setter also sets KitStartRequest when a row first reaches verified with kits enabled. It
''' also marks duplicates by replacing the message.
''' </summary>
Public Class DeviceListItem
  Implements System.ComponentModel.INotifyPropertyChanged
  Private _Serial As String = ""
  Private _Version As String = ""
  Private _PortName As String = ""
  Private _LocationInfo As String = ""
  ''' <summary>
  ''' The status starts here without running its setter, so StatusMsg and ButtonText stay empty
  ''' until status is first assigned.
  ''' </summary>
  Private _status As statusValue = statusValue.conn_NoSerial
  Private _StatusMsg As String = ""
  Private _ButtonText As String = ""
  ''' <summary>
  ''' Every idle, finished and error status resets Progress to -1. connecting, sendingOS,
  ''' SendingPac, SendingKit and both ErrorMessage statuses leave Progress unchanged.
  ''' </summary>
  Private _Progress As Integer = -1
  Private _IsFormatRequired As Boolean = False
  Private _IsDuplicate As Boolean = False
  Private _Kit As KitInfo
  Private _KitStartRequest As Boolean = False
  Private _KitCompleteTimer As UInteger

  ''' <summary>
  ''' Assigns through the setters, so values equal to the empty defaults raise no notification, and
  ''' status is not set here.
  ''' </summary>
  Public Sub New(_serial As String, _version As String, _portName As String, _location As String, _isFormatRerquired As Boolean, _isDuplicate As Boolean)
    Serial = _serial
    Version = _version
    PortName = _portName
    LocationInfo = _location
    IsFormatRequired = _isFormatRerquired
    IsDuplicate = _isDuplicate
  End Sub

  ''' <summary>
  ''' DeviceList matches verified, verifiedKit and verified_oldVer rows by serial as finished
  ''' history. It only refreshes Version for connecting, sendingOS and SendingPac rows.
  ''' </summary>
  Public Enum statusValue
    conn_NoSerial
    conn_WithSerial_DifferentVer
    conn_WithSerial_SameVer
    conn_WithSerial_Update
    conn_WithSerial_Failed
    connecting
    sendingOS
    SendingPac
    SendingPacSuccess
    verified
    verifiedKit
    verified_oldVer
    SendingKit
    SendingKitSuccess
    ErrorMessage
    ErrorMessage_discardable
    error_NoSerial
    error_WithSerial
  End Enum

  Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
  Public Property ButtonText As String
    Get
      Return _ButtonText
    End Get
    Set(ByVal Value As String)
      If _ButtonText <> Value Then
        _ButtonText = Value
        NotifyPropertyChanged()
      End If
    End Set
  End Property

  Public Property Serial As String
    Get
      Return _Serial
    End Get
    Set(ByVal Value As String)
      If _Serial <> Value Then
        _Serial = Value
        NotifyPropertyChanged()
      End If
    End Set
  End Property
  Public Property Version As String
    Get
      Return _Version
    End Get
    Set(ByVal Value As String)
      If _Version <> Value Then
        _Version = Value
        NotifyPropertyChanged()
      End If
    End Set
  End Property
  Public Property StatusMsg As String
    Get
      Return _StatusMsg
    End Get
    Set(ByVal Value As String)
      If _StatusMsg <> Value Then
        _StatusMsg = Value
        NotifyPropertyChanged()
      End If
    End Set
  End Property
  Public Property Progress As Integer
    Get
      Return _Progress
    End Get
    Set(ByVal Value As Integer)
      If _Progress <> Value Then
        _Progress = Value
        NotifyPropertyChanged()
      End If
    End Set
  End Property
  ''' <summary>
  ''' Raises no PropertyChanged, so changing PortName alone sends no notification.
  ''' </summary>
  Public Property PortName As String
    Get
      Return _PortName
    End Get
    Set(ByVal Value As String)
      If _PortName <> Value Then
        _PortName = Value
      End If
    End Set
  End Property
  Public Property LocationInfo As String
    Get
      Return _LocationInfo
    End Get
    Set(ByVal Value As String)
      If _LocationInfo <> Value Then
        _LocationInfo = Value
      End If
    End Set
  End Property

  Public Property IsFormatRequired As Boolean
    Get
      Return _IsFormatRequired
    End Get
    Set(ByVal Value As Boolean)
      If _IsFormatRequired <> Value Then
        _IsFormatRequired = Value
      End If
    End Set
  End Property

  ''' <summary>
  ''' A change takes effect on ButtonText and StatusMsg only at the next status assignment.
  ''' </summary>
  Public Property IsDuplicate As Boolean
    Get
      Return _IsDuplicate
    End Get
    Set(ByVal Value As Boolean)
      If _IsDuplicate <> Value Then
        _IsDuplicate = Value
      End If
    End Set
  End Property

  Public Property Kit As KitInfo
    Get
      Return _Kit
    End Get
    Set(ByVal Value As KitInfo)
      _Kit = Value
    End Set
  End Property

  ''' <summary>
  ''' Nothing here clears this flag, and the status setter reads it to hide the kit button.
  ''' </summary>
  Public Property KitStartRequest As Boolean
    Get
      Return _KitStartRequest
    End Get
    Set(ByVal Value As Boolean)
      _KitStartRequest = Value
    End Set
  End Property

  Public Property KitCompleteTimer As UInteger
    Get
      Return _KitCompleteTimer
    End Get
    Set(ByVal Value As UInteger)
      _KitCompleteTimer = Value
    End Set
  End Property

  ''' <summary>
  ''' The Select reruns even when the value is unchanged, so reassigning a status refreshes the
  ''' texts with the current g_lang and kit flags.
  ''' </summary>
  Public Property status As statusValue
    Get
      Return _status
    End Get
    Set(ByVal Value As statusValue)
      ' For example, SendingPacSuccess to verified sets the request, but verified to verified does
      ' not, and neither does verifiedKit to verified.
      If (FormMain.g_kitEnable And Value = statusValue.verified) And (Value <> _status) And _status <> statusValue.verifiedKit Then
        KitStartRequest = True
      End If
      _status = Value
      Select Case _status
        Case statusValue.conn_NoSerial
          StatusMsg = MSG_OLD_VERSION(g_lang)
          If _IsDuplicate Then
            ButtonText = ""
          Else
            ButtonText = MSG_UPDATE_BUTTON(g_lang)
          End If
          Progress = -1
        Case statusValue.conn_WithSerial_DifferentVer
          StatusMsg = MSG_DIFFERENT_VERSION(g_lang)
          If _IsDuplicate Then
            ButtonText = ""
          Else
            ButtonText = MSG_UPDATE_BUTTON(g_lang)
          End If
          Progress = -1
        Case statusValue.conn_WithSerial_SameVer
          StatusMsg = MSG_SAME_VERSION(g_lang)
          If _IsDuplicate Then
            ButtonText = ""
          Else
            If FormMain.g_kitEnable Then
              ButtonText = MSG_KIT_BUTTON(g_lang)
            Else
              ButtonText = MSG_VERIFY_BUTTON(g_lang)
            End If
          End If
          Progress = -1
        Case statusValue.conn_WithSerial_Update
          StatusMsg = MSG_NOT_COMPLETE(g_lang)
          If _IsDuplicate Then
            ButtonText = ""
          Else
            If FormMain.g_kitEnable Then
              ButtonText = MSG_KIT_BUTTON(g_lang)
            Else
              ButtonText = MSG_VERIFY_BUTTON(g_lang)
            End If
          End If
          Progress = -1
        Case statusValue.conn_WithSerial_Failed
          StatusMsg = MSG_UPDATE_FAILED(g_lang)
          If _IsDuplicate Then
            ButtonText = ""
          Else
            ButtonText = MSG_UPDATE_BUTTON(g_lang)
          End If
          Progress = -1
        Case statusValue.connecting
          StatusMsg = MSG_CONNECTING(g_lang)
          ButtonText = ""
        Case statusValue.sendingOS
          StatusMsg = MSG_UPDATING_OS(g_lang)
          ButtonText = ""
        Case statusValue.SendingPac
          StatusMsg = MSG_SENDING_PAC(g_lang)
          ButtonText = ""
        Case statusValue.SendingPacSuccess
          StatusMsg = MSG_SENDING_PAC_SUCCESS(g_lang)
          ButtonText = ""
          Progress = -1
        ' Because the request is set before this point, a fresh kit request leaves the button
        ' empty. A row coming from verifiedKit shows the kit button unless a request is still
        ' pending.
        Case statusValue.verified
          StatusMsg = MSG_VERIFY_SUCCESS(g_lang)
          If FormMain.g_kitEnable Then
            If KitStartRequest Then
              ButtonText = ""
            Else
              ButtonText = MSG_KIT_BUTTON(g_lang)
            End If
          Else
            ButtonText = ""
          End If
          Progress = -1
        Case statusValue.SendingKit
          StatusMsg = MSG_SENDING_KIT(g_lang)
          ButtonText = ""
        Case statusValue.SendingKitSuccess
          StatusMsg = MSG_SENDING_KIT_SUCCESS(g_lang)
          ButtonText = ""
          Progress = -1
        Case statusValue.verifiedKit
          StatusMsg = MSG_VERIFY_KIT_SUCCESS(g_lang)
          If FormMain.g_kitEnable Then
            ButtonText = ""
          Else
            ButtonText = ""
          End If
          Progress = -1
          ' With repeat testing enabled, each arrival at verifiedKit requests another kit run.
          If FormMain.g_kitRepeatTestEnable Then
            KitStartRequest = True
          End If
        Case statusValue.verified_oldVer
          StatusMsg = MSG_VERIFY_OLDVER(g_lang)
          ButtonText = ""
          Progress = -1
        ' Both message statuses keep the StatusMsg and Progress set beforehand and only clear the
        ' button.
        Case statusValue.ErrorMessage
          ButtonText = ""
        Case statusValue.ErrorMessage_discardable
          ButtonText = ""
        Case statusValue.error_NoSerial
          StatusMsg = "Update failed!"
          ButtonText = "Update"
          Progress = -1
        Case statusValue.error_WithSerial
          StatusMsg = "Update failed!"
          ButtonText = "Update"
          Progress = -1
      End Select
      ' Runs after the Select for every status, so a duplicate row always shows its port and the
      ' duplicate message.
      If IsDuplicate Then
        StatusMsg = "(" & PortName & ")" & MSG_DUPLICATE(g_lang)
      End If

    End Set
  End Property

  ''' <summary>
  ''' CallerMemberName supplies the calling property's name, so each setter reports itself.
  ''' </summary>
  Private Sub NotifyPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = "")
    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
  End Sub

  ''' <summary>
  ''' Calls are dropped from builds where DEBUG is not defined. The message is logged only while
  ''' this item is contained in FormMain.ptrDevList.
  ''' </summary>
  <System.Diagnostics.Conditional("DEBUG")>
  Private Sub LOG_PRINT_DevList(ByVal msg As String)
    If FormMain.ptrDevList.Contains(Me) Then
      FormMain.LOG_PRINT(msg)
    End If
  End Sub
End Class
