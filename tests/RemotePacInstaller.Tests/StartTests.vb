''' <summary>
''' Starts the program twice with the licence setting cleared. Declining ends the program's thread
''' with no main window. Agreeing opens the main window and saves the agreement.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub LicenceMustBeAgreedBeforeTheMainWindowOpens()
        ' Cleared first so that the licence window appears at start.
        RemotePacInstaller.My.Settings.AcceptEULA = False
        ' Cancel ends the program.
        Using program As New RunningProgram({RunningProgram.Sample("sample.PAC")})
            RunningProgram.WaitUntil(Function() RunningProgram.Find(Of Form2)() IsNot Nothing)
            Dim eula As Form2 = RunningProgram.Find(Of Form2)()
            ' Continue stays disabled until I Agree is chosen.
            Assert.False(RunningProgram.Read(eula, Function() eula.BT_Continue.Enabled))
            RunningProgram.OnUi(eula, Sub() eula.BT_Cancel.PerformClick())
            RunningProgram.WaitUntil(Function() program.Ended)
            Assert.Null(RunningProgram.Find(Of FormMain)())
        End Using
        ' I Agree, then Next, opens the main window and is not asked again.
        Using program As New RunningProgram({RunningProgram.Sample("sample.PAC")})
            RunningProgram.WaitUntil(Function() RunningProgram.Find(Of Form2)() IsNot Nothing)
            Dim eula As Form2 = RunningProgram.Find(Of Form2)()
            RunningProgram.OnUi(eula, Sub() eula.RB_Agree.Checked = True)
            Assert.True(RunningProgram.Read(eula, Function() eula.BT_Continue.Enabled))
            RunningProgram.OnUi(eula, Sub() eula.BT_Continue.PerformClick())
            RunningProgram.WaitUntil(Function() program.Main IsNot Nothing AndAlso program.Main.PortDetector IsNot Nothing)
            ' Agreeing is kept in the saved settings.
            Assert.True(RemotePacInstaller.My.Settings.AcceptEULA)
            ' The main window shows the system version of the package given at start.
            Assert.Equal("System version: TH15J19M", RunningProgram.Read(program.Main, Function() program.Main.LabelVersion.Text))
        End Using
    End Sub
End Class
