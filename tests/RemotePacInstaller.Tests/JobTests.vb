''' <summary>
''' One test a job, each from the program's own start with stand-in scanners on the bus.
''' </summary>
Partial Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Scanners given OTHER_VERSION report a version that differs from the package, so their row
    ''' offers Update and shows TH15J17M, as the list test expects.
    ''' </summary>
    Private Const OTHER_VERSION As String = "version=TH15J17M"
    ''' <summary>
    ''' Runs every part of sample.PAC already, so that a verify sends no package.
    ''' </summary>
    Private Const THIS_VERSION As String = "os=TH15J19M boot=B0105 opnstd=OPN0300 wlan=WL0712"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with neither the kit file
    ''' nor the kit settings file in the data folder; File.Delete does nothing when a file is
    ''' absent.
    ''' </summary>
    Public Sub New()
        For Each f As String In {FormMain.KIT_FILE, FormMain.CONFIG_KIT_FILE}
            File.Delete(Path.Combine(RunningProgram.DataFolder, f))
        Next
    End Sub

    ''' <summary>
    ''' Runs after each test and puts back the three settings that some tests change, so a later
    ''' test in any order sees an empty regulatory setting, English not forced and kit repeat off.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RemotePacInstaller.My.Settings("Regulatory") = ""
        RemotePacInstaller.My.Settings("ForceEnglish") = False
        RemotePacInstaller.My.Settings("KitRepeatTest") = False
    End Sub

    ''' <summary>
    ''' Each call gets a fresh temp file name, so packages or scripts written by different cases
    ''' never overwrite one another; the returned path is what the program or the shell is given.
    ''' </summary>
    Private Shared Function WriteFile(ByVal bytes() As Byte) As String
        Dim name As String = Path.GetTempFileName()
        File.WriteAllBytes(name, bytes)
        Return name
    End Function

    ''' <summary>
    ''' Kit sending on, with sample.KIT as the kit, as the kit settings save them.
    ''' </summary>
    Private Shared Sub EnableKit()
        ' The data folder may not exist yet on a fresh run, and File.Copy would fail without it;
        ' the copy overwrites any earlier kit.
        Directory.CreateDirectory(RunningProgram.DataFolder)
        File.Copy(RunningProgram.Sample("sample.KIT"), Path.Combine(RunningProgram.DataFolder, FormMain.KIT_FILE), True)
        ' Kit enabled and user-file deletion off; the settings test reads the same three values
        ' back through g_kitEnable and g_kitDeleteUserfile after a restart.
        File.WriteAllText(Path.Combine(RunningProgram.DataFolder, FormMain.CONFIG_KIT_FILE), "<kit><KitEnable>1</KitEnable><KitDeleteUserfile>0</KitDeleteUserfile></kit>")
    End Sub

    ''' <summary>
    ''' Each case pairs a damaged copy of sample.PAC with the message the error box must show; Clone
    ''' gives every case its own array, so one case's change never leaks into the next.
    ''' </summary>
    Public Shared Iterator Function RefusedPackages() As IEnumerable(Of Object())
        Dim good() As Byte = File.ReadAllBytes(RunningProgram.Sample("sample.PAC"))
        Dim otherSignature() As Byte = good.Clone()
        ' Only the first byte changes, which the program reports as a signature error.
        otherSignature(0) = Asc("X")
        Yield {otherSignature, MSG_SIGNATURE_ERROR(0)}
        Dim unsupportedOs() As Byte = good.Clone()
        ' The index works out to 36 + 32 + 4 + 3 = 75; an unsupported OS version is reported with
        ' the same signature message, not a message of its own.
        unsupportedOs(36 + 32 + 4 + 3) = Asc("4") ' the OS item's version: TH14J19M
        Yield {unsupportedOs, MSG_SIGNATURE_ERROR(0)}
        Dim wrongChecksum() As Byte = good.Clone()
        ' The index is 36 + 128 = 164; raising that byte by one leaves the signature alone, so the
        ' checksum message is the one expected.
        wrongChecksum(36 + 4 * 32) += CByte(1)
        Yield {wrongChecksum, MSG_CHECKSUM_ERROR(0)}
    End Function

    <Theory, MemberData(NameOf(RefusedPackages))>
    Public Sub APackageThatCannotBeUsedIsRefusedAndTheProgramEnds(ByVal package() As Byte, ByVal message As String)
        ' The package path is the program's only command-line argument; after the licence is
        ' accepted the error box must appear, and after OK the program must end by itself.
        Using program As New RunningProgram({WriteFile(package)})
            program.AgreeIfAsked()
            Assert.Equal(message, RunningProgram.AnswerMessageBox(MSG_ERROR_TITLE(0), DialogResult.OK))
            RunningProgram.WaitUntil(Function() program.Ended)
        End Using
    End Sub

    <Fact>
    Public Sub TheLicenceShowsAgainWithCloseOnly()
        Using program As RunningProgram = RunningProgram.Start()
            RunningProgram.Click(program.Main.ButtonLicense)
            RunningProgram.WaitUntil(Function() RunningProgram.Find(Of Form2)() IsNot Nothing)
            Dim eula As Form2 = RunningProgram.Find(Of Form2)()
            ' Opened from the main form, the licence may show only Close: both Continue and the
            ' Agree choice must be hidden.
            Assert.True(RunningProgram.Read(eula, Function() eula.BT_Close.Visible And Not eula.BT_Continue.Visible And Not eula.RB_Agree.Visible))
            RunningProgram.Click(eula.BT_Close)
            ' Waiting until Form2 is gone checks that Close really closes it.
            RunningProgram.WaitUntil(Function() RunningProgram.Find(Of Form2)() Is Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub TheListShowsEachAttachedScannerAndDropsOneThatIsPulledOut()
        ' Seven bus lines but five rows expected: the two COM15 lines become one duplicate row,
        ' and the COM16 line with its hwid gets no row.
        RunningProgram.SetBus("port=COM11 serial=11001 location=L11 " & OTHER_VERSION,
                              "port=COM12 serial=11002 location=L12 " & THIS_VERSION,
                              "port=COM13 serial=11003 location=L13 noserial=1",
                              "port=COM14 serial=11004 location=L14 rev=0101",
                              "port=COM15 serial=11005 location=L15",
                              "port=COM15 serial=11006 location=L16",
                              "port=COM16 serial=11007 location=L17 hwid=USB\VID_1234&PID_0001&REV_0100")
        Using program As RunningProgram = RunningProgram.Start()
            ' Scanners are found in the background, so the test polls for the row count instead of
            ' reading it once.
            RunningProgram.WaitUntil(Function() RunningProgram.Read(program.Main, Function() program.Main.ptrDevList.Count) = 5)
            Dim rows As List(Of DeviceListItem) = RunningProgram.Read(program.Main, Function() program.Main.ptrDevList.ToList())
            ' Joining four fields lets each row be checked with one assert.
            Dim show = Function(x As DeviceListItem) x.Version & "|" & x.StatusMsg & "|" & x.ButtonText & "|" & x.IsFormatRequired
            Assert.Equal("TH15J17M|" & MSG_DIFFERENT_VERSION(0) & "|Update|False", show(rows.Single(Function(x) x.Serial = "11001")))
            Assert.Equal("TH15J19M|" & MSG_SAME_VERSION(0) & "|Verify|False", show(rows.Single(Function(x) x.Serial = "11002")))
            ' A scanner without a serial is listed under serial N/A, with version N/A and the
            ' old-version message.
            Assert.Equal("N/A|" & MSG_OLD_VERSION(0) & "|Update|False", show(rows.Single(Function(x) x.Serial = "N/A")))
            ' rev=0101 differs from the 11001 scanner only in needing a format.
            Assert.Equal("TH15J17M|" & MSG_DIFFERENT_VERSION(0) & "|Update|True", show(rows.Single(Function(x) x.Serial = "11004")))
            ' The duplicate row carries its port in brackets before the message and has no button
            ' text.
            Assert.Equal("TH15J17M|(COM15)" & MSG_DUPLICATE(0) & "||False", show(rows.Single(Function(x) x.PortName = "COM15")))

            ' Dropping the first bus line unplugs the COM11 scanner; its row must go while the
            ' other four stay.
            File.WriteAllLines(RunningProgram.BusFile, File.ReadAllLines(RunningProgram.BusFile).Skip(1))
            RunningProgram.WaitUntil(Function() program.Row("11001") Is Nothing)
            Assert.Equal(4, RunningProgram.Read(program.Main, Function() program.Main.ptrDevList.Count))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateBringsScannersToThisUpdateAfterAFormatWarning()
        ' The scanner without a serial is clicked by its N/A row but waited for as 21002, so after
        ' the update its row must show the real serial.
        RunningProgram.SetBus("port=COM21 serial=21001 location=L21 " & OTHER_VERSION,
                              "port=COM22 serial=21002 location=L22 noserial=1 os=TH15J12 boot=B0100",
                              "port=COM23 serial=21003 location=L23 rev=0101")
        Using program As RunningProgram = RunningProgram.Start()
            RunningProgram.WaitUntil(Function() RunningProgram.Read(program.Main, Function() program.Main.ptrDevList.Count) = 3)
            ' The rev=0101 scanner asks for a format first; answering No must leave it untouched,
            ' which the last assert checks by its unchanged message.
            program.ClickRowButton("21003")
            Assert.Equal(MSG_FORMAT_WARNING(0), RunningProgram.AnswerMessageBox(MSG_WARNING_TITLE(0), DialogResult.No))
            program.ClickRowButton("21001")
            program.ClickRowButton("N/A")
            program.WaitForStatus("21001", DeviceListItem.statusValue.verified)
            program.WaitForStatus("21002", DeviceListItem.statusValue.verified)
            Assert.Equal("TH15J19M", program.Row("21001").Version)
            Assert.Equal(MSG_DIFFERENT_VERSION(0), program.Row("21003").StatusMsg)
        End Using
    End Sub
End Class

Partial Public Class JobTests
    <Theory>
    <InlineData("", "0", False)>
    <InlineData("FCC", "0", True)>
    <InlineData("FCC", "1", False)>
    Public Sub VerifySendsOnlyWhatDiffersAndTheRegulatorySettingOverridesThePackage(ByVal setting As String, ByVal scannerRegulatory As String, ByVal packageSent As Boolean)
        ' The cases trace as follows: no setting and scanner regulatory 0 sends nothing, FCC with
        ' scanner 0 sends a package, and FCC with scanner 1 sends nothing, since the scanner
        ' already runs every part of the package.
        RemotePacInstaller.My.Settings("Regulatory") = setting
        RunningProgram.SetBus("port=COM31 serial=31001 location=L31 regulatory=" & scannerRegulatory & " " & THIS_VERSION)
        Using program As RunningProgram = RunningProgram.Start()
            RunningProgram.WaitUntil(Function() program.Row("31001") IsNot Nothing)
            Assert.Equal(MSG_VERIFY_BUTTON(0), program.Row("31001").ButtonText)
            program.ClickRowButton("31001")
            Dim sawUpdating As Boolean = False
            ' Polls for up to 60 seconds; sawUpdating keeps any poll that saw the version shown as
            ' @Updating, the sign that a package went out before the row reached verified.
            RunningProgram.WaitUntil(Function()
                                         Dim row As DeviceListItem = program.Row("31001")
                                         sawUpdating = sawUpdating Or row.Version = "@Updating"
                                         Return row.status = DeviceListItem.statusValue.verified
                                     End Function, 60)
            Assert.Equal(packageSent, sawUpdating)
        End Using
    End Sub

    <Fact>
    Public Sub KitSettingsCheckTheChosenKitAndAreReadAgainAtTheNextStart()
        ' The index here is 36 + 96 = 132, not the package's 164, and bumping it must again give
        ' the checksum message.
        Dim wrongChecksum() As Byte = File.ReadAllBytes(RunningProgram.Sample("sample.KIT"))
        wrongChecksum(36 + 3 * 32) += CByte(1)
        Using program As RunningProgram = RunningProgram.Start()
            RunningProgram.Click(program.Main.ButtonKit)
            RunningProgram.WaitUntil(Function() RunningProgram.Find(Of FormKitSet)() IsNot Nothing)
            Dim kitSet As FormKitSet = RunningProgram.Find(Of FormKitSet)()
            ' A package chosen as kit fails the signature check and a damaged kit fails the
            ' checksum; after both, the kit-send box must still be hidden, since no kit was taken.
            For Each refused As String() In {New String() {RunningProgram.Sample("sample.PAC"), MSG_SIGNATURE_ERROR(0)},
                                             New String() {WriteFile(wrongChecksum), MSG_CHECKSUM_ERROR(0)}}
                RunningProgram.Click(kitSet.ButtonSelectKit)
                RunningProgram.ChooseFile(kitSet.OpenFileDialog1, refused(0))
                Assert.Equal(refused(1), RunningProgram.AnswerMessageBox(MSG_ERROR_TITLE(0), DialogResult.OK))
            Next
            Assert.False(RunningProgram.Read(kitSet, Function() kitSet.CheckBoxKitSend.Visible))
            RunningProgram.Click(kitSet.ButtonSelectKit)
            RunningProgram.ChooseFile(kitSet.OpenFileDialog1, RunningProgram.Sample("sample.KIT"))
            ' The label is filled only once the kit file has been read, so the test waits for its
            ' text.
            RunningProgram.WaitUntil(Function() RunningProgram.Read(kitSet, Function() kitSet.LabelKitIdString.Text) = "SAMPLE 2026/12/1 10:20:30")
            ' OnUi makes the change on the form's own thread, as a user's click would.
            RunningProgram.OnUi(kitSet, Sub() kitSet.CheckBoxUserfileDelete.Checked = True)
            RunningProgram.Click(kitSet.ButtonOk)
            RunningProgram.WaitUntil(Function() RunningProgram.Find(Of FormKitSet)() Is Nothing)
        End Using
        ' A second start must read back what OK saved: the kit id, kit enabled and user-file
        ' deletion now on.
        Using program As RunningProgram = RunningProgram.Start()
            Dim main As FormMain = program.Main
            Assert.Equal("SAMPLE 2026/12/1 10:20:30|True|True", RunningProgram.Read(main, Function() main.g_kitId & "|" & main.g_kitEnable & "|" & main.g_kitDeleteUserfile))
        End Using
    End Sub

    <Fact>
    Public Sub TheKitSettingsLinkHandsTheManualToTheBrowser()
        Dim opened As String = Path.GetTempFileName()
        ' BROWSER becomes an sh command whose script writes its arguments into the temp file; %s
        ' stands for the address, so the test sees what was handed over without opening a browser.
        Environment.SetEnvironmentVariable("BROWSER", "sh " & WriteFile(Text.Encoding.ASCII.GetBytes("echo ""$@"" > " & opened & vbLf)) & " %s")
        Using program As RunningProgram = RunningProgram.Start()
            RunningProgram.Click(program.Main.ButtonKit)
            RunningProgram.WaitUntil(Function() RunningProgram.Find(Of FormKitSet)() IsNot Nothing)
            Dim kitSet As FormKitSet = RunningProgram.Find(Of FormKitSet)()
            Dim link As LinkLabel = kitSet.LinkLabelMakeKit
            ' OnLinkClicked is not public, so it is invoked through reflection on the form's
            ' thread by BeginInvoke, raising LinkClicked as a click on the first link would.
            kitSet.BeginInvoke(New Action(Sub() GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})))
            RunningProgram.WaitUntil(Function() File.ReadAllText(opened).Contains("https://www.kit-manual.example/man/ja/sysm_KitMake.html"))
            ' After the hand-over the form stays open and the link is marked visited.
            Assert.True(RunningProgram.Read(kitSet, Function() kitSet.Visible And link.LinkVisited))
            RunningProgram.Click(kitSet.ButtonCnacel)
            RunningProgram.WaitUntil(Function() RunningProgram.Find(Of FormKitSet)() Is Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub TheKitGoesByTheKitButtonAndByItselfAfterAnUpdate()
        ' The kit settings are written before Start because the program reads them at startup.
        EnableKit()
        RunningProgram.SetBus("port=COM41 serial=41001 location=L41 " & OTHER_VERSION,
                              "port=COM42 serial=41002 location=L42 " & THIS_VERSION)
        Using program As RunningProgram = RunningProgram.Start()
            RunningProgram.WaitUntil(Function() program.Row("41001") IsNot Nothing And program.Row("41002") IsNot Nothing)
            ' With the kit enabled, a scanner already at this version gets the kit button instead
            ' of Verify.
            Assert.Equal(MSG_KIT_BUTTON(0), program.Row("41002").ButtonText)
            program.ClickRowButton("41001")
            program.ClickRowButton("41002")
            program.WaitForStatus("41002", DeviceListItem.statusValue.verifiedKit)
            ' 41001 must first be updated and then receive the kit, so it gets the longer wait.
            program.WaitForStatus("41001", DeviceListItem.statusValue.verifiedKit, 120)
        End Using
    End Sub

    <Fact>
    Public Sub TheKitRepeatTestSendsTheKitAgainOnceItIsApplied()
        RemotePacInstaller.My.Settings("KitRepeatTest") = True
        EnableKit()
        RunningProgram.SetBus("port=COM43 serial=43001 location=L43 " & THIS_VERSION)
        Using program As RunningProgram = RunningProgram.Start()
            RunningProgram.WaitUntil(Function() program.Row("43001") IsNot Nothing)
            program.ClickRowButton("43001")
            ' The second send's reply carries the kit that the first one left on the scanner.
            RunningProgram.WaitUntil(Function()
                                         Dim kit As KitInfo = program.Row("43001").Kit
                                         ' The kit's serial stays Nothing until a reply has been
                                         ' read; AndAlso keeps the decode from running on Nothing.
                                         Return kit.serialNo IsNot Nothing AndAlso Text.Encoding.ASCII.GetString(kit.serialNo).StartsWith("SAMPLE01")
                                     End Function, 90)
        End Using
    End Sub

    <Theory>
    <InlineData(False, 1)>
    <InlineData(True, 0)>
    Public Sub JapaneseTextsShowUnderAJapaneseCultureUnlessEnglishIsForced(ByVal forceEnglish As Boolean, ByVal lang As Integer)
        ' Index 1 picks the Japanese texts and 0 the English ones, as the two-element array below
        ' shows.
        RemotePacInstaller.My.Settings("ForceEnglish") = forceEnglish
        RunningProgram.SetBus("port=COM51 serial=51001 location=L51 " & OTHER_VERSION)
        ' Start("ja-JP") runs the program under a Japanese culture, so only ForceEnglish decides
        ' the language.
        Using program As RunningProgram = RunningProgram.Start("ja-JP")
            RunningProgram.WaitUntil(Function() program.Row("51001") IsNot Nothing)
            Dim main As FormMain = program.Main
            ' The version label shows the OS version of the package the program carries.
            Assert.Equal(MSG_SYSTEM_VERSION(lang) & ": TH15J19M", RunningProgram.Read(main, Function() main.LabelVersion.Text))
            Assert.Equal({"Kit settings", "キット設定"}(lang), RunningProgram.Read(main, Function() main.ButtonKit.Text))
            Assert.Equal(MSG_DIFFERENT_VERSION(lang) & "|" & MSG_UPDATE_BUTTON(lang), program.Row("51001").StatusMsg & "|" & program.Row("51001").ButtonText)
        End Using
    End Sub

    <Fact>
    Public Sub ADebugBuildLogsTheListInAWindowTheUserCannotClose()
        RunningProgram.SetBus("port=COM52 serial=52001 location=L52")
        Using program As RunningProgram = RunningProgram.Start()
            ' The log window opens by itself; the test then waits until the new scanner's
            ' AddDevice entry is logged.
            RunningProgram.WaitUntil(Function() RunningProgram.Find(Of Formlog)() IsNot Nothing)
            Dim log As Formlog = RunningProgram.Find(Of Formlog)()
            RunningProgram.WaitUntil(Function() RunningProgram.Read(log, Function() log.TextBox1.Text).Contains("AddDevice([52001]"))
            ' Close is called on the window's thread, yet the window must still be visible
            ' afterwards.
            RunningProgram.OnUi(log, Sub() log.Close())
            Assert.True(RunningProgram.Read(log, Function() log.Visible))
        End Using
    End Sub

    <Fact>
    Public Sub AScannerPulledOutDuringAnUpdateEndsInAnError()
        RunningProgram.SetBus("port=COM61 serial=61001 location=L61 " & OTHER_VERSION)
        Using program As RunningProgram = RunningProgram.Start()
            RunningProgram.WaitUntil(Function() program.Row("61001") IsNot Nothing)
            program.ClickRowButton("61001")
            ' Waiting for the status to leave the different-version state makes sure the update
            ' has begun before the scanner disappears.
            RunningProgram.WaitUntil(Function() program.Row("61001").status <> DeviceListItem.statusValue.conn_WithSerial_DifferentVer)
            ' Emptying the bus file pulls the scanner out mid-update; either error status counts,
            ' within 90 seconds.
            File.WriteAllText(RunningProgram.BusFile, "")
            RunningProgram.WaitUntil(Function() program.Row("61001").status = DeviceListItem.statusValue.ErrorMessage Or
                                                 program.Row("61001").status = DeviceListItem.statusValue.ErrorMessage_discardable, 90)
        End Using
    End Sub
End Class
