Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program started as its own start does (My.MyApplication.Main) on a thread of its own, with
''' the stand-in scanners of a bus file, and the means to drive its windows as a user would.
''' </summary>
Friend NotInheritable Class RunningProgram
    Implements IDisposable

    Friend Shared ReadOnly Root As String = FindRoot()
    Friend Shared ReadOnly BusFile As String = Path.Combine(Path.GetTempPath(), "RemotePacInstaller.Tests." & Guid.NewGuid().ToString("N") & ".txt")
    Friend Shared ReadOnly DataFolder As String
    Private ReadOnly thread As Thread

    Shared Sub New()
        ' The program's own data and saved settings go to a folder of this run.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), "RemotePacInstaller.Tests." & Guid.NewGuid().ToString("N")))
        DataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RemotePacInstaller")
        Environment.SetEnvironmentVariable("SCANNERS", BusFile)
        File.WriteAllText(BusFile, "")
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(dir, "stubs"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function

    Friend Shared Function Sample(ByVal name As String) As String
        Return Path.Combine(Root, "stubs", name)
    End Function

    ''' <summary>
    ''' Attaches the scanners of these bus lines, after pulling out every other one.
    ''' </summary>
    Friend Shared Sub SetBus(ByVal ParamArray lines() As String)
        File.WriteAllText(BusFile, "")
        Thread.Sleep(1200)
        File.WriteAllLines(BusFile, lines)
        Thread.Sleep(1200)
    End Sub

    Friend Sub New(ByVal args() As String, Optional ByVal culture As String = "en-US")
        thread = New Thread(Sub() RemotePacInstaller.My.MyApplication.Main(args))
        thread.SetApartmentState(ApartmentState.STA)
        thread.CurrentUICulture = New Globalization.CultureInfo(culture)
        thread.Start()
    End Sub

    ''' <summary>
    ''' Starts the program with the sample package, agreeing to the licence when it asks, and waits
    ''' for its main window.
    ''' </summary>
    Friend Shared Function Start(Optional ByVal culture As String = "en-US", Optional ByVal package As String = Nothing) As RunningProgram
        Dim program As New RunningProgram({If(package, Sample("sample.PAC"))}, culture)
        program.AgreeIfAsked()
        WaitUntil(Function() Find(Of FormMain)() IsNot Nothing AndAlso Find(Of FormMain)().PortDetector IsNot Nothing)
        Return program
    End Function

    ''' <summary>
    ''' Waits for the program's first window, and agrees to the licence when that is it.
    ''' </summary>
    Friend Sub AgreeIfAsked()
        WaitUntil(Function() Find(Of Form)(notMain:=True) IsNot Nothing OrElse (Main IsNot Nothing AndAlso Main.PortDetector IsNot Nothing))
        Dim eula As Form2 = Find(Of Form2)()
        If eula IsNot Nothing Then
            OnUi(eula, Sub()
                           eula.RB_Agree.Checked = True
                           eula.BT_Continue.PerformClick()
                       End Sub)
        End If
    End Sub

    Friend ReadOnly Property Main As FormMain
        Get
            Return Find(Of FormMain)()
        End Get
    End Property

    Friend ReadOnly Property Ended As Boolean
        Get
            Return thread.Join(0)
        End Get
    End Property

    Friend Shared Function Find(Of T As Form)(Optional ByVal text As String = Nothing, Optional ByVal notMain As Boolean = False) As T
        Try
            Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) Not f.IsDisposed And f.Visible And (text Is Nothing OrElse f.Text = text) And Not (notMain And TypeOf f Is FormMain))
        Catch ex As InvalidOperationException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs action on the form's own thread.
    ''' </summary>
    Friend Shared Sub OnUi(ByVal f As Form, ByVal action As Action)
        f.Invoke(action)
    End Sub

    Friend Shared Function Read(Of T)(ByVal f As Form, ByVal getter As Func(Of T)) As T
        Return CType(f.Invoke(getter), T)
    End Function

    Friend Shared Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        While Not condition()
            If Date.Now > limit Then Throw New TimeoutException("Waited " & seconds & " s in vain.")
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Clicks a button without waiting for what it opens to close.
    ''' </summary>
    Friend Shared Sub Click(ByVal button As Button)
        button.BeginInvoke(New Action(Sub() button.PerformClick()))
    End Sub

    ''' <summary>
    ''' Chooses a file in the open file dialog as a user would type its path and click Open.
    ''' </summary>
    Friend Shared Sub ChooseFile(ByVal dialog As FileDialog, ByVal fileName As String)
        Dim field = Function(name As String) GetType(FileDialog).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)
        Dim form As Form = CType(field("form"), Form)
        WaitUntil(Function() form.Visible)
        form.BeginInvoke(New Action(Sub()
                                        CType(field("fileNameComboBox"), ComboBox).Text = fileName
                                        CType(field("openSaveButton"), Button).PerformClick()
                                    End Sub))
    End Sub

    ''' <summary>
    ''' The text of the message box with this caption, which is then answered.
    ''' </summary>
    Friend Shared Function AnswerMessageBox(ByVal caption As String, ByVal answer As DialogResult) As String
        WaitUntil(Function() Find(Of Form)(caption) IsNot Nothing)
        Dim box As Form = Find(Of Form)(caption)
        Dim text As String = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
        OnUi(box, Sub() box.DialogResult = answer)
        Return text
    End Function

    ''' <summary>
    ''' The row of the scanner with this serial number, read on the window's thread.
    ''' </summary>
    Friend Function Row(ByVal serial As String) As DeviceListItem
        Return Read(Main, Function() Main.ptrDevList.FirstOrDefault(Function(x) x.Serial = serial))
    End Function

    Friend Sub WaitForStatus(ByVal serial As String, ByVal status As DeviceListItem.statusValue, Optional ByVal seconds As Integer = 60)
        WaitUntil(Function() Row(serial) IsNot Nothing AndAlso Row(serial).status = status, seconds)
    End Sub

    ''' <summary>
    ''' Clicks the button of the scanner's row.
    ''' </summary>
    Friend Sub ClickRowButton(ByVal serial As String)
        Dim grid As DataGridView = Main.DataGridView1
        Main.BeginInvoke(New Action(Sub()
                                        Dim e As New DataGridViewCellEventArgs(Main.ColumnButton.Index, Main.ptrDevList.IndexOf(Main.ptrDevList.First(Function(x) x.Serial = serial)))
                                        GetType(DataGridView).GetMethod("OnCellContentClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, New Object() {e})
                                    End Sub))
    End Sub

    ''' <summary>
    ''' Closes every window the program left open and waits for its start to return.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim main As FormMain = Me.Main
        If main IsNot Nothing Then
            OnUi(main, Sub() main.g_kitRepeatTestEnable = False)
            WaitUntil(Function() Read(main, Function() main.ActivityCount) = 0, 90)
        End If
        If main IsNot Nothing Then
            OnUi(main, Sub()
                           For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot main).ToList()
                               f.Dispose()
                           Next
                           main.Close()
                       End Sub)
        End If
        Assert.True(thread.Join(10000))
    End Sub
End Class
