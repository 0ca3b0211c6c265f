Imports System.IO
Imports System.Xml

''' <summary>
''' The main window: the attached scanners, the update package given on the command line and the
''' kit settings of the last run.
''' </summary>
Public Class FormMain
    ''' <summary>
    ''' File names inside LocalAppDataFolderForAssembly: the kit (a PacData with the kit signature)
    ''' and the XML file holding its options.
    ''' </summary>
    Public Const KIT_FILE As String = "MASTER.KIT"
    Public Const CONFIG_KIT_FILE As String = "KitConfig.xml"
    ''' <summary>
    ''' Element names looked up under the root element kit, as kit/KitEnable and
    ''' kit/KitDeleteUserfile; only the text "1" turns an option on.
    ''' </summary>
    Public Const NODE_KIT_ENABLE As String = "KitEnable"
    Public Const NODE_KIT_DELETE_USERFILE As String = "KitDeleteUserfile"

    Public ptrDevList As New DeviceList
    Public WithEvents PortDetector As ComportDetector
    Public LocalAppDataFolderForAssembly As String
    ''' <summary>
    ''' The number of open FormPacInstall windows.
    ''' </summary>
    Public ActivityCount As Integer = 0
    ''' <summary>
    ''' Load sets this only when a kit was read from KIT_FILE and the config says "1". StartInstall
    ''' relies on that when it reads g_kitData.
    ''' </summary>
    Public g_kitEnable As Boolean = False
    Public g_kitDeleteUserfile As Boolean = False
    Public g_kitRepeatTestEnable As Boolean = False
    Public g_kitData As PacData
    Public g_kitInfo As KitInfo
    Public g_kitId As String = ""
    ''' <summary>
    ''' The bytes of the package named on the command line, as read. Every install window gets this
    ''' same array.
    ''' </summary>
    Private g_pacImage() As Byte
    Private g_pacVersion As String
    Private log As Formlog

    Private Const WM_DEVICECHANGE As Integer = &H219

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        ' Device changes reach PortDetector only after Shown has created it. Messages that arrive
        ' while the form is still loading are dropped.
        If m.Msg = WM_DEVICECHANGE And PortDetector IsNot Nothing Then
            PortDetector.onDeviceChanged(m)
        End If
    End Sub

    ''' <summary>
    ''' The licence, then the package: anything but an accepted licence and a good package ends
    ''' the program.
    ''' </summary>
    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ForceEnglish is stored before the language is chosen. g_lang then indexes every MSG_
        ' array: 1 is the branch that also gives the grid and buttons Japanese captions, 0 is the
        ' other.
        CommonModule.forceEnglish = My.Settings.ForceEnglish
        If isLangJapanese() Then
            g_lang = 1
            Me.ButtonKit.Text = "キット設定"
            Me.ButtonLicense.Text = "ライセンス"
            Me.ColumnSerial.HeaderText = "シリアル番号"
            Me.ColumnStatus.HeaderText = "状態"
            Me.ColumnProgress.HeaderText = "進捗"
        Else
            g_lang = 0
        End If
        Me.ColumnVersion.HeaderText = MSG_SYSTEM_VERSION(g_lang)

        ' A per-user folder named after the assembly. It holds the kit and config files and is
        ' handed to the licence form. CreateDirectory does nothing when the folder already exists.
        LocalAppDataFolderForAssembly = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), My.Application.Info.AssemblyName)
        Directory.CreateDirectory(LocalAppDataFolderForAssembly)

        ' The licence form is shown only until AcceptEULA is set. Any result but OK closes the
        ' window before the package is read.
        If Not My.Settings.AcceptEULA Then
            Dim eula As New Form2
            eula.LocalAppDataFolderForAssembly = LocalAppDataFolderForAssembly
            If eula.ShowDialog() <> DialogResult.OK Then
                Me.Close()
                Return
            End If
        End If

        Dim pac As PacData = Nothing
        ' A missing command-line argument or a file that cannot be read throws here. The exception
        ' leaves pac as Nothing, which the next check reports as a signature error.
        Try
            pac = New PacData(File.ReadAllBytes(My.Application.CommandLineArgs(0)))
        Catch ex As Exception
        End Try
        ' A wrong signature, a package with no OS image item, and an OS image version that
        ' IsPacSupported rejects all get the same message. A bad checksum is told apart only
        ' afterwards.
        If pac Is Nothing OrElse Not pac.readable OrElse pac.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE) Is Nothing _
            OrElse Not IsPacSupported(pac.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE).version) Then
            MessageBox.Show(MSG_SIGNATURE_ERROR(g_lang), MSG_ERROR_TITLE(g_lang), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
            Return
        End If
        If Not pac.isCheckSumCollect Then
            MessageBox.Show(MSG_CHECKSUM_ERROR(g_lang), MSG_ERROR_TITLE(g_lang), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
            Return
        End If
        ' Only the raw image and its version are kept. The version is shown in the label and
        ' passed with each detected device to AddDevice.
        g_pacImage = pac.pacImage
        g_pacVersion = pac.pacHead.pac_version
        LabelVersion.Text = MSG_SYSTEM_VERSION(g_lang) & ": " & g_pacVersion

        ' The kit and its options as FormKitSet saved them.
        Dim kitFile As String = LocalAppDataFolderForAssembly & "\" & KIT_FILE
        If File.Exists(kitFile) Then
            ' The kit is parsed with the kit signature instead of the package one. A kit that is
            ' unreadable or has a bad sum is ignored without a message, so g_kitData stays
            ' Nothing.
            Dim kit As New PacData(File.ReadAllBytes(kitFile), "JALVINIX.KIT.1")
            If kit.readable And kit.isCheckSumCollect Then
                g_kitData = kit
                FormKitSet.ReadKitInfo(Me)
            End If
        End If
        Dim configFile As String = LocalAppDataFolderForAssembly & "\" & CONFIG_KIT_FILE
        If File.Exists(configFile) Then
            Dim x_doc As New XmlDocument()
            x_doc.Load(configFile)
            ' The "?." gives Nothing when the element is missing, and Nothing = "1" is False. So a
            ' missing element, a value other than "1", or no loaded kit all leave the option off.
            g_kitEnable = g_kitData IsNot Nothing AndAlso x_doc.SelectSingleNode("kit/" & NODE_KIT_ENABLE)?.InnerText = "1"
            g_kitDeleteUserfile = x_doc.SelectSingleNode("kit/" & NODE_KIT_DELETE_USERFILE)?.InnerText = "1"
        End If
        g_kitRepeatTestEnable = My.Settings.KitRepeatTest

        DataGridView1.DataSource = ptrDevList
    End Sub

    Private Sub FormMain_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Created on Shown, after Load has passed every check that can close the form. TimerScan
        ' starts only once the detector exists, because each tick calls it.
        PortDetector = New ComportDetector(Me)
        TimerScan.Start()
    End Sub

    Private Sub PortDetector_DetectedEvent(sender As Object, e As ComportDetector.DetectedEventArgs) Handles PortDetector.DetectedEvent
        ptrDevList.AddDevice(New DeviceListItem(e.SerialNumber, e.SystemVersion, e.PortName, e.LocationInfo, e.IsFormatRequired, e.IsDuplicate), g_pacVersion)
    End Sub

    Private Sub PortDetector_RemovedEvent(sender As Object, e As ComportDetector.RemovedEventArgs) Handles PortDetector.RemovedEvent
        ptrDevList.RemoveDevice(e.PortName, e.LocationInfo)
    End Sub

    ''' <summary>
    ''' Update and Verify start an update, Kit a kit send. A scanner that needs a format asks first.
    ''' </summary>
    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick
        ' Header clicks (row -1) and clicks outside the button column are ignored.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> ColumnButton.Index Then Return
        Dim item As DeviceListItem = ptrDevList(e.RowIndex)
        ' A row with no button text has nothing to do. CellFormatting shows its button disabled by
        ' the same test.
        If item.ButtonText = "" Then Return
        ' A kit send starts without the format warning. Only an update of a scanner flagged
        ' IsFormatRequired asks Yes/No first, and any answer but Yes does nothing.
        If item.ButtonText = MSG_KIT_BUTTON(g_lang) Then
            StartInstall(item, True)
        ElseIf Not item.IsFormatRequired OrElse MessageBox.Show(MSG_FORMAT_WARNING(g_lang), MSG_WARNING_TITLE(g_lang), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            StartInstall(item, False)
        End If
    End Sub

    Private Sub DataGridView1_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles DataGridView1.CellFormatting
        If e.RowIndex >= 0 And e.ColumnIndex = ColumnButton.Index Then
            ' The cast assumes the button column's cells are DataGridViewDisableButtonCell.
            ' Enabled follows the same empty-text rule that CellContentClick uses.
            CType(DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewDisableButtonCell).Enabled = (ptrDevList(e.RowIndex).ButtonText <> "")
        End If
    End Sub

    ''' <summary>
    ''' Each call opens another non-modal install window. All of them share the device list, the
    ''' package bytes and this form.
    ''' </summary>
    Private Sub StartInstall(ByVal item As DeviceListItem, ByVal kitSend As Boolean)
        Dim frm As New FormPacInstall
        frm.g_item = item
        frm.g_device = ptrDevList
        frm.g_pacImage = g_pacImage
        ' g_kitData is never Nothing when g_kitEnable is True (see Load). When kits are off,
        ' g_kitImage is not set at all.
        If g_kitEnable Then frm.g_kitImage = g_kitData.pacImage
        frm.g_FormMain = Me
        frm.g_kitSend = kitSend
        frm.g_Regulatory = My.Settings.Regulatory
        ' An empty Regulatory setting is the only value not flagged as an override.
        frm.g_OverridesPacRegulatory = (frm.g_Regulatory <> "")
        ActivityCount += 1
        frm.Show()
    End Sub

    ''' <summary>
    ''' Finds scanners that left "@Updating" without a device-change message, and starts the kit
    ''' sends that rows request.
    ''' </summary>
    Private Sub TimerScan_Tick(sender As Object, e As EventArgs) Handles TimerScan.Tick
        ' The locations the device list reports are passed to PortDetector.UpdatePorts for a fresh
        ' look. The call is skipped when there are none.
        Dim offlineList As List(Of String) = ptrDevList.GetOfflineLocationList()
        If offlineList.Count > 0 Then
            PortDetector.UpdatePorts(offlineList)
        End If
        ' The requesting rows are copied first. Each flag is cleared before its window opens, so a
        ' later tick cannot start a second send for the same row.
        For Each item As DeviceListItem In ptrDevList.Where(Function(x) x.KitStartRequest).ToList()
            item.KitStartRequest = False
            StartInstall(item, True)
        Next
    End Sub

    Private Sub ButtonKit_Click(sender As Object, e As EventArgs) Handles ButtonKit.Click
        Dim frm As New FormKitSet
        frm.frmMain = Me
        frm.ShowDialog()
    End Sub

    Private Sub ButtonLicense_Click(sender As Object, e As EventArgs) Handles ButtonLicense.Click
        Dim frm As New Form2
        frm.LocalAppDataFolderForAssembly = LocalAppDataFolderForAssembly
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' With the Conditional attribute, calls to LOG_PRINT are left out of builds without DEBUG. The
    ''' log window is created on the first call and reused afterwards.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")>
    Public Sub LOG_PRINT(ByVal msg As String)
        If log Is Nothing Then
            log = New Formlog
            log.Text = Me.Text
            log.Show()
        End If
        log.TextBox1.Text += Now.ToString + ":" + msg + vbNewLine
    End Sub
End Class
