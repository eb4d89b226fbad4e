''' <summary>The instance, the five database steps and their failures.</summary>
Public Class InstallTests

    ''' <summary>
    ''' Host.Run turns each of these Integers into the enum type of the parameter it is passed to,
    ''' so they act as step numbers for DoWork; Close is instead compared with the Integer value of
    ''' cmdStart.Tag.
    ''' </summary>
    Private Const InstallInstance As Integer = 1, InstallDatabaseMap As Integer = 6, Close As Integer = 7

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts from the registry and
        ' environment state that Host.Reset writes.
        Host.Reset()
    End Sub

    <Fact>
    Public Sub InstallInstance_RunsSetup_AndSALogsInToTheNewInstance()
        ' Kills any instance left running by an earlier test, so this install starts from no
        ' running instance.
        Host.StopInstance()
        ' With no answers queued, any message box would be closed with its last button and its
        ' text kept, which lets the next assert detect it.
        Using p As New Prompts, f As New frmMain
            Host.Run(f, "InstallInstance")
            Assert.Empty(p.Texts)
            Assert.True(Host.Run(f, "IsInstanceInstalled", True))
        End Using
    End Sub

    <Theory>
    <InlineData("CreateAndInitDatabase_MultiBaseCS", "IsDataBaseInstalled_MultiBaseCS")>
    <InlineData("CreateAndInitDatabase_MultiBaseCS_BirdBaseBeringer", "IsDataBaseInstalled_MultiBaseCS_Beringer")>
    <InlineData("CreateAndInitDatabase_MultiBaseCS_Referenz", "IsDataBaseInstalled_MultiBaseCS_Referenz")>
    <InlineData("CreateAndInitDatabase_MultiBaseCS_Lizenz", "IsDataBaseInstalled_MultiBaseCS_Lizenz")>
    Public Sub DatabaseStep_SetsUpWhatItsCheckNeeds(sCreate As String, sCheck As String)
        Host.StartInstance()
        ' The Lizenz check takes no argument, while the other checks take one Boolean.
        Dim args As Object() = If(sCheck.EndsWith("Lizenz"), {}, {CObj(True)})
        Using f As New frmMain
            ' Each call gets its own copy of args, because Host.Run and Invoke may write into the
            ' array they are given.
            Assert.False(Host.Run(f, sCheck, args.ToArray()))
            ' After clearing, whatever the step writes is all that Lines returns, so an empty list
            ' means the step logged no errors.
            f.lstEvents.Items.Clear()
            Host.Run(f, sCreate)
            Assert.Empty(Host.Lines(f))
            Assert.True(Host.Run(f, sCheck, args.ToArray()))
        End Using
    End Sub

    <Fact>
    Public Sub Checks_WithOnlyTheLizenzDatabaseMissing_OfferTheLizenzStep()
        Host.StartInstance()
        Using f As New frmMain
            ' Sets up every database except Lizenz, so the Lizenz database is the only one
            ' CheckWork can report as missing.
            For Each sCreate As String In {"CreateAndInitDatabase_MultiBaseCS", "CreateAndInitDatabase_MultiBaseCS_BirdBaseBeringer", "CreateAndInitDatabase_MultiBaseCS_Referenz", "CreateAndInitDatabase_MapData"}
                Host.Run(f, sCreate)
            Next
            Host.Run(f, "CheckWork")
            Assert.Equal("Die MultiBaseCS Lizenzdatenbank ist bisher nicht eingerichtet.", Host.Lines(f).Last())
            Assert.Equal("MultiBaseCS Lizenzdatenbank einrichten", f.cmdStart.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseCheck_WithoutItsDatabase_ListsTheRefusedLogin_WithoutThePassword()
        Host.StartInstance()
        Using f As New frmMain
            ' The Lizenz step creates the login, but not MultiBaseCS_Home.
            Host.Run(f, "CreateAndInitDatabase_MultiBaseCS_Lizenz")
            Assert.False(f.IsDataBaseInstalled_MultiBaseCS(True))
            ' Single requires that the failed connect logged exactly one line.
            Dim sLine As String = Host.Lines(f).Single()
            Assert.StartsWith("ERROR: ConnectDatabase: Cannot open database ""MultiBaseCS_Home"" requested by the login.", sLine)
            ' The connection string is logged with the password masked as ***.
            Assert.EndsWith("User ID=MultiBaseCS_HomeUser;Password=***", sLine)
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseStep_RunAgain_ListsSqlServersErrors_AndTheRestStillRuns()
        Host.StartInstance()
        Using f As New frmMain
            Host.Run(f, "CreateAndInitDatabase_MultiBaseCS")
            ' The second run fails on each object that already exists; one entry is logged per
            ' failed statement, and only its first line is compared.
            Host.Run(f, "CreateAndInitDatabase_MultiBaseCS")
            Assert.Equal({"ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE DATABASE MultiBaseCS_Home: Database 'MultiBaseCS_Home' already exists. Choose a different database name.",
                          "ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE USER MultiBaseCS_HomeUser: User, group, or role 'MultiBaseCS_HomeUser' already exists in the current database.",
                          "ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE TABLE MultiBaseCS (ID INT): There is already an object named 'MultiBaseCS' in the database.",
                          "ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE TABLE MultiBaseCS_Home (ID INT): There is already an object named 'MultiBaseCS_Home' in the database."},
                         Host.Lines(f).Select(Function(s) s.Split(ControlChars.Lf)(0)))
            ' Despite those four errors, the objects from the first run still satisfy the check.
            Assert.True(f.IsDataBaseInstalled_MultiBaseCS(True))
        End Using
    End Sub

    <Fact>
    Public Sub MapStep_EndsTheChainWithTheFinalLine_AndAnExistingDatabaseIsOnlyReported()
        Host.StartInstance()
        Using f As New frmMain
            Host.Run(f, "DoWork", InstallDatabaseMap, False)
            Assert.Equal({"Die MultiBaseCS Kartendatenbank wird eingerichtet... Bitte warten...",
                          "Die MultiBaseCS Kartendatenbank ist eingerichtet.",
                          "Sie können nun MultiBaseCS starten."}, Host.Lines(f))
            ' After the map step the button offers Schließen, which ends the chain.
            Assert.Equal("Schließen", f.cmdStart.Text)

            f.lstEvents.Items.Clear()
            ' When the map database already exists, the second run skips the "wird eingerichtet"
            ' line and only reports the result.
            Host.Run(f, "DoWork", InstallDatabaseMap, False)
            Assert.Equal({"Die MultiBaseCS Kartendatenbank ist eingerichtet.",
                          "Sie können nun MultiBaseCS starten."}, Host.Lines(f))
            Assert.Equal(Close, CInt(f.cmdStart.Tag))
        End Using
    End Sub

    <Fact>
    Public Sub Failure_WithoutSetupFiles_TheChecksListTheDownload_AndTheInstallStepLeavesOnlyClose()
        Host.StopInstance()
        Dim sSetup As String = IO.Path.Combine(Host.SetupFolder, "setup.exe")
        ' Renaming setup.exe hides it from both the checks and the install step; the Finally block
        ' renames it back so that later tests, which run one at a time, find it again.
        IO.File.Move(sSetup, sSetup & ".hidden")
        Try
            ' The single queued "OK" answers the message box that reports the missing setup file.
            Using p As New Prompts("OK"), f As New frmMain
                Host.Run(f, "CheckWork")
                Assert.Equal({"Die Installationskomponenten für den Microsoft SQL Server sind nicht vorhanden.",
                              "Bitte laden Sie die MultiBaseCS Datenbankkomponente erneut",
                              "von der Internetseite www.downloads.example herunter."}, Host.Lines(f).Skip(11))
                Assert.Equal("Schließen", f.cmdStart.Text)

                f.lstEvents.Items.Clear()
                Host.Run(f, "DoWork", InstallInstance, False)
                Assert.EndsWith("Die Setup-Datei konnte nicht gefunden werden.", p.Texts.Single())
                Dim lines As List(Of String) = Host.Lines(f)
                ' With no instance running, the failed connect is logged as the third-last line,
                ' before the two closing lines.
                Assert.StartsWith("ERROR: ConnectDatabase: ", lines(lines.Count - 3))
                Assert.Equal({"Die MultiBaseCS Serverinstanz konnte nicht eingerichtet werden.",
                              "Bitte wenden Sie sich an den MultiBaseCS Support."}, lines.Skip(lines.Count - 2))
                Assert.Equal("Schließen", f.cmdStart.Text)
            End Using
        Finally
            IO.File.Move(sSetup & ".hidden", sSetup)
        End Try
    End Sub

End Class
