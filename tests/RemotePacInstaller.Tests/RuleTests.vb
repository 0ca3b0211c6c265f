Imports System.Collections.Concurrent
Imports System.Text

''' <summary>
''' The rules that the jobs rest on: the version gates, the package format, the list's statuses,
''' scanner discovery and the two serial protocols against a stand-in scanner.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' Each family has its own lowest version. TH15J17M and TH21J05M pass, while TH15J17 without
    ''' the trailing M fails, as does TH21J04 just below TH21J05M. TH16J99 fails despite its higher
    ''' numbers because it belongs to neither family.
    ''' </summary>
    <Theory>
    <InlineData("TH15J17M", True)>
    <InlineData("TH15J17", False)>
    <InlineData("TH21J05M", True)>
    <InlineData("TH21J04", False)>
    <InlineData("TH16J99", False)>
    Public Sub RemoteUpdateNeedsTH15J17MOrTH21J05M(ByVal version As String, ByVal supported As Boolean)
        ' CBool turns the gate's result into a Boolean so that Assert.Equal compares it with the
        ' expected flag.
        Assert.Equal(supported, CBool(IsRemotePacSupported(version)))
    End Sub

    ''' <summary>
    ''' Each row sits on a boundary. TH15J13 and TH21J01 pass, while the versions one below them,
    ''' TH15J12 and TH21J00, fail. TH14J20 fails in spite of its higher J number.
    ''' </summary>
    <Theory>
    <InlineData("TH15J13", True)>
    <InlineData("TH15J12", False)>
    <InlineData("TH21J01", True)>
    <InlineData("TH21J00", False)>
    <InlineData("TH14J20", False)>
    Public Sub APackageNeedsTH15J13OrTH21J01(ByVal version As String, ByVal supported As Boolean)
        Assert.Equal(supported, CBool(IsPacSupported(version)))
    End Sub

    <Fact>
    Public Sub APackageWrittenFromItsHeaderAndDirectoryReadsBack()
        ' The bootloader's 600 data bytes are all 7, so its checksum of 600 * 7 = 4200 matches the
        ' bytes appended below. The OS image's 512 zero bytes give a checksum of 0.
        Dim boot As New PAC_DATA_INFO(PAC_DATA_INFO.DataKind.BOOTLOADER, "B0105", 600, 600UI * 7)
        Dim os As New PAC_DATA_INFO(PAC_DATA_INFO.DataKind.OSIMAGE, "TH15J19M", 512, 0)
        ' 600 bytes get 424 bytes of padding and 512 bytes get none, which fits rounding up to a
        ' multiple of 512: 600 rounds to 1024, and 512 is already whole.
        Assert.Equal(424, boot.GetPaddingBytes().Length)
        Assert.Empty(os.GetPaddingBytes())
        ' The OS image starts right after the bootloader's padded data, 600 + 424 = 1024 bytes
        ' into the data part.
        os.offset = 600 + 424
        Dim header As New PAC_HEADER With {.signature = "OPTO.PAC.1", .pac_version = "TH15J19M", .items = 2}
        ' The layout is the header, one directory entry per item in item order, then the
        ' bootloader data, its padding and the OS data.
        Dim bytes As New List(Of Byte)(header.GetBytes())
        bytes.AddRange(boot.GetBytes())
        bytes.AddRange(os.GetBytes())
        bytes.AddRange(Enumerable.Repeat(CByte(7), 600))
        bytes.AddRange(boot.GetPaddingBytes())
        bytes.AddRange(New Byte(511) {})

        Dim pac As New PacData(bytes.ToArray())
        ' Both the parse and the two checksums, 4200 and 0, must hold.
        Assert.True(pac.readable And pac.isCheckSumCollect)
        Assert.Equal("TH15J19M", pac.pacHead.pac_version)
        Assert.Equal("B0105", pac.itemInfoOf(PAC_DATA_INFO.DataKind.BOOTLOADER).version)
        ' The OS offset is zeroed after parsing. itemOf still returns the 512 zero bytes rather
        ' than the bootloader's 7s, so an item's data does not follow a later change to its parsed
        ' offset.
        pac.itemInfoOf(PAC_DATA_INFO.DataKind.OSIMAGE).offset = 0
        Assert.Equal(New Byte(511) {}, pac.itemOf(PAC_DATA_INFO.DataKind.OSIMAGE))
        ' A kind with no directory entry gives Nothing rather than an empty entry.
        Assert.Null(pac.itemInfoOf(PAC_DATA_INFO.DataKind.SCANNERFW))
    End Sub

    ''' <summary>
    ''' Each length is shorter than the sample package, so the constructor must report it unreadable
    ''' rather than throw.
    ''' </summary>
    <Theory>
    <InlineData(20)>
    <InlineData(100)>
    <InlineData(1000)>
    Public Sub APackageCutShortIsNotReadable(ByVal length As Integer)
        Dim bytes() As Byte = File.ReadAllBytes(RunningProgram.Sample("sample.PAC"))
        Assert.False(New PacData(bytes.Take(length).ToArray()).readable)
    End Sub

    <Fact>
    Public Sub AKitNeedsItsOwnSignatureAndAddsUpItsUserFiles()
        Dim bytes() As Byte = File.ReadAllBytes(RunningProgram.Sample("sample.KIT"))
        ' The kit's bytes are refused under the default signature and accepted only when the kit
        ' signature is passed as the second argument.
        Assert.False(New PacData(bytes).readable)
        Dim kit As New PacData(bytes, "JALVINIX.KIT.1")
        Assert.True(kit.readable And kit.isCheckSumCollect)
        ' itemTotalSizeOf adds up the entries of the user-file kind, which in the sample kit come
        ' to 1700 bytes.
        Assert.Equal(1700, kit.itemTotalSizeOf(PAC_DATA_INFO.DataKind.PAC_MASTER_KIND_FILE))
    End Sub

    Private Shared Function Item(ByVal serial As String, ByVal version As String, ByVal location As String) As DeviceListItem
        ' Every row is on COM1 with both flags False, so the tests below vary only serial, version
        ' and location.
        Return New DeviceListItem(serial, version, "COM1", location, False, False)
    End Function

    ''' <summary>
    ''' Runs the test on the program's own thread, where DeviceList finds FormMain.
    ''' </summary>
    Private Shared Sub OnProgramThread(ByVal test As Action)
        Using program As RunningProgram = RunningProgram.Start()
            ' Invoke blocks until the test has run on the window's thread and rethrows its
            ' failures here. Using then closes the program even when an assertion fails.
            RunningProgram.OnUi(program.Main, test)
        End Using
    End Sub

    <Fact>
    Public Sub AReconnectingScannerFinishesItsTransfer()
        OnProgramThread(Sub()
                            Dim list As New DeviceList
                            ' "V" is the version compared against. A serial with another version
                            ' becomes conn_WithSerial_DifferentVer, an empty serial is shown as
                            ' N/A with conn_NoSerial, and @Updating becomes
                            ' conn_WithSerial_Update.
                            list.AddDevice(Item("1", "TH15J17M", "A"), "V")
                            list.AddDevice(Item("", "N/A", "B"), "V")
                            list.AddDevice(Item("3", "@Updating", "C"), "V")
                            Assert.Equal({"1|conn_WithSerial_DifferentVer", "N/A|conn_NoSerial", "3|conn_WithSerial_Update"}, list.Select(Function(x) x.Serial & "|" & x.status.ToString()))
                            ' A scanner that comes back during a transfer keeps its status: the
                            ' row takes the new version X but stays sendingOS.
                            list(0).status = DeviceListItem.statusValue.sendingOS
                            list.AddDevice(Item("1", "X", "A"), "V")
                            Assert.Equal("X|sendingOS", list(0).Version & "|" & list(0).status.ToString())
                            ' After SendingPacSuccess, a return still in @Updating changes
                            ' nothing. Location A is then the only one listed offline.
                            list(0).status = DeviceListItem.statusValue.SendingPacSuccess
                            list.AddDevice(Item("1", "@Updating", "A"), "V")
                            Assert.Equal(DeviceListItem.statusValue.SendingPacSuccess, list(0).status)
                            Assert.Equal({"A"}, list.GetOfflineLocationList())
                            ' Returning with the compared version V turns the three rows into
                            ' verified, verified_oldVer and verifiedKit. The serial-less row at B
                            ' can only be matched by its location, and it ends as verified_oldVer
                            ' because it reports N/A.
                            list.AddDevice(Item("1", "V", "A"), "V")
                            list(1).status = DeviceListItem.statusValue.SendingPacSuccess
                            list.AddDevice(Item("", "N/A", "B"), "V")
                            list(2).status = DeviceListItem.statusValue.SendingKitSuccess
                            list.AddDevice(Item("3", "V", "C"), "V")
                            Assert.Equal({"verified", "verified_oldVer", "verifiedKit"}, list.Select(Function(x) x.status.ToString()))
                        End Sub)
    End Sub

    <Fact>
    Public Sub AVerifiedScannerStaysAsHistoryUntilItComesWithAnotherVersion()
        OnProgramThread(Sub()
                            Dim list As New DeviceList
                            list.AddDevice(Item("1", "V", "A"), "V")
                            list(0).status = DeviceListItem.statusValue.verified
                            ' The same serial and version at another location leave the verified
                            ' row as it was, still at A, and add no row.
                            list.AddDevice(Item("1", "V", "B"), "V")
                            Assert.Equal("A|verified", list.Single().LocationInfo & "|" & list.Single().status.ToString())
                            ' A different version makes the same row start over: it moves to B and
                            ' takes conn_WithSerial_DifferentVer.
                            list.AddDevice(Item("1", "W", "B"), "V")
                            Assert.Equal("B|conn_WithSerial_DifferentVer", list.Single().LocationInfo & "|" & list.Single().status.ToString())
                        End Sub)
    End Sub

    <Fact>
    Public Sub PullingOutRemovesOnlyIdleOrFailedRows()
        OnProgramThread(Sub()
                            Dim list As New DeviceList
                            For Each location As String In {"A", "B", "C", "D"}
                                ' D gets no serial. The rows end as A
                                ' conn_WithSerial_DifferentVer, B verified, C ErrorMessage and D
                                ' ErrorMessage_discardable.
                                list.AddDevice(Item(If(location = "D", "", location), "TH15J17M", location), "V")
                            Next
                            list(1).status = DeviceListItem.statusValue.verified
                            list(2).status = DeviceListItem.statusValue.ErrorMessage
                            list(3).status = DeviceListItem.statusValue.ErrorMessage_discardable
                            For Each location As String In {"A", "B", "C", "D"}
                                ' Pulling out every location removes A and D and keeps B as
                                ' verified. It also keeps C but turns its ErrorMessage into
                                ' ErrorMessage_discardable.
                                list.RemoveDevice("COM1", location)
                            Next
                            Assert.Equal({"B|verified", "C|ErrorMessage_discardable"}, list.Select(Function(x) x.LocationInfo & "|" & x.status.ToString()))
                        End Sub)
    End Sub

    <Fact>
    Public Sub ScannerPortsAreFoundByVendorWithTheirSerialVersionAndFlags()
        ' COM84 appears on two lines, COM82 has no serial, COM83 reports rev 0101 and its own
        ' version, and COM85 carries another vendor's hardware id.
        RunningProgram.SetBus("port=COM81 serial=81001 location=L81",
                              "port=COM82 serial=81002 location=L82 noserial=1",
                              "port=COM83 serial=81003 location=L83 rev=0101 version=TH21J05M",
                              "port=COM84 serial=81004 location=L84",
                              "port=COM84 serial=81005 location=L85",
                              "port=COM85 serial=81006 location=L86 hwid=USB\VID_1234&PID_0001&REV_0100")
        ' Builds one string per port from its name, location, serial, version and both flags.
        Dim show = Function(p As CommonModule.ScannerPort) String.Join("|", p.PortName, p.LocationInfo, p.SerialNumber, p.SystemVersion, p.IsFormatRequired, p.IsDuplicate)
        ' Lines without a version read TH15J17M, and a missing serial reads as empty with version
        ' N/A. Rev 0101 sets IsFormatRequired, and COM85 is left out. Both COM84 entries carry the
        ' later line's location and serial, with IsDuplicate set.
        Assert.Equal({"COM81|L81|81001|TH15J17M|False|False",
                      "COM82|L82||N/A|False|False",
                      "COM83|L83|81003|TH21J05M|True|False",
                      "COM84|L85|81005|TH15J17M|False|True",
                      "COM84|L85|81005|TH15J17M|False|True"}, SearchScannerPorts(False).Select(show))
        ' Passing True drops the serial-less COM82 and keeps the rest, including both COM84
        ' entries.
        Assert.Equal({"COM81", "COM83", "COM84", "COM84"}, SearchScannerPorts(True).Select(Function(p) p.PortName))
        ' A serial that shows only after the first look at the port is no duplicate.
        RunningProgram.SetBus("port=COM87 serial=87001 location=L87 noserial=1")
        ' The search runs on another thread while the bus line gains its serial 100 ms later. The
        ' result must have that serial and IsDuplicate False.
        Dim search As Tasks.Task(Of List(Of CommonModule.ScannerPort)) = Tasks.Task.Run(Function() SearchScannerPorts(True))
        Thread.Sleep(100)
        File.WriteAllLines(RunningProgram.BusFile, {"port=COM87 serial=87001 location=L87"})
        Assert.Equal({"COM87|L87|87001|TH15J17M|False|False"}, search.Result.Select(show))
    End Sub

    Private Shared Function Take(Of T)(ByVal events As BlockingCollection(Of T)) As T
        Dim e As T = Nothing
        ' Waits at most 10 s, so a missing event fails the test with this message instead of
        ' hanging it.
        Assert.True(events.TryTake(e, 10000), "no event came")
        Return e
    End Function

    <Fact>
    Public Sub TheDetectorReportsPortsThatComeAndGoAndScannersBackFromUpdating()
        RunningProgram.SetBus("port=COM86 serial=86001 location=L86",
                              "port=COM88 serial=86002 location=L88 rev=0101",
                              "port=COM89 serial=86003 location=L89 version=@Updating")
        Using program As RunningProgram = RunningProgram.Start()
            Dim events As New BlockingCollection(Of String)
            ' Made on the window's thread, so no event comes before the handlers are there.
            Dim detector As ComportDetector = RunningProgram.Read(program.Main,
                Function()
                    Dim d As New ComportDetector(program.Main)
                    ' Each event is written as +port|IsFormatRequired or -port, so the order and
                    ' flags of all reports can be compared at once.
                    AddHandler d.DetectedEvent, Sub(sender, e) events.Add("+" & e.PortName & "|" & e.IsFormatRequired)
                    AddHandler d.RemovedEvent, Sub(sender, e) events.Add("-" & e.PortName)
                    Return d
                End Function)
            ' The first scan reports all three ports. Only COM88, with rev 0101, needs formatting,
            ' and COM89 in @Updating is reported like any other port.
            Assert.Equal({"+COM86|False", "+COM88|True", "+COM89|False"}, {Take(events), Take(events), Take(events)})
            ' Any other message, here a mouse wheel turned back, is no device change.
            detector.onDeviceChanged(Message.Create(IntPtr.Zero, &H20A, New IntPtr(&HFF880000L), IntPtr.Zero))
            ' Rescanning locations L88 and L89 reports COM88 removed and back again, now with
            ' IsFormatRequired False. L89 brings no event.
            detector.ComportDetector_UpdataThread(New List(Of String) From {"L88", "L89"})
            Assert.Equal({"-COM88", "+COM88|False"}, {Take(events), Take(events)})
            ' Drops COM86's line. The 1200 ms wait matches the one SetBus gives the bus to take a
            ' change.
            File.WriteAllLines(RunningProgram.BusFile, File.ReadAllLines(RunningProgram.BusFile).Skip(1))
            Thread.Sleep(1200)
            ' With Nothing in place of a location list, the rescan reports only the missing COM86.
            detector.ComportDetector_UpdataThread(Nothing)
            Assert.Equal("-COM86", Take(events))
            Assert.Empty(events)
            ' The detector of a window that is gone reads the list again without a fault.
            Dim gone As Form = RunningProgram.Read(program.Main, Function() New Form())
            ' The detector is built on the window's thread for a form that is then disposed. The
            ' rescan below passes if it returns without throwing.
            Dim goneDetector As ComportDetector = RunningProgram.Read(program.Main, Function() New ComportDetector(gone))
            RunningProgram.OnUi(program.Main, Sub() gone.Dispose())
            goneDetector.ComportDetector_UpdataThread(New List(Of String) From {"L88"})
        End Using
    End Sub

    ''' <summary>
    ''' Connects to the scanner's loader, as Appload does first.
    ''' </summary>
    Private Shared Function ConnectLoader(ByVal portName As String, ByVal events As BlockingCollection(Of ComportAppload.ProgressEventArgs), ByVal errors As BlockingCollection(Of String)) As ComportAppload
        Dim port As New ComportAppload(portName)
        ' The handlers are attached before Open, so the Connected event cannot be missed.
        AddHandler port._ProgressEvent, Sub(e) events.Add(e)
        AddHandler port._ErrorEvent, Sub(e) errors.Add(e.Message)
        port.Open()
        port.ConnectAppload()
        ' The first progress event after ConnectAppload must be Connected. Every later Take then
        ' reads the events that follow it.
        Assert.Equal(ComportAppload.progressEventType.Connected, Take(events).EventType)
        Return port
    End Function

    <Fact>
    Public Sub TheLoaderAnswersTheVersionPastItsBootLineAndTakesRecordsWithEscapedData()
        ' The scanner has no serial and reports OS TH15J12 and boot B0100. The version event must
        ' carry the OS version, not the boot one.
        RunningProgram.SetBus("port=COM71 serial=71001 location=L71 noserial=1 os=TH15J12 boot=B0100")
        Dim events As New BlockingCollection(Of ComportAppload.ProgressEventArgs)
        Dim errors As New BlockingCollection(Of String)
        Dim port As ComportAppload = ConnectLoader("COM71", events, errors)
        port.SendVersionCommand()
        Dim version As ComportAppload.ProgressEventArgs = Take(events)
        Assert.Equal(ComportAppload.progressEventType.OsVersion & "|TH15J12", version.EventType & "|" & version.Message)
        ' An image record whose data holds DLE, STX and ETX: the scanner takes it only when its DLE
        ' bytes are doubled and its XOR byte is right.
        port.Send(New Byte() {&HFF, &HE0, 0, 0, &H10, &H2, &H10, &H3, &H41}, False)
        Dim sent As ComportAppload.ProgressEventArgs = Take(events)
        ' Zero remaining records after this single record means the scanner took it.
        Assert.Equal(ComportAppload.progressEventType.SendProgress & "|0", sent.EventType & "|" & sent.RemainingRecodrs)
        Assert.Empty(errors)
        port.Close()
    End Sub

    <Fact>
    Public Sub RemotePacFramesGoBothWaysInSequenceUntilTheScannerAsksToDisconnect()
        RunningProgram.SetBus("port=COM72 serial=72001 location=L72 os=TH15J19M")
        ' The loader's restart command brings the scanner back in remote PAC mode.
        Dim events As New BlockingCollection(Of ComportAppload.ProgressEventArgs)
        Dim errors As New BlockingCollection(Of String)
        Dim loader As ComportAppload = ConnectLoader("COM72", events, errors)
        ' The first event after the restart command reports 0 remaining records.
        loader.SendOsUpdateCommand()
        Assert.Equal(0, Take(events).RemainingRecodrs)
        ' The loader's port is closed before the scanner comes back. WaitUntil then waits up to 20
        ' s for COM72 to reattach.
        loader.Close()
        Thread.Sleep(500)
        RunningProgram.WaitUntil(Function() ScannerBus.AttachedScanners().Any(Function(s) s.PortName = "COM72"))

        Dim port As New ComportPacInstaller("COM72")
        Dim received As New BlockingCollection(Of ComportPacInstaller.ReceivedEventArgs)
        Dim progress As New BlockingCollection(Of Integer)
        AddHandler port._ReceivedEvent, Sub(e) received.Add(e)
        AddHandler port._ProgressEvent, Sub(e) progress.Add(e.RemainingPackets)
        AddHandler port._ErrorEvent, Sub(e) errors.Add("error")
        port.Open()
        ' This is a 32-byte zero frame. The scanner answers it with one data frame and one
        ' progress event of 0 remaining packets.
        port.Send(New Byte(31) {}, False) ' REQUEST
        Dim notify As ComportPacInstaller.ReceivedEventArgs = Take(received)
        Assert.Equal(0, Take(progress))
        Assert.Equal(ComportPacInstaller.receivedEventType.DataEvent, notify.EventType)
        ' That data frame is 132 bytes long, starts with the Int32 1 and holds the OS version as
        ' zero-padded ASCII in bytes 80 to 91.
        Assert.Equal("1|132|TH15J19M", BitConverter.ToInt32(notify.Message, 0) & "|" & notify.Message.Length & "|" & Encoding.ASCII.GetString(notify.Message, 80, 12).TrimEnd(Chr(0)))
        ' Code 4 answers that there is no package data. The scanner then sends code 3 and asks to
        ' disconnect.
        port.Send(BitConverter.GetBytes(4), False) ' NO_PAC_DATA
        Assert.Equal(3, BitConverter.ToInt32(Take(received).Message, 0)) ' UPDATE_IMAGE_ACK, the scanner's second frame
        Assert.Equal(ComportPacInstaller.receivedEventType.DisconnectReqEvent, Take(received).EventType)
        ' After the acknowledgement the scanner leaves the bus, which WaitUntil checks.
        port.SendDisconnectAck()
        RunningProgram.WaitUntil(Function() Not ScannerBus.AttachedScanners().Any(Function(s) s.PortName = "COM72"))
        Assert.Empty(errors)
        port.Close()
    End Sub

    <Fact>
    Public Sub TheUpdateWindowClosesItsPortWhileTheScannerConnectsWithoutHanging()
        RunningProgram.SetBus("port=COM73 serial=73001 location=L73")
        Using program As RunningProgram = RunningProgram.Start()
            Dim frm As FormPacInstall = RunningProgram.Read(program.Main, Function()
                                                                              Dim f As New FormPacInstall With {.g_FormMain = program.Main}
                                                                              ' Reading Handle creates the window's handle on its
                                                                              ' own thread, which BeginInvoke below needs.
                                                                              Dim handle As IntPtr = f.Handle
                                                                              Return f
                                                                          End Function)
            Dim connected As New BlockingCollection(Of String)
            ' The window is busy while the port opens, then gives up on the scanner (a time-out).
            Dim closing As IAsyncResult = frm.BeginInvoke(New Action(Sub()
                                                                          Dim manager As New ComportManagerPacInstaller(frm, "L73")
                                                                          AddHandler manager.ConnectedEvent, Sub(sender, e) connected.Add(e.PortName)
                                                                          Thread.Sleep(1500)
                                                                          manager.CloseErrorPort()
                                                                      End Sub))
            Assert.True(closing.AsyncWaitHandle.WaitOne(10000), "the window hung")
            ' The connection to COM73 must still be reported.
            Assert.Equal("COM73", Take(connected))
        End Using
    End Sub
End Class
