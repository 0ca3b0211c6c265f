''' <summary>
''' Keeps the bindable list of device rows and decides, on each connect or disconnect report,
''' whether to append an entry, update one in place or drop it. AddDevice tries three matches in
''' turn: location against rows still being written, serial against verified rows, then location
''' against every unverified row. It appends only when none of these match. Status changes go
''' through DeviceListItem.status, which rewrites each row's texts. DeviceListChangedEvent is raised
''' only when this class adds or removes an entry.
''' </summary>
Public Class DeviceList
  Inherits System.ComponentModel.BindingList(Of DeviceListItem)

  ''' <summary>
  ''' Raised in addition to the BindingList's own ListChanged, and tells only whether an entry was
  ''' added or removed, not which one.
  ''' </summary>
  Public Event DeviceListChangedEvent(e As DeviceListChangedEventArgs)
  Public Enum DeviceListChangedEventType
    DeviceAdded
    DeviceRemoved
  End Enum
  Public Class DeviceListChangedEventArgs
    Inherits EventArgs

    ' フィールド
    Public EventType As DeviceListChangedEventType

    ' コンストラクタ
    Public Sub New(_eventType As DeviceListChangedEventType)
      EventType = _eventType
    End Sub

  End Class

  ''' <summary>
  ''' The first rule that matches ends the call, and the Finally block still logs the exit on every
  ''' path. The match rules compare pacVersion exactly with item.Version.
  ''' </summary>
  Public Sub AddDevice(ByVal item As DeviceListItem, ByVal pacVersion As String)
    Try
      FormMain.LOG_PRINT("[DeviceList]+" & NameOf(AddDevice) & "([" & item.Serial & "][" & item.Version & "][" & item.PortName & "][" & item.LocationInfo & "])")

      ' 同じlocation infoのデバイスがあればそのデバイスの内部パラメタを更新して終了
      For Each dev As DeviceListItem In Me
        ' A row mid-transfer that reappears at the same location only gets its Version refreshed,
        ' so its status and text stay as they are.
        If dev.LocationInfo = item.LocationInfo AndAlso (dev.status = DeviceListItem.statusValue.connecting Or dev.status = DeviceListItem.statusValue.sendingOS Or dev.status = DeviceListItem.statusValue.SendingPac) Then
          dev.Version = item.Version
          Exit Sub
        End If
      Next

      ' Items with an empty Serial skip the history check and are matched by location only.
      If item.Serial <> "" Then
        'デバイスリストを調べ、検証完了済みデバイス=同じシリアルの場合、ステータスを参照する
        For i As Integer = Me.Count - 1 To 0 Step -1
          ' Walked from the end so that removing a row does not shift the rows still to be
          ' visited.
          Dim dev As DeviceListItem = Me.ElementAt(i)
          If (dev.status = DeviceListItem.statusValue.verified Or dev.status = DeviceListItem.statusValue.verifiedKit Or dev.status = DeviceListItem.statusValue.verified_oldVer) And dev.Serial = item.Serial Then
            ' A verified row with the same serial and a different version is removed, and the loop
            ' goes on to remove any others. With the same version, the device is already recorded
            ' and nothing is added.
            If dev.Version <> item.Version Then
              FormMain.LOG_PRINT("[DeviceList] " & NameOf(AddDevice) & ": Remove old history [" & dev.Serial & "][" & dev.Version & "][" & dev.IsFormatRequired.ToString & "][" & dev.PortName & "][" & item.LocationInfo & "][" & dev.status.ToString & "]")
              Me.Remove(dev)
              RaiseEvent DeviceListChangedEvent(New DeviceListChangedEventArgs(DeviceListChangedEventType.DeviceRemoved))
            Else
              '同じシリアルのデバイスが既にあればそのデバイスの内部パラメタを更新して終了
              Exit Sub
            End If
          End If
        Next
      End If

      '未完了デバイスリストを調べ、同じlocation infoのデバイスがあればそのデバイスの内部パラメタを更新して終了
      ' 同じlocation infoのデバイスがあればそのデバイスの内部パラメタを更新して終了
      For Each dev As DeviceListItem In Me
        If dev.LocationInfo = item.LocationInfo And (dev.status <> DeviceListItem.statusValue.verified And dev.status <> DeviceListItem.statusValue.verifiedKit) _
        And dev.status <> DeviceListItem.statusValue.verified_oldVer Then

          dev.Version = item.Version
          ' バージョン更新中のデバイスが404エラーにより再接続された場合は
          ' UIをアップデート失敗の表記にしない
          If item.Version.StartsWith("@Updating") And dev.status = DeviceListItem.statusValue.SendingPacSuccess Then
            ' Such a row keeps its port and its SendingPacSuccess status. If the reported version
            ' is exactly "@Updating", GetOfflineLocationList then lists this location.
            Exit Sub
          End If
          dev.PortName = item.PortName

          ' The checks run in this order: pacVersion, then "N/A", then the "@Updating" prefix. For
          ' example, a row in SendingPacSuccess that reports pacVersion becomes verified, and one
          ' in SendingKitSuccess becomes verifiedKit.
          If item.Version = pacVersion Then
            If dev.status = DeviceListItem.statusValue.SendingPacSuccess Then
              dev.status = DeviceListItem.statusValue.verified
            ElseIf dev.status = DeviceListItem.statusValue.SendingKitSuccess Then
              dev.status = DeviceListItem.statusValue.verifiedKit
            Else
              dev.status = DeviceListItem.statusValue.conn_WithSerial_SameVer
            End If
            Exit Sub
          ElseIf item.Version = "N/A" Then
            If dev.status = DeviceListItem.statusValue.SendingPacSuccess Then
              dev.status = DeviceListItem.statusValue.verified_oldVer
            ElseIf dev.status = DeviceListItem.statusValue.SendingKitSuccess Then
              dev.status = DeviceListItem.statusValue.verifiedKit
            Else
              dev.status = DeviceListItem.statusValue.conn_NoSerial
            End If
            Exit Sub
          ElseIf item.Version.StartsWith("@Updating") Then
            dev.status = DeviceListItem.statusValue.conn_WithSerial_Update
          Else
            ' 自動再接続によりステータスが更新される
            dev.status = DeviceListItem.statusValue.conn_WithSerial_DifferentVer
          End If
          Exit Sub
        End If
      Next

      '未完了デバイスリストに新規デバイスを追加
      If item.Serial = "" Then
        ' "N/A" is also the serial that RemoveDevice checks before discarding an
        ' ErrorMessage_discardable row.
        item.Serial = "N/A"
      End If
      ' The status is set before Add, so the row already carries its message and button text when
      ' the list raises its change.
      If item.Version = "N/A" Then
        item.status = DeviceListItem.statusValue.conn_NoSerial
      ElseIf item.Version = pacVersion Then
        item.status = DeviceListItem.statusValue.conn_WithSerial_SameVer
      ElseIf item.Version.StartsWith("@Updating") Then
        item.status = DeviceListItem.statusValue.conn_WithSerial_Update
      Else
        item.status = DeviceListItem.statusValue.conn_WithSerial_DifferentVer
      End If
      FormMain.LOG_PRINT("[DeviceList] " & NameOf(AddDevice) & ": " & "Add([" & item.Serial & "][" & item.Version & "][" & item.IsFormatRequired.ToString & "][" & item.PortName & "][" & item.LocationInfo & "][" & item.status.ToString & "])")
      Me.Add(item)
      RaiseEvent DeviceListChangedEvent(New DeviceListChangedEventArgs(DeviceListChangedEventType.DeviceAdded))
    Finally
      FormMain.LOG_PRINT("[DeviceList]-" & NameOf(AddDevice) & "([" & item.Serial & "][" & item.Version & "][" & item.PortName & "][" & item.LocationInfo & "])")
    End Try
  End Sub

  ''' <summary>
  ''' portName is only logged, and matching uses locationInfo alone. The loop walks backwards so
  ''' that RemoveAt(i) skips no row.
  ''' </summary>
  Public Sub RemoveDevice(ByVal portName As String, ByVal locationInfo As String)
    FormMain.LOG_PRINT("[DeviceList]+" & NameOf(RemoveDevice) & "(" & portName & ", " & locationInfo & ")")
    ' locationInfoが一致する場合、そのステータスを参照
    For i As Integer = Me.Count - 1 To 0 Step -1
      Dim dev As DeviceListItem = Me(i)
      If dev.LocationInfo = locationInfo Then
        FormMain.LOG_PRINT("[DeviceList] " & NameOf(RemoveDevice) & ": found [" & dev.Serial & "][" & dev.Version & "][" & dev.PortName & "][" & dev.LocationInfo & "][" & dev.status.ToString & "]")
        ' Idle, failed and error rows go on disconnect, while in-progress and verified rows stay.
        If dev.status = DeviceListItem.statusValue.conn_NoSerial _
        Or dev.status = DeviceListItem.statusValue.conn_WithSerial_DifferentVer _
        Or dev.status = DeviceListItem.statusValue.conn_WithSerial_SameVer _
        Or dev.status = DeviceListItem.statusValue.conn_WithSerial_Failed _
        Or dev.status = DeviceListItem.statusValue.error_NoSerial _
        Or dev.status = DeviceListItem.statusValue.error_WithSerial Or dev.status = DeviceListItem.statusValue.conn_WithSerial_Update Or (dev.status = DeviceListItem.statusValue.ErrorMessage_discardable And dev.Serial = "N/A") Then
          FormMain.LOG_PRINT("[DeviceList] " & NameOf(RemoveDevice) & ": " & "Remove [" & dev.Serial & "][" & dev.Version & "][" & dev.PortName & "][" & dev.LocationInfo & "][" & dev.status.ToString & "]")
          Me.RemoveAt(i)
          RaiseEvent DeviceListChangedEvent(New DeviceListChangedEventArgs(DeviceListChangedEventType.DeviceRemoved))
        ElseIf dev.status = DeviceListItem.statusValue.ErrorMessage Then
          dev.status = DeviceListItem.statusValue.ErrorMessage_discardable
        End If
      End If
    Next
    FormMain.LOG_PRINT("[DeviceList]-" & NameOf(RemoveDevice) & "(" & portName & ", " & locationInfo & ")")
  End Sub

  ''' <summary>
  ''' Removes at most one verified, verifiedKit or verified_oldVer row with this serial, and an
  ''' empty serial removes nothing.
  ''' </summary>
  Public Sub RemoveOldDeviceHistory(ByVal serial As String)
    FormMain.LOG_PRINT("[DeviceList]+" & NameOf(RemoveOldDeviceHistory) & "(" & serial & ")")
    If serial <> "" Then
      '旧デバイスリストを調べる
      For Each dev As DeviceListItem In Me
        If dev.Serial = serial And (dev.status = DeviceListItem.statusValue.verified Or dev.status = DeviceListItem.statusValue.verifiedKit Or dev.status = DeviceListItem.statusValue.verified_oldVer) Then
          Me.Remove(dev)
          RaiseEvent DeviceListChangedEvent(New DeviceListChangedEventArgs(DeviceListChangedEventType.DeviceRemoved))
          ' Leaving right after Remove is required, because continuing a For Each over a list that
          ' was just changed fails the enumeration.
          Exit For
        End If
      Next
    End If
    FormMain.LOG_PRINT("[DeviceList]-" & NameOf(RemoveOldDeviceHistory) & "(" & serial & ")")
  End Sub

  Public Function GetOfflineLocationList() As List(Of String)
    Dim lst As New List(Of String)
    For Each dev As DeviceListItem In Me
      ' Version must equal "@Updating" exactly; AddDevice leaves this state when a device whose
      ' pac transfer succeeded reconnects reporting that version. An empty list is returned when
      ' no row matches.
      If dev.status = DeviceListItem.statusValue.SendingPacSuccess And dev.Version = "@Updating" Then
        lst.Add(dev.LocationInfo)
      End If
    Next

    Return lst
  End Function
End Class
