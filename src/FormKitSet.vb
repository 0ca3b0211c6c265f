' Lets the user pick a kit file, checks it, and keeps the kit settings on the shared FormMain
' instance. Load copies frmMain's current kit id and flags into the controls. Selecting a file
' checks its signature and checksum, stores the parsed data on frmMain, saves a copy of the raw
' bytes to the local app data folder and builds the kit id through ReadKitInfo. OK writes both
' check box states back to frmMain and to a small XML settings file. frmMain must be assigned
' before the form is shown, because the handlers read it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml

Public Class FormKitSet
    ''' <summary>
    ''' Set only at the end of Load. ButtonOk_Click returns at once while it is False, so settings
    ''' are not saved from controls that are only partly set up.
    ''' </summary>
    Private g_formLoad As Boolean = False
    Public frmMain As FormMain
    Private Sub FormKitSet_Load(sender As Object, e As EventArgs) Handles Me.Load
        If isLangJapanese() Then
            ' g_lang indexes the message tables such as MSG_ERROR_TITLE, so the error dialogs in
            ' ButtonSelectKit_Click follow this choice.
            g_lang = 1
            Me.Font = New Font("Meiryo UI", 12, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            Me.Text = "キッティング"
            Me.LabelDescription.Text = "キッティングは、複数のOPH-5000iに、同じアプリ、システム設定、ファイルを配信する機能です。" & vbCrLf
            Me.LabelMakeKit1.Text = "キットは以下の方法で作成してください:"
            Me.LinkLabelMakeKit.Text = "OPH-5000iのシステムメニュー ⇒ インストール ⇒ キット作成 ⇒ USB MSD"
            Me.LabelMakeKit2.Text = "USBMSDでOPH-5000iの1:/SYSTEM/MASTER.KITをPCにコピーしてください。"

            Me.LabelSelect.Text = "：作成したキットを選択してください。"
            Me.ButtonSelectKit.Text = "キットを選択する"
            Me.CheckBoxKitSend.Text = "キットを送信する：チェックを有効にすると、システム更新に続けて、キットを送信します。"
            Me.CheckBoxUserfileDelete.Text = "ユーザファイルを削除する：チェックを有効にすると、OPH-5000i内のファイルを削除します。"
            Me.LabelKitId.Text = "キット:"
        End If

        Me.LabelKitIdString.Text = frmMain.g_kitId
        'フォームの表示時にkitがあるか判断する
        If frmMain.g_kitData IsNot Nothing Then
            Me.CheckBoxKitSend.Visible = True
            Me.CheckBoxUserfileDelete.Visible = True
        End If

        ' Restores the last choices kept on frmMain, which ButtonOk_Click updates.
        Me.CheckBoxKitSend.Checked = frmMain.g_kitEnable
        Me.CheckBoxUserfileDelete.Checked = frmMain.g_kitDeleteUserfile

        g_formLoad = True
    End Sub

    Private Sub ButtonSelectKit_Click(sender As Object, e As EventArgs) Handles ButtonSelectKit.Click
        If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then
            Return
        End If
        ''OK時の処理
        Dim filename As String = OpenFileDialog1.FileName
        Dim stream As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        ' The upper bound is Length - 1, which gives exactly Length bytes. An empty file gives an
        ' empty array, which is left to PacData's checks.
        Dim bytes As Byte() = New Byte(CInt(stream.Length - 1)) {}
        stream.Read(bytes, 0, bytes.Length)
        stream.Close()

        ' The second argument is the signature PacData checks. readable and isCheckSumCollect
        ' report the two checks separately, and each failure shows its own message and leaves
        ' frmMain unchanged.
        Dim wkData As PacData = New PacData(bytes, "JALVINIX.KIT.1")

        If wkData.readable = False Then
            MessageBox.Show(MSG_SIGNATURE_ERROR(g_lang), MSG_ERROR_TITLE(g_lang), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        If wkData.isCheckSumCollect = False Then
            MessageBox.Show(MSG_CHECKSUM_ERROR(g_lang), MSG_ERROR_TITLE(g_lang), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        'パラメータセット
        frmMain.g_kitData = wkData

        Me.CheckBoxKitSend.Visible = True
        Me.CheckBoxUserfileDelete.Visible = True

        'キットファイル保存
        Dim miniStream As FileStream
        ' FileMode.Create replaces any kit saved earlier, so only the latest accepted selection is
        ' kept on disk.
        miniStream = New FileStream(frmMain.LocalAppDataFolderForAssembly & "\" & FormMain.KIT_FILE, FileMode.Create, FileAccess.Write)
        miniStream.Write(bytes, 0, bytes.Length)
        miniStream.Close()

        frmMain.g_kitEnable = True

        ' ReadKitInfo reads frmMain.g_kitData, so it must run after the assignment above.
        ReadKitInfo(frmMain)
        Me.LabelKitIdString.Text = frmMain.g_kitId

        Me.CheckBoxKitSend.Checked = True
        If Me.CheckBoxKitSend.Checked = False Then
            Me.CheckBoxKitSend.Checked = True
        End If

    End Sub

    ''' <summary>
    ''' Sets frmMain.g_kitInfo and g_kitId from the kit in frmMain.g_kitData.
    ''' </summary>
    Friend Shared Sub ReadKitInfo(ByVal frmMain As FormMain)
        ' The buffer is the size of the KitInfo structure, and exactly that many bytes are copied
        ' from the clone-set item. The item must be at least that long, or Marshal.Copy throws.
        Dim ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(frmMain.g_kitInfo))
        Marshal.Copy(frmMain.g_kitData.itemOf(PAC_DATA_INFO.DataKind.PAC_MASTER_KIND_CLONESET), 0, ptr, Marshal.SizeOf(frmMain.g_kitInfo))
        frmMain.g_kitInfo = CType(Marshal.PtrToStructure(ptr, GetType(KitInfo)), KitInfo)
        Marshal.FreeHGlobal(ptr)
        With frmMain.g_kitInfo
            ' Joins the first six ASCII characters of serialNo with the date and time fields. A
            ' shorter serialNo makes Substring throw. Fields are not zero padded, so hour 9,
            ' minute 5, second 0 shows as 9:5:0.
            frmMain.g_kitId = Encoding.ASCII.GetString(.serialNo).Substring(0, 6) & " " &
                        .stDate.da_year.ToString & "/" & .stDate.da_mon.ToString & "/" & .stDate.da_day.ToString & " " &
                        .stTime.ti_hour.ToString & ":" & .stTime.ti_min.ToString & ":" & .stTime.ti_sec.ToString
        End With
    End Sub

    Private Sub CheckBoxKitSend_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxKitSend.CheckedChanged

    End Sub

    Private Sub LinkLabelMakeKit_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelMakeKit.LinkClicked
        ' Marks the link as visited and opens the kit creation help page through the system's
        ' default handler.
        Me.LinkLabelMakeKit.LinkVisited = True
        System.Diagnostics.Process.Start("https://www.kit-manual.example/man/ja/sysm_KitMake.html")
    End Sub

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click
        If g_formLoad = False Then
            Return
        End If

        ' A new document is built on every click, and Save overwrites configFile. The file then
        ' holds a declaration followed by a kit root that contains the two flag elements.
        Dim x_doc As XmlDocument = New XmlDocument()
        Dim configFile As String = frmMain.LocalAppDataFolderForAssembly & "\" & frmMain.CONFIG_KIT_FILE

        '配置するXMLファイルの</xml>部分を作成
        Dim xmlDec As XmlNode = x_doc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        x_doc.AppendChild(xmlDec)

        'rootタグのノードを作成
        Dim xRoot As XmlNode = x_doc.CreateElement("kit")

        'kitFile
        Dim nodeKitSetting As XmlNode
        ' xRoot is not yet attached to x_doc, so this lookup finds nothing and the element is
        ' created under xRoot.
        If x_doc.SelectSingleNode(frmMain.NODE_KIT_ENABLE) Is Nothing Then
            nodeKitSetting = xRoot.AppendChild(x_doc.CreateNode(XmlNodeType.Element, frmMain.NODE_KIT_ENABLE, ""))
        Else
            nodeKitSetting = x_doc.SelectSingleNode(frmMain.NODE_KIT_ENABLE)
        End If
        ' The state goes both to frmMain, for use while the program runs, and to the XML as 1 or
        ' 0.
        If Me.CheckBoxKitSend.Checked = True Then
            frmMain.g_kitEnable = True
            nodeKitSetting.InnerText = "1"
        Else
            frmMain.g_kitEnable = False
            nodeKitSetting.InnerText = "0"
        End If

        'kit delete userFile
        Dim nodeUserDeleteSetting As XmlNode
        If x_doc.SelectSingleNode(frmMain.NODE_KIT_DELETE_USERFILE) Is Nothing Then
            nodeUserDeleteSetting = xRoot.AppendChild(x_doc.CreateNode(XmlNodeType.Element, frmMain.NODE_KIT_DELETE_USERFILE, ""))
        Else
            nodeUserDeleteSetting = x_doc.SelectSingleNode(frmMain.NODE_KIT_DELETE_USERFILE)
        End If
        ' Same pattern as the send flag: frmMain and the XML always receive the same value.
        If Me.CheckBoxUserfileDelete.Checked = True Then
            frmMain.g_kitDeleteUserfile = True
            nodeUserDeleteSetting.InnerText = "1"
        Else
            frmMain.g_kitDeleteUserfile = False
            nodeUserDeleteSetting.InnerText = "0"
        End If

        'ルートノードを追加...すべてのデータを含める
        x_doc.AppendChild(xRoot)

        '保存
        x_doc.Save(configFile)

    End Sub
End Class
