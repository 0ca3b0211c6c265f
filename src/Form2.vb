''' <summary>
''' Shows the license terms in an embedded browser and records acceptance in the saved settings. On
''' load, the embedded license resource is picked by the language flag, copied to License.htm under
''' LocalAppDataFolderForAssembly, and then opened in the browser. If AcceptEULA is already true,
''' only the close button is shown. Otherwise Continue stays disabled until Agree is checked;
''' Continue saves acceptance and returns OK, while Cancel returns Cancel.
''' </summary>
Public Class Form2
    ''' <summary>
    ''' The caller must set this before the form loads, because the license copy is written into
    ''' this folder.
    ''' </summary>
    Public LocalAppDataFolderForAssembly As String

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If CommonModule.isLangJapanese Then
            Me.Text = "ライセンス条項"
            Me.Label1.Text = "　ライセンス条項をお読みください。以下の条件に同意される場合は［同意する］をクリックしてから［次へ］をクリックしてください。その他の場合は［キャンセル］をクリックしてください。"
            Me.BT_Close.Text = "閉じる"
            Me.RB_Disagree.Text = "同意しない"
            Me.RB_Agree.Text = "同意する"
            Me.BT_Continue.Text = "次へ"
            Me.BT_Cancel.Text = "キャンセル"
        End If
        Label1.Visible = Not My.Settings.AcceptEULA
        RB_Agree.Visible = Not My.Settings.AcceptEULA
        RB_Disagree.Visible = Not My.Settings.AcceptEULA
        BT_Continue.Visible = Not My.Settings.AcceptEULA
        BT_Cancel.Visible = Not My.Settings.AcceptEULA
        BT_Close.Visible = My.Settings.AcceptEULA
        If My.Settings.AcceptEULA = False Then
            BT_Continue.Enabled = False
        End If

        Dim myAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim licFileName As String
        If CommonModule.isLangJapanese Then
            licFileName = "License-ja.htm"
        Else
            licFileName = "License.htm"
        End If
        ' The resource name is the form's namespace joined to the file name, so a form in
        ' namespace N looks up N.License.htm.
        Dim licenseManifestStream As IO.Stream = myAssembly.GetManifestResourceStream(Me.GetType().Namespace & "." & licFileName)
        If licenseManifestStream Is Nothing Then
            'license file embedded resource load error
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Return
        End If

        ' Read information from the stream into a Byte array.

        Dim bytes(CType(licenseManifestStream.Length - 1, Integer)) As Byte
        licenseManifestStream.Read(bytes, 0, licenseManifestStream.Length)
        licenseManifestStream.Close()

        ' FileMode.Create overwrites any earlier copy, and both languages are written under the
        ' same file name.
        Dim fs As New IO.FileStream(Me.LocalAppDataFolderForAssembly & "\License.htm", IO.FileMode.Create,
         IO.FileAccess.Write)
        fs.Write(bytes, 0, bytes.Length)
        fs.Close()
        Dim licenseFilePath As String = Me.LocalAppDataFolderForAssembly & "\License.htm"
        WebBrowser1.Navigate(licenseFilePath)

    End Sub

    Private Sub BT_Close_Click(sender As Object, e As EventArgs) Handles BT_Close.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub BT_Continue_Click(sender As Object, e As EventArgs) Handles BT_Continue.Click
        My.Settings.AcceptEULA = True
        My.Settings.Save()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub RB_Agree_CheckedChanged(sender As Object, e As EventArgs) Handles RB_Agree.CheckedChanged
        If RB_Agree.Checked Then
            BT_Continue.Enabled = True
        Else
            ' Choosing Disagree unchecks Agree, which disables Continue again.
            BT_Continue.Enabled = False
        End If
    End Sub

    Private Sub BT_Cancel_Click(sender As Object, e As EventArgs) Handles BT_Cancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Form2_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        WebBrowser1.Dispose()
    End Sub

End Class
