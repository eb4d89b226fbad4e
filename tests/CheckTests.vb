''' <summary>The start, the checks before the install, and closing.</summary>
Public Class CheckTests

    ''' <summary>
    ''' Step numbers as stored in cmdStart.Tag. The pending-restart test puts InstallDatabaseMap
    ''' there so that a click runs the database-map step.
    ''' </summary>
    Private Const InstallInstance As Integer = 1, InstallDatabaseMap As Integer = 6
    ''' <summary>
    ''' Key under HKEY_LOCAL_MACHINE where the locale tests expect the program to be registered for
    ''' the next start.
    ''' </summary>
    Private Const RunOnce As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce"

    Public Sub New()
        ' xUnit builds a new instance of this class for each test, so every test begins from the
        ' state Host.Reset leaves.
        Host.Reset()
    End Sub

    <Fact>
    Public Sub Start_ListsEachCheckWithItsIcon_AndOffersTheNextStep()
        ' The instance must be up before the form starts its checks, or the line saying the server
        ' instance is present would not appear.
        Host.StartInstance()
        Using f As New frmMain
            f.Show()
            Dim tEnd As Date = Date.Now.AddSeconds(60)
            ' Pumps the message loop on the test thread so the form's queued work can run. It
            ' stops as soon as the list shows any item, or after 60 seconds.
            Do While f.lstEvents.Items.Count = 0 AndAlso Date.Now < tEnd
                Application.DoEvents()
            Loop
            ' Each entry is the item's ImageIndex, a space and its text. Here 1 marks a passed
            ' check, 4 a running "Bitte warten" line and 3 the missing home database.
            Assert.Equal({"1 Windows 10/11 ist vorhanden.",
                          "1 64-Bit Betriebssystem vorhanden.",
                          "1 Microsoft .net Framework 3.5 ist vorhanden.",
                          "1 Microsoft .net Framework 4.8 ist vorhanden.",
                          "4 Prüfe auf MultiBaseCS Programminstallation... Bitte warten...",
                          "1 MultiBaseCS Installation ist vorhanden.",
                          "4 Prüfe auf Windows PowerShell-Installation... Bitte warten...",
                          "1 Windows PowerShell-Installation ist vorhanden.",
                          "4 Prüfe Registry-Einstellungen... Bitte warten...",
                          "1 Registry-Einstellungen OK.",
                          "4 Ihre Systemkonfiguration wird geprüft... Bitte warten...",
                          "1 Die MultiBaseCS Serverinstanz ist vorhanden.",
                          "3 Die MultiBaseCS Home-Datenbank ist bisher nicht eingerichtet."},
                         f.lstEvents.Items.Cast(Of ListViewItem).Select(Function(i) i.ImageIndex & " " & i.Text))
            ' Only the home database is missing, so the button offers that step rather than
            ' closing.
            Assert.Equal("MultiBaseCS Home-Datenbank einrichten", f.cmdStart.Text)
            Assert.True(f.cmdStart.Enabled)
        End Using
    End Sub

    <Theory>
    <InlineData("No", False)>
    <InlineData("Yes", True)>
    Public Sub Checks_WithoutTheMainProgram_TheAnswerDecidesWhetherToGoOn(sAnswer As String, bGoesOn As Boolean)
        Host.StartInstance()
        ' Removing the App Paths entry makes the main-program check fail, which leads to the one
        ' recommendation prompt that sAnswer answers.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MultiBaseCSHome")
        Using p As New Prompts(sAnswer), f As New frmMain
            Host.Run(f, "CheckWork")
            Assert.StartsWith("Es wird empfohlen, zunächst eine der MultiBaseCS Programm-Editionen", p.Texts.Single())
            Assert.Contains("MultiBaseCS Installation ist nicht vorhanden.", Host.Lines(f))
            ' With "No" the checks stop before the PowerShell check. With "Yes" they go on past it
            ' and reach the setup step.
            Assert.Equal(bGoesOn, Host.Lines(f).Contains("Windows PowerShell-Installation ist vorhanden."))
            Assert.Equal(If(bGoesOn, "MultiBaseCS Home-Datenbank einrichten", "Schließen"), f.cmdStart.Text)
        End Using
    End Sub

    <Theory>
    <InlineData("SOFTWARE\Wow6432Node\Microsoft\Windows NT\CurrentVersion", "CurrentMajorVersionNumber", 6, "Windows 10/11 ist nicht vorhanden.", "Windows 10/11 ist nicht vorhanden.")>
    <InlineData("SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.5", "Install", Nothing, "Microsoft .net Framework 3.5 ist nicht vorhanden.", "Microsoft .net Framework 4.8 ist vorhanden.")>
    <InlineData("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Release", 528039, "Microsoft .net Framework 4.8 ist nicht vorhanden.", "Microsoft .net Framework 4.8 ist nicht vorhanden.")>
    <InlineData("SOFTWARE\Microsoft\PowerShell\1", "Install", 0, "Windows PowerShell-Installation ist nicht vorhanden.", "Windows PowerShell-Installation ist nicht vorhanden.")>
    Public Sub Checks_AMissingOrTooOldPrerequisite_StopsWithItsLine(sKey As String, sName As String, value As Object, sLine As String, sLast As String)
        ' The original value is kept so that the Finally block can restore it whatever the checks
        ' do.
        Dim old As Object = Registry.LocalMachine.OpenSubKey(sKey).GetValue(sName)
        Try
            ' A Nothing in the data row deletes the value; any other value overwrites it.
            If value Is Nothing Then Registry.LocalMachine.OpenSubKey(sKey, True).DeleteValue(sName) Else Registry.LocalMachine.OpenSubKey(sKey, True).SetValue(sName, value)
            Using p As New Prompts, f As New frmMain
                Host.Run(f, "CheckWork")
                Assert.Contains(sLine, Host.Lines(f))
                ' In most rows the failing line is the last one. In the .NET 3.5 row the last line
                ' is the 4.8 result, so the checks run one check past the missing 3.5 before they
                ' stop.
                Assert.Equal(sLast, Host.Lines(f).Last())
                Assert.Equal("Schließen", f.cmdStart.Text)
            End Using
        Finally
            Registry.LocalMachine.OpenSubKey(sKey, True).SetValue(sName, old)
        End Try
    End Sub

    <Fact>
    Public Sub Locale_IsSetAndTheProgramRegisteredForTheNextStart_AndSetupWaitsForTheRestart()
        Host.StartInstance()
        ' An English locale (00000409) forces the registry step to change it. The test then
        ' expects 00000407.
        Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "Locale", "00000409")
        Using p As New Prompts("No", "OK"), f As New frmMain
            Host.Run(f, "CheckWork")
            Assert.Equal("00000407", Registry.GetValue("HKEY_CURRENT_USER\Control Panel\International", "Locale", Nothing))
            ' The value name under RunOnce holds this executable's path, so Windows starts it once
            ' after the restart.
            Assert.Equal(Application.ExecutablePath, Registry.LocalMachine.OpenSubKey(RunOnce).GetValue("MultiBaseCS Datenbanksetup"))
            Assert.StartsWith("Zum Fortsetzen der Datenbankinstallation ist ein Neustart erforderlich.", p.Texts.Single())
            ' Takes the two lines right after "Prüfe Registry...": the change and the restart
            ' notice.
            Assert.Equal({"Registry-Einstellungen wurden angepasst.", "Es ist ein Neustart erforderlich."}, Host.Lines(f).SkipWhile(Function(s) Not s.StartsWith("Prüfe Registry")).Skip(1).Take(2))
            Assert.Equal("Es ist ein Neustart erforderlich.", Host.Lines(f).Last())
            Assert.Equal("Schließen", f.cmdStart.Text)

            ' The second queued answer is used here. Starting the instance step before the restart
            ' brings up its own restart prompt.
            Host.Run(f, "InstallInstance")
            Assert.StartsWith("Zum Fortsetzen der Installation ist ein Neustart erforderlich.", p.Texts.Last())
        End Using
    End Sub

    <Fact>
    Public Sub Locale_AnEntryForThisProgramUnderAnotherName_IsNotAddedAgain()
        ' An entry with this program's path under a different value name must count as already
        ' registered, so CheckAndReplaceRegKey adds no second one.
        Registry.SetValue("HKEY_LOCAL_MACHINE\" & RunOnce, "Other", Application.ExecutablePath)
        Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "Locale", "00000409")
        Using p As New Prompts("No"), f As New frmMain
            Host.Run(f, "CheckAndReplaceRegKey")
            Assert.Equal({"Other"}, Registry.LocalMachine.OpenSubKey(RunOnce).GetValueNames())
        End Using
    End Sub

    <Fact>
    Public Sub PendingRestart_StopsTheChecks_AndAConfirmedClickRunsTheStepAnyway()
        Host.StartInstance()
        ' An UpdateExeVolatile value of 1 marks a pending restart.
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Updates", "UpdateExeVolatile", 1)
        Using p As New Prompts("Yes"), f As New frmMain
            Host.Run(f, "CheckWork")
            Assert.Equal("Es ist ein Neustart erforderlich.", Host.Lines(f).Last())
            Assert.Equal("Schließen", f.cmdStart.Text)

            ' A step that stopped for the restart leaves the next one in Tag.
            f.cmdStart.Tag = InstallDatabaseMap
            ' The count before the click lets Skip keep only the lines the click adds.
            Dim iBefore As Integer = f.lstEvents.Items.Count
            ' The click is invoked with its real sender. The "Yes" answer confirms the restart
            ' warning, and the map step runs anyway.
            Host.Run(f, "cmdStart_Click", f.cmdStart, EventArgs.Empty)
            Assert.StartsWith("Es ist ein Neustart Ihres Betriebssystems notwendig.", p.Texts.Single())
            Assert.Equal({"Die MultiBaseCS Kartendatenbank wird eingerichtet... Bitte warten...",
                          "Die MultiBaseCS Kartendatenbank ist eingerichtet.",
                          "Sie können nun MultiBaseCS starten."}, Host.Lines(f).Skip(iBefore))
            Assert.Equal("Schließen", f.cmdStart.Text)
        End Using
    End Sub

    <Theory>
    <InlineData(1, True)>
    <InlineData("Neustart", False)>
    Public Sub RestartPending_IsAValueAboveZero(value As Object, bPending As Boolean)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Updates", "UpdateExeVolatile", value)
        Using f As New frmMain
            Assert.Equal(bPending, f.RestartPending)
        End Using
    End Sub

    <Theory>
    <InlineData("No", "Das Setup wurde abgebrochen.")>
    <InlineData("Yes", "Es ist ein Neustart erforderlich.")>
    Public Sub SectorSize_Above4096_OffersTheRegistryFixAndARestart(sAnswer As String, sLast As String)
        ' A fresh folder named by a Guid keeps this run's block-size files apart from any other
        ' run's.
        Dim sQueue As String = IO.Path.Combine(IO.Path.GetTempPath(), "queue-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sQueue)
        IO.File.WriteAllText(IO.Path.Combine(sQueue, "logical_block_size"), "512")
        IO.File.WriteAllText(IO.Path.Combine(sQueue, "physical_block_size"), "8192")
        ' FSUTIL_QUEUE points the sector-size lookup at this folder. With logical 512 and physical
        ' 8192, GetSectorSize must return the physical 8192.
        Environment.SetEnvironmentVariable("FSUTIL_QUEUE", sQueue)
        Dim sLog As String = IO.Path.Combine(sQueue, "shutdown.log")
        ' SHUTDOWN_LOG is where the restart command gets written. If the file is absent, no
        ' restart was issued.
        Environment.SetEnvironmentVariable("SHUTDOWN_LOG", sLog)
        ' sAnswer answers the offer of the registry fix, and "Yes" answers the next prompt if one
        ' comes.
        Using p As New Prompts(sAnswer, "Yes"), f As New frmMain
            Assert.Equal(8192, f.GetSectorSize("C:\"))
            Host.Run(f, "CheckWork")
            Assert.Contains("Die Sektorengröße der Festplatte C: ist größer als 4.096 Bytes.", Host.Lines(f))
            Assert.Equal(sLast, Host.Lines(f).Last())
            Dim sizes As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\stornvme\Parameters\Device", "ForcedPhysicalSectorSizeInBytes", Nothing)
            If sAnswer = "Yes" Then
                ' With "Yes", the fix is expected as a two-string multi-string value, and the
                ' forced restart as the exact shutdown command line.
                Assert.Equal(New String() {"*", "4095"}, CType(sizes, String()))
                Assert.Equal("shutdown /r /f /t 0", IO.File.ReadAllText(sLog).Trim())
            Else
                ' With "No", nothing is written to the registry, no restart runs, and the last
                ' line reports that setup was cancelled.
                Assert.Null(sizes)
                Assert.False(IO.File.Exists(sLog))
            End If
        End Using
    End Sub

    <Fact>
    Public Sub Close_HidesTheFormAndEndsTheProgram()
        ' Without .NET 3.5 the checks stop at once and the button closes.
        Dim k As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.5", True)
        k.DeleteValue("Install")
        ' Flush writes the deletion out before the separate program process starts and reads it.
        k.Flush()
        Try
            ' The program runs as its own process because the test checks its exit code.
            Using app As Process = Process.Start(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Host.Exe))
                Try
                    ' The button spans the bottom of the window: click its middle until the program ends.
                    For i As Integer = 1 To 60
                        ' getwindowgeometry --shell prints KEY=VALUE lines (WINDOW, WIDTH, HEIGHT,
                        ' among others), which are parsed into a dictionary. Before the window
                        ' exists the output is empty, the dictionary stays empty and no click is
                        ' sent.
                        Dim window As Dictionary(Of String, Integer) = Xdotool("search --name ""MultiBaseCS Datenbank-Setup"" getwindowgeometry --shell %1").Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).ToDictionary(Function(l) l.Split("="c)(0), Function(l) CInt(l.Split("="c)(1)))
                        ' The click lands 24 pixels above the bottom edge, halfway across. For
                        ' WIDTH=640 and HEIGHT=480 that is 320, 456.
                        If window.ContainsKey("WINDOW") Then Xdotool(String.Format("mousemove --window {0} {1} {2} click 1", window("WINDOW"), window("WIDTH") \ 2, window("HEIGHT") - 24))
                        ' Up to 60 tries of one second each. The loop ends early once the process
                        ' exits.
                        If app.WaitForExit(1000) Then Exit For
                    Next
                    Assert.True(app.HasExited)
                    Assert.Equal(0, app.ExitCode)
                Finally
                    ' Kills the program if it is still running, so a window that did not close
                    ' cannot outlive the test.
                    If Not app.HasExited Then app.Kill()
                End Try
            End Using
        Finally
            ' Writes 1 back rather than the earlier value. The test assumes the 3.5 check passes
            ' with Install set to 1.
            k.SetValue("Install", 1)
            k.Close()
        End Try
    End Sub

    Private Shared Function Xdotool(sArgs As String) As String
        Using x As Process = Process.Start(New ProcessStartInfo("xdotool", sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reading all of standard output before WaitForExit keeps the child from blocking on a
            ' full output pipe.
            Dim sOut As String = x.StandardOutput.ReadToEnd()
            x.WaitForExit()
            Return sOut
        End Using
    End Function

End Class
