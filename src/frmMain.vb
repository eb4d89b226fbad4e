' Checks Windows prerequisites, installs a named SQL Server instance from a folder beside the
' executable and creates five databases that share one SQL login. When the form is shown,
' CheckWork probes each component in a fixed order and stores the first missing step as a WorkMode
' integer in cmdStart.Tag, which SetButtonText turns into a caption. A click passes the tag to
' DoWork, which runs that step and calls itself for the next one. It can instead stop with the tag
' pointing at the step to resume after a pending restart. ConnectDatabase builds every connection,
' and everything runs on the UI thread, so progress appears only through Application.DoEvents.
Imports System.IO

Public Class frmMain

#Region "Declaration"

    ''' <summary>
    ''' Selects the catalog and login that ConnectDatabase uses. Master connects as SA to the master
    ''' catalog whatever ConnectAsSA says. Every other member maps to its own database and connects
    ''' either as SA or as the shared MultiBaseCS_HomeUser login, depending on that flag.
    ''' </summary>
    Private Enum Database
        Master = 1
        MultiBaseCS = 2
        MapData = 3
        MultiBaseCS_Referenz = 4
        MultiBaseCS_Lizenz = 5
        MultiBaseCS_Beringer = 6
    End Enum
    ''' <summary>
    ''' AddListItem assigns each value to ListViewItem.ImageIndex, so the numbers must stay in step
    ''' with the order of pictures in the image list attached to lstEvents. Reordering the members
    ''' changes which icon a message shows.
    ''' </summary>
    Private Enum Icons
        icoError = 0
        icoOK = 1
        icoInfo = 2
        icoWarning = 3
        icoGear = 4
    End Enum
    ''' <summary>
    ''' This is the step pointer kept in cmdStart.Tag as an Integer. DoWork names each following
    ''' member explicitly instead of adding one to the current value, so the numbers themselves
    ''' could change without breaking the chain. Close makes the next click end the program.
    ''' </summary>
    Private Enum WorkMode
        InstallInstance = 1
        InstallDatabase = 2
        InstallDatabaseBeringer = 3
        InstallDatabaseReferenz = 4
        InstallDatabaseLizenz = 5
        InstallDatabaseMap = 6
        Close = 7
    End Enum
    ''' <summary>
    ''' _MustRestart is set only by CheckAndReplaceRegKey after it has changed the locale, and
    ''' CheckWork and InstallInstance check it. _IgnoreMustRestart is set only when the user
    ''' confirms the restart prompt on a click, and CheckWork reads it.
    ''' </summary>
    Private _MustRestart As Boolean = False
    Private _IgnoreMustRestart As Boolean = False
    ''' <summary>
    ''' Folder name, relative to the executable's directory, that must hold setup.exe and
    ''' ConfigurationFile.ini. InstallInstance runs the setup from there, and CheckWork offers the
    ''' instance step only when setup.exe is present in it.
    ''' </summary>
    Private Const cSQLServer2022EXP_x64 = "SQLServer_Express_2022_x64_DEU"
    ''' <summary>
    ''' Shown only in the event list, by CheckWork, when Is64BitOS returns False.
    ''' </summary>
    Private Const cSQLServer2014EXP_x32_Link = "https://www.downloads.example/download/aeltere-versionen/"


    ''' <summary>
    ''' Returns True when the value UpdateExeVolatile under HKLM\SOFTWARE\Microsoft\Updates holds a
    ''' number above zero, such as 1 or 2. Zero, a missing value or non-numeric text give False. The
    ''' registry is read again on every access, so DoWork and CheckWork see a change without
    ''' restarting the program. If the Updates key itself is absent, OpenSubKey yields Nothing and
    ''' the GetValue call throws. The error is then written to the list and the value is treated as
    ''' 0.
    ''' </summary>
    Public ReadOnly Property RestartPending() As Boolean
        Get
            Dim sValue As String
            Dim iValue As Integer
            Try
                ' GetValue returns the default 0 when the key exists but the value does not, and
                ' the implicit conversion to String turns that into the text 0.
                sValue = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Updates").GetValue("UpdateExeVolatile", 0)
            Catch ex As Exception
                Call AddListItem("ERROR: RestartPending (1): " & ex.Message, Icons.icoError)
                sValue = "0"
            End Try
            Try
                iValue = 0
                ' IsNumeric guards the conversion, so non-digit text falls through to False
                ' instead of raising. The second Catch is then left only for failures such as a
                ' number too large for Integer.
                If IsNumeric(sValue) = True Then
                    iValue = CType(sValue, Integer)
                End If
                If iValue > 0 Then
                    Return True
                End If
            Catch ex As Exception
                Call AddListItem("ERROR: RestartPending (3): " & ex.Message, Icons.icoError)
            End Try
            Return False
        End Get
    End Property

    '****************************************************************************************************
    '*** API zur Bestimmung ob Betriebssystem 64 Bit Version ist
    Private Declare Function IsWow64Process Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByRef wow64Process As Boolean) As Boolean
    ''' <summary>
    ''' Calls IsWow64Process on this process's own handle, so the result is True only when this
    ''' process runs under WOW64, that is, as a 32-bit process on 64-bit Windows. The check
    ''' therefore depends on the executable itself running as a 32-bit process.
    ''' </summary>
    Private ReadOnly Property Is64BitOS() As Boolean
        Get
            Dim fl64BitOS As Boolean

            ' The API is only called on Windows version 5.1 and later; any earlier version goes
            ' straight to False.
            If (Environment.OSVersion.Version.Major = 5 AndAlso Environment.OSVersion.Version.Minor >= 1) OrElse Environment.OSVersion.Version.Major >= 6 Then

                ' Arbeitsprozess bestimmen
                Using oCurrentProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess

                    ' 64 Bit Prüfen
                    If (Not IsWow64Process(oCurrentProcess.Handle, fl64BitOS)) Then
                        ' A failed API call counts as a 32-bit system, which makes both CheckWork
                        ' and InstallInstance stop.
                        Return False
                    End If
                    Return fl64BitOS
                End Using
            Else
                Return False
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Runs one installation step and, on success, calls itself with the next WorkMode, so one
    ''' click can carry the whole chain from instance to map database with at most six nested calls.
    ''' Each database step probes quietly first, creates only when that probe fails, then probes
    ''' again to judge success. If a restart is pending and not ignored after a success, it stops
    ''' with Tag set to the next step. A failure sets Tag to Close after pointing the user to
    ''' support. IgnoreRestartPending is passed down the recursion unchanged.
    ''' </summary>
    Private Sub DoWork(ByVal Modus As WorkMode, ByVal IgnoreRestartPending As Boolean)
        Dim sSummaryLog As String
        Try
            ' This check comes before Tag is touched, so a blocked click leaves the pointer on the
            ' same step and the next click retries it. When the user has chosen to ignore the
            ' restart, cmdStart_Click passes IgnoreRestartPending as True and this check is
            ' skipped.
            If RestartPending = True AndAlso IgnoreRestartPending = False Then
                Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                Me.cmdStart.Enabled = True
                Exit Sub
            End If

            ' Recording the running step first means an exception caught below leaves the button
            ' on this step, so a later click repeats it instead of skipping ahead.
            Me.cmdStart.Tag = CType(Modus, Integer)
            Call SetButtonText()

            Select Case Modus
                Case WorkMode.InstallInstance
                    Call AddListItem("Die MultiBaseCS Serverinstanz wird installiert... Bitte warten...", Icons.icoGear)
                    ' InstallInstance reports nothing back; the outcome is judged only by whether
                    ' an SA login to master succeeds afterwards.
                    Call InstallInstance()
                    ' The paired DoEvents calls let the list and the form repaint after the long
                    ' blocking setup. The same pattern follows every creation call below.
                    Application.DoEvents()
                    Application.DoEvents()
                    ' LogError is True here, unlike the quiet probes, so a connection failure
                    ' after setup lands in the list with its message and the masked connection
                    ' string.
                    If IsInstanceInstalled(True) = True Then
                        Call AddListItem("Die MultiBaseCS Serverinstanz wurde installiert.", Icons.icoOK)
                        ' Stopping here with Tag on InstallDatabase lets the user reboot. A click
                        ' without rebooting resumes at the database step. When the program runs
                        ' again, CheckWork probes afresh and selects the first missing step on its
                        ' own.
                        If RestartPending = True AndAlso IgnoreRestartPending = False Then
                            Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                            Me.cmdStart.Tag = CType(WorkMode.InstallDatabase, Integer)
                            Me.cmdStart.Enabled = True
                            Call SetButtonText()
                            Me.UseWaitCursor = False
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        ' Continues the chain in the same call stack. The Finally block of each
                        ' level re-enables the button as the stack unwinds.
                        Call DoWork(WorkMode.InstallDatabase, IgnoreRestartPending)
                    Else
                        Call AddListItem("Die MultiBaseCS Serverinstanz konnte nicht eingerichtet werden.", Icons.icoError)
                        Call AddListItem("Bitte wenden Sie sich an den MultiBaseCS Support.", Icons.icoError)
                        ' Fixed path to the summary log that the SQL Server setup bootstrapper
                        ' writes in its default Program Files location. The prompt is offered only
                        ' when that file exists, and Process.Start opens it with the program
                        ' associated with .txt files.
                        sSummaryLog = "C:\Program Files\Microsoft SQL Server\160\Setup Bootstrap\Log\Summary.txt"
                        If IO.File.Exists(sSummaryLog) = True Then
                            If MessageBox.Show("Möchten Sie die Protokolldatei mit der Zusammenfassung der Installationsdaten öffnen?" & ControlChars.CrLf & ControlChars.CrLf & "Unter Umständen kann der Grund für die fehlerhafte Installation mit den Hinweisen in dieser Datei ermittelt werden", "MultiBaseCS", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                Process.Start(sSummaryLog)
                            End If
                        End If
                        ' Close means the next click ends the program, so a failed instance setup
                        ' is not retried from this window.
                        Me.cmdStart.Tag = CType(WorkMode.Close, Integer)
                        Me.cmdStart.Enabled = True
                        Call SetButtonText()
                        Exit Sub
                    End If

                Case WorkMode.InstallDatabase
                    ' LogError False only silences ConnectDatabase. The Catch of this probe still
                    ' writes failures, such as a missing table, to the list.
                    If IsDataBaseInstalled_MultiBaseCS(False) = False Then
                        Call AddListItem("Die MultiBaseCS Home-Datenbank wird eingerichtet... Bitte warten...", Icons.icoGear)
                        ' Creates the database, the login, the user and the two marker tables that
                        ' IsDataBaseInstalled_MultiBaseCS reads later. Its individual failures are
                        ' logged but not returned, so the re-probe below is the only test of
                        ' success.
                        Call CreateAndInitDatabase_MultiBaseCS()
                        Application.DoEvents()
                        Application.DoEvents()
                        If IsDataBaseInstalled_MultiBaseCS(True) = True Then
                            Call AddListItem("Die MultiBaseCS Home-Datenbank ist eingerichtet.", Icons.icoOK)
                            ' Same resume pattern as after the instance: Tag names the step that
                            ' follows the one just finished, here InstallDatabaseBeringer, so
                            ' nothing already completed is redone.
                            If RestartPending = True AndAlso IgnoreRestartPending = False Then
                                Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                                Me.cmdStart.Tag = CType(WorkMode.InstallDatabaseBeringer, Integer)
                                Me.cmdStart.Enabled = True
                                Call SetButtonText()
                                Me.UseWaitCursor = False
                                Me.Cursor = Cursors.Default
                                Exit Sub
                            End If
                            Call DoWork(WorkMode.InstallDatabaseBeringer, IgnoreRestartPending)
                        Else
                            Call AddListItem("Die MultiBaseCS Home-Datenbank konnte nicht eingerichtet werden.", Icons.icoError)
                            Call AddListItem("Bitte wenden Sie sich an den MultiBaseCS Support.", Icons.icoError)
                            Me.cmdStart.Tag = CType(WorkMode.Close, Integer)
                            Me.cmdStart.Enabled = True
                            Call SetButtonText()
                            Exit Sub
                        End If
                    Else
                        ' The database already passes the quiet probe, so creation is skipped and
                        ' the chain moves on without any restart check.
                        Call AddListItem("Die MultiBaseCS Home-Datenbank ist eingerichtet.", Icons.icoOK)
                        Call DoWork(WorkMode.InstallDatabaseBeringer, IgnoreRestartPending)
                    End If

                Case WorkMode.InstallDatabaseBeringer
                    ' This step mirrors the Home step for the MultiBaseCS_BirdBaseBeringer
                    ' database, which is checked for the same two table names.
                    If IsDataBaseInstalled_MultiBaseCS_Beringer(False) = False Then
                        Call AddListItem("Die MultiBaseCS Beringer-Datenbank wird eingerichtet... Bitte warten...", Icons.icoGear)
                        Call CreateAndInitDatabase_MultiBaseCS_BirdBaseBeringer()
                        Application.DoEvents()
                        Application.DoEvents()
                        If IsDataBaseInstalled_MultiBaseCS_Beringer(True) = True Then
                            Call AddListItem("Die MultiBaseCS Beringer-Datenbank ist eingerichtet.", Icons.icoOK)
                            If RestartPending = True AndAlso IgnoreRestartPending = False Then
                                Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                                Me.cmdStart.Tag = CType(WorkMode.InstallDatabaseReferenz, Integer)
                                Me.cmdStart.Enabled = True
                                Call SetButtonText()
                                Me.UseWaitCursor = False
                                Me.Cursor = Cursors.Default
                                Exit Sub
                            End If
                            Call DoWork(WorkMode.InstallDatabaseReferenz, IgnoreRestartPending)
                        Else
                            Call AddListItem("Die MultiBaseCS Beringer-Datenbank konnte nicht eingerichtet werden.", Icons.icoError)
                            Call AddListItem("Bitte wenden Sie sich an den MultiBaseCS Support.", Icons.icoError)
                            Me.cmdStart.Tag = CType(WorkMode.Close, Integer)
                            Me.cmdStart.Enabled = True
                            Call SetButtonText()
                            Exit Sub
                        End If
                    Else
                        Call AddListItem("Die MultiBaseCS Beringer-Datenbank ist eingerichtet.", Icons.icoOK)
                        Call DoWork(WorkMode.InstallDatabaseReferenz, IgnoreRestartPending)
                    End If

                Case WorkMode.InstallDatabaseReferenz
                    If IsDataBaseInstalled_MultiBaseCS_Referenz(False) = False Then
                        Call AddListItem("Die MultiBaseCS Referenzdatenbank wird eingerichtet... Bitte warten...", Icons.icoGear)
                        Call CreateAndInitDatabase_MultiBaseCS_Referenz()
                        Application.DoEvents()
                        Application.DoEvents()
                        ' The Catch of the reference probe does not log, so LogError True adds
                        ' only connection errors. A missing table just yields False and the
                        ' generic failure message below.
                        If IsDataBaseInstalled_MultiBaseCS_Referenz(True) = True Then
                            Call AddListItem("Die MultiBaseCS Referenzdatenbank ist eingerichtet.", Icons.icoOK)
                            If RestartPending = True AndAlso IgnoreRestartPending = False Then
                                Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                                Me.cmdStart.Tag = CType(WorkMode.InstallDatabaseLizenz, Integer)
                                Me.cmdStart.Enabled = True
                                Call SetButtonText()
                                Me.UseWaitCursor = False
                                Me.Cursor = Cursors.Default
                                Exit Sub
                            End If
                            Call DoWork(WorkMode.InstallDatabaseLizenz, IgnoreRestartPending)
                        Else
                            Call AddListItem("Die MultiBaseCS Referenzdatenbank konnte nicht eingerichtet werden.", Icons.icoError)
                            Call AddListItem("Bitte wenden Sie sich an den MultiBaseCS Support.", Icons.icoError)
                            Me.cmdStart.Tag = CType(WorkMode.Close, Integer)
                            Me.cmdStart.Enabled = True
                            Call SetButtonText()
                            Exit Sub
                        End If
                    Else
                        Call AddListItem("Die MultiBaseCS Referenzdatenbank ist eingerichtet.", Icons.icoOK)
                        Call DoWork(WorkMode.InstallDatabaseLizenz, IgnoreRestartPending)
                    End If

                Case WorkMode.InstallDatabaseLizenz
                    ' The licence probe takes no LogError and never writes to the list, so both
                    ' probes in this case are silent. A failure shows up only as the generic
                    ' message below.
                    If IsDataBaseInstalled_MultiBaseCS_Lizenz() = False Then
                        Call AddListItem("Die MultiBaseCS Lizenzdatenbank wird eingerichtet... Bitte warten...", Icons.icoGear)
                        Call CreateAndInitDatabase_MultiBaseCS_Lizenz()
                        Application.DoEvents()
                        Application.DoEvents()
                        If IsDataBaseInstalled_MultiBaseCS_Lizenz() = True Then
                            Call AddListItem("Die MultiBaseCS Lizenzdatenbank ist eingerichtet.", Icons.icoOK)
                            If RestartPending = True AndAlso IgnoreRestartPending = False Then
                                Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                                Me.cmdStart.Tag = CType(WorkMode.InstallDatabaseMap, Integer)
                                Me.cmdStart.Enabled = True
                                Call SetButtonText()
                                Me.UseWaitCursor = False
                                Me.Cursor = Cursors.Default
                                Exit Sub
                            End If
                            Call DoWork(WorkMode.InstallDatabaseMap, IgnoreRestartPending)
                        Else
                            Call AddListItem("Die MultiBaseCS Lizenzdatenbank konnte nicht eingerichtet werden.", Icons.icoError)
                            Call AddListItem("Bitte wenden Sie sich an den MultiBaseCS Support.", Icons.icoError)
                            Me.cmdStart.Tag = CType(WorkMode.Close, Integer)
                            Me.cmdStart.Enabled = True
                            Call SetButtonText()
                            Exit Sub
                        End If
                    Else
                        Call AddListItem("Die MultiBaseCS Lizenzdatenbank ist eingerichtet.", Icons.icoOK)
                        Call DoWork(WorkMode.InstallDatabaseMap, IgnoreRestartPending)
                    End If

                Case WorkMode.InstallDatabaseMap
                    ' This is the last step. Its probe checks only the role, so the map database
                    ' counts as present once the shared user is db_owner there, with no table
                    ' required.
                    If IsDataBaseInstalled_MapData(False) = False Then
                        Call AddListItem("Die MultiBaseCS Kartendatenbank wird eingerichtet... Bitte warten...", Icons.icoGear)
                        Call CreateAndInitDatabase_MapData()
                        Application.DoEvents()
                        Application.DoEvents()
                        If IsDataBaseInstalled_MapData(True) = True Then
                            Call AddListItem("Die MultiBaseCS Kartendatenbank ist eingerichtet.", Icons.icoOK)
                            ' The closing hint depends on whether any installed edition is found
                            ' in the registry. Either way the button becomes Schließen and the
                            ' chain ends here.
                            If IsMultiBaseCSInstalled(False) = False Then
                                Call AddListItem("Sie können nun MultiBaseCS installieren.", Icons.icoOK)
                            Else
                                Call AddListItem("Sie können nun MultiBaseCS starten.", Icons.icoOK)
                            End If
                            With Me.cmdStart
                                .Enabled = True
                                .Tag = CType(WorkMode.Close, Integer)
                            End With
                            Call SetButtonText()
                            Me.UseWaitCursor = False
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        Else
                            Call AddListItem("Die MultiBaseCS Kartendatenbank konnte nicht eingerichtet werden.", Icons.icoError)
                            Call AddListItem("Bitte wenden Sie sich an den MultiBaseCS Support.", Icons.icoError)
                            Me.cmdStart.Tag = CType(WorkMode.Close, Integer)
                            Me.cmdStart.Enabled = True
                            Call SetButtonText()
                            Exit Sub
                        End If
                    Else
                        Call AddListItem("Die MultiBaseCS Kartendatenbank ist eingerichtet.", Icons.icoOK)
                        If IsMultiBaseCSInstalled(False) = False Then
                            Call AddListItem("Sie können nun MultiBaseCS installieren.", Icons.icoOK)
                        Else
                            Call AddListItem("Sie können nun MultiBaseCS starten.", Icons.icoOK)
                        End If
                        ' This branch sets the caption directly instead of calling SetButtonText,
                        ' which would produce the same text for Close.
                        With Me.cmdStart
                            .Text = "Schließen"
                            .Enabled = True
                            .Tag = CType(WorkMode.Close, Integer)
                        End With
                        If Me.cmdStart.Tag <> 0 Then
                            Me.cmdStart.Enabled = True
                        End If
                        Exit Sub
                    End If

                ' The click handler ends the program itself when Tag is Close, before DoWork is
                ' ever called. Here the window is hidden, messages are pumped so it disappears,
                ' and End terminates the process.
                Case WorkMode.Close
                    Me.Visible = False
                    Application.DoEvents()
                    End

            End Select

        Catch ex As Exception
            ' Any unexpected exception is only listed. Tag keeps the step set at the top, so the
            ' user can retry with the same button.
            Call AddListItem("ERROR: DoWork: " & ex.Message, Icons.icoError)
        Finally
            ' Finally also runs on every Exit Sub inside the Try, so the button becomes clickable
            ' again after any step and at every recursion level.
            Me.cmdStart.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Maps the integer in cmdStart.Tag to the German caption for the step the button will run. The
    ''' Object tag is compared with the enum values through late binding. A value not listed, such
    ''' as an unset tag, leaves the caption unchanged.
    ''' </summary>
    Private Sub SetButtonText()

        Select Case cmdStart.Tag
            Case WorkMode.InstallInstance
                cmdStart.Text = "MultiBaseCS Serverinstanz installieren"
            Case WorkMode.InstallDatabase
                cmdStart.Text = "MultiBaseCS Home-Datenbank einrichten"
            Case WorkMode.InstallDatabaseBeringer
                cmdStart.Text = "MultiBaseCS Beringer-Datenbank einrichten"
            Case WorkMode.InstallDatabaseMap
                cmdStart.Text = "MultiBaseCS Kartendatenbank einrichten"
            Case WorkMode.InstallDatabaseReferenz
                cmdStart.Text = "MultiBaseCS Referenzdatenbank einrichten"
            Case WorkMode.InstallDatabaseLizenz
                cmdStart.Text = "MultiBaseCS Lizenzdatenbank einrichten"
            Case WorkMode.Close
                cmdStart.Text = "Schließen"
        End Select

        Exit Sub

    End Sub

    ''' <summary>
    ''' The button is disabled first because every step pumps messages with DoEvents. Without this,
    ''' a second click could enter DoWork again while a step is still running.
    ''' </summary>
    Private Sub cmdStart_Click(sender As Object, e As EventArgs) Handles cmdStart.Click

        Me.cmdStart.Enabled = False

        ' Close needs no restart check: the window is hidden, pending messages are processed so it
        ' disappears, and End terminates the program.
        If Me.cmdStart.Tag = WorkMode.Close Then
            Me.Visible = False
            Application.DoEvents()
            End
        End If

        ' A pending restart is not a hard stop. After a warning the user may continue, which sets
        ' _IgnoreMustRestart and passes True so that none of DoWork's restart checks halt the
        ' chain. Declining leaves Tag unchanged, so the same step is offered again.
        If RestartPending = True Then
            If MessageBox.Show("Es ist ein Neustart Ihres Betriebssystems notwendig. Bitte führen Sie diesen zunächst durch. Fahren Sie mit der Installation erst dann fort, wenn der Neustart bereits erfolgt ist und Sie dennoch diese Meldung erhalten." & ControlChars.CrLf & ControlChars.CrLf & "Möchten Sie mit der Installation fortfahren?", "MultiBaseCS", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                _IgnoreMustRestart = True
                ' The Object held in Tag converts implicitly to WorkMode for this call.
                Call DoWork(cmdStart.Tag, True)
            Else
                Me.cmdStart.Enabled = True
                Exit Sub
            End If
        Else
            Call DoWork(cmdStart.Tag, False)
        End If

    End Sub

    ''' <summary>
    ''' Reports whether any value under HKLM RunOnce already holds this program's path, whatever the
    ''' value's name. The key is opened for writing and created when missing, so without write
    ''' access to HKLM the call throws, is logged and returns False. A key with no values returns
    ''' False without looping.
    ''' </summary>
    Private Function ExistRunOnceKey() As Boolean
        Dim s As String
        Dim regKey As Microsoft.Win32.RegistryKey

        Try
            s = "SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(s, True)
            If regKey Is Nothing Then
                ' Opening an empty subkey name gives a writable handle to HKLM itself.
                ' CreateSubKey then builds the whole RunOnce path in one call, and the key is
                ' reopened for writing.
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("", True)
                regKey.CreateSubKey(s)
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(s, True)
            End If
            Dim sNames As String() = regKey.GetValueNames
            If sNames.Length = 0 Then
                Return False
            End If
            For Each Schluessel As String In sNames
                ' Both sides are trimmed and compared case-sensitively. Matching on the stored
                ' path instead of the name means an entry under any name counts, so
                ' CheckAndReplaceRegKey adds no duplicate.
                If regKey.GetValue(Schluessel).ToString.Trim = Application.ExecutablePath.Trim Then
                    Return True
                End If
            Next

            Return False

        Catch ex As Exception
            Call AddListItem("ERROR: ExistRunOnceKey: " & ex.Message, Icons.icoError)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Forces the current user's Locale value under Control Panel\International to one fixed value.
    ''' When it has to write the value, it sets _MustRestart and registers this executable under
    ''' HKLM RunOnce, so Windows starts it once after the next logon. It then offers an immediate
    ''' reboot. When the value already matches it only logs OK, and _MustRestart keeps whatever it
    ''' held before.
    ''' </summary>
    Private Sub CheckAndReplaceRegKey()
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sKey As String
        Dim bPrepare As Boolean = False

        Try

            Call AddListItem("Prüfe Registry-Einstellungen... Bitte warten...", Icons.icoGear)

            sKey = "Control Panel\International"
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKey, True)
            ' OpenSubKey returns Nothing for a missing key, so the key is created from a writable
            ' root handle and then opened again for writing.
            If regKey Is Nothing Then
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("", True)
                regKey.CreateSubKey(sKey)
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKey, True)
            End If

            ' A missing value and any non-matching value both lead to the write. The comparison
            ' uses trimmed text, so spaces around the stored value alone do not trigger it.
            If regKey.GetValue("Locale") Is Nothing Then
                bPrepare = True
            Else
                If regKey.GetValue("Locale").ToString.Trim <> "00000407" Then
                    bPrepare = True
                End If
            End If

            If bPrepare = True Then

                regKey.SetValue("Locale", "00000407")
                ' The handle is closed here because regKey is reused for the RunOnce key below.
                regKey.Close()

                Call AddListItem("Registry-Einstellungen wurden angepasst.", Icons.icoOK)
                Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoError)

                _MustRestart = True

                ' This is skipped when a RunOnce value already holds this path, so repeated runs
                ' add no second entry. An entry with the fixed name but another path is
                ' overwritten by SetValue.
                If ExistRunOnceKey() = False Then
                    sKey = "SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce"
                    regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sKey, True)
                    If regKey Is Nothing Then
                        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("", True)
                        regKey.CreateSubKey(sKey)
                        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sKey, True)
                    End If
                    regKey.SetValue("MultiBaseCS Datenbanksetup", Application.ExecutablePath)
                End If

                If MessageBox.Show("Zum Fortsetzen der Datenbankinstallation ist ein Neustart erforderlich." & ControlChars.CrLf & ControlChars.CrLf & "Möchten Sie Windows jetzt neu starten?", "MultiBaseCS", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    ' Shell starts the reboot with no delay, and End quits this program at once.
                    ' Declining returns to the caller with _MustRestart True, which makes
                    ' CheckWork stop and makes InstallInstance exit before running setup.
                    Call Shell("shutdown -r -t 0", AppWinStyle.MinimizedFocus)
                    End
                End If

            Else
                Call AddListItem("Registry-Einstellungen OK.", Icons.icoOK)
            End If

        Catch ex As Exception
            ' A failure, for instance without write access to HKLM, is listed. If it happens after
            ' the locale was written, _MustRestart is already True.
            Call AddListItem("ERROR: CheckAndReplaceRegKey: " & ex.Message, Icons.icoError)
        End Try

    End Sub

    ''' <summary>
    ''' Prepares and runs the SQL Server setup for the instance, returning no result; DoWork judges
    ''' the outcome by connecting afterwards. It exits early, with a message box, on a 32-bit system
    ''' or when setup.exe or ConfigurationFile.ini is missing. It also exits early when
    ''' CheckAndReplaceRegKey reports that a restart is needed. The window is hidden while setup
    ''' runs, and the Finally block shows it again on every path.
    ''' </summary>
    Private Sub InstallInstance()
        Dim sPfad As String = ""
        Dim sINI As String = ""

        Try
            Application.DoEvents()
            Application.DoEvents()

            If Me.Is64BitOS = False Then
                MessageBox.Show("Während der Installation ist ein Fehler aufgetreten:" & ControlChars.CrLf & ControlChars.CrLf & "Diese Installation kann nur auf 64-Bit Betriebssystemen ausgeführt werden.", "MultiBaseCS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            sPfad = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\" & cSQLServer2022EXP_x64 & "\setup.exe"
            sINI = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\" & cSQLServer2022EXP_x64 & "\ConfigurationFile.ini"

            If IO.File.Exists(sPfad) = False Then
                MessageBox.Show("Während der Installation ist ein Fehler aufgetreten:" & ControlChars.CrLf & ControlChars.CrLf & "Die Setup-Datei konnte nicht gefunden werden.", "MultiBaseCS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            If IO.File.Exists(sINI) = False Then
                MessageBox.Show("Während der Installation ist ein Fehler aufgetreten:" & ControlChars.CrLf & ControlChars.CrLf & "Die Konfigurationsdatei konnte nicht gefunden werden.", "MultiBaseCS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            Call CheckAndReplaceRegKey()

            ' This file only ever sets _MustRestart to True. Once a locale change has happened in
            ' this process, every later call therefore stops here until the program starts again.
            If _MustRestart = True Then
                MessageBox.Show("Zum Fortsetzen der Installation ist ein Neustart erforderlich." & ControlChars.CrLf & ControlChars.CrLf & "Die Installation wird nach dem Neustart automatisch fortgesetzt.", "MultiBaseCS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            ' Both paths are wrapped in double quotes because they are built from the executable's
            ' directory, which may contain spaces.
            sPfad = Chr(34) & sPfad & Chr(34)
            sINI = Chr(34) & sINI & Chr(34)

            ' The form stays hidden for the whole wait below, during which no messages are
            ' processed.
            Me.Visible = False
            Application.DoEvents()

            ' Shell with Wait True blocks the UI thread until setup.exe exits, and Hide runs it
            ' without a window. The SA password on this command line must match the one
            ' ConnectDatabase uses for SA. Otherwise every later connection to master fails and
            ' the instance step is reported as failed. All other setup options come from
            ' ConfigurationFile.ini.
            Call Shell(sPfad & " /SAPWD=PASSWORD_PLACEHOLDER /ConfigurationFile=" & sINI, AppWinStyle.Hide, True)

            Application.DoEvents()
            Application.DoEvents()

            ' A fixed five-second pause before control returns to DoWork, which then connects to
            ' master to test the new instance.
            Threading.Thread.Sleep(5 * 1000)

            Me.Visible = True

            Application.DoEvents()
            Application.DoEvents()

        Catch ex As Exception
            Call AddListItem("ERROR: InstallInstance: " & ex.Message, Icons.icoError)
        Finally
            ' The form is made visible again on every path, including the early exits that happen
            ' before it was hidden.
            Me.Visible = True
            Application.DoEvents()
        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' Creates the MultiBaseCS_BirdBaseBeringer database over one SA connection to master. Each
    ''' statement has its own Try, so a failure such as CREATE DATABASE on an existing database is
    ''' listed and the remaining statements still run. Nothing is returned; DoWork re-probes to
    ''' decide success. Order matters: the server login must exist before CREATE USER. The USE
    ''' statement switches this same open connection into the new database, so the user, roles and
    ''' tables are created there.
    ''' </summary>
    Private Sub CreateAndInitDatabase_MultiBaseCS_BirdBaseBeringer()
        Dim oConn As New SqlClient.SqlConnection
        Dim oCmd As SqlClient.SqlCommand
        Dim iCount As Integer

        Try
            Application.DoEvents()
            Application.DoEvents()

            ' ConnectDatabase hands back a closed connection after a test open, hence the explicit
            ' Open below. Nothing means the SA login to the instance failed.
            oConn = ConnectDatabase(Database.Master, True, False)
            If oConn Is Nothing Then
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_BirdBaseBeringer: Es konnte keine Verbindung zur Instanz hergestellt werden.", Icons.icoError)
                Exit Sub
            Else
                If oConn.State = ConnectionState.Closed Then
                    oConn.Open()
                End If
            End If

            ' ** Create Database
            Try
                oCmd = New SqlClient.SqlCommand("CREATE DATABASE MultiBaseCS_BirdBaseBeringer", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE DATABASE MultiBaseCS_BirdBaseBeringer: " & ex.Message, Icons.icoError)
            End Try

            ' *** Create SA-Login
            Try
                ' Counts existing server logins named MultiBaseCS_HomeUser, so the login and its
                ' sysadmin membership are created once per instance, not once per database. If
                ' this query fails, iCount stays 0 and creation is attempted anyway, producing a
                ' logged error when the login already exists.
                oCmd = New SqlClient.SqlCommand("SELECT COUNT(*) FROM sys.server_principals WHERE Name='MultiBaseCS_HomeUser'", oConn)
                ' CommandTimeout is in seconds, so 500 allows a little over eight minutes.
                oCmd.CommandTimeout = 500
                iCount = oCmd.ExecuteScalar
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: SELECT COUNT(*) FROM sys.server_principals WHERE Name='MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try
            If iCount = 0 Then
                Try
                    oCmd = New SqlClient.SqlCommand("CREATE LOGIN MultiBaseCS_HomeUser WITH PASSWORD='PASSWORD_PLACEHOLDER'", oConn)
                    oCmd.ExecuteNonQuery()
                Catch ex As Exception
                    Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE LOGIN MultiBaseCS_HomeUser WITH PASSWORD='PASSWORD_PLACEHOLDER': " & ex.Message, Icons.icoError)
                End Try
                Try
                    oCmd = New SqlClient.SqlCommand("ALTER SERVER ROLE sysadmin ADD MEMBER MultiBaseCS_HomeUser", oConn)
                    oCmd.ExecuteNonQuery()
                Catch ex As Exception
                    Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: ALTER SERVER ROLE sysadmin ADD MEMBER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
                End Try
            End If

            Try
                ' USE changes the database only for this session, and every following command
                ' shares oConn. It must therefore run before CREATE USER and the tables. If it
                ' fails, those statements run in master instead.
                oCmd = New SqlClient.SqlCommand("USE MultiBaseCS_BirdBaseBeringer", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: USE MultiBaseCS_BirdBaseBeringer: " & ex.Message, Icons.icoError)
            End Try

            ' *** Create Home-User
            Try
                ' Without a FOR LOGIN clause, SQL Server maps the new database user to the server
                ' login of the same name, which is why the login is ensured first.
                oCmd = New SqlClient.SqlCommand("CREATE USER MultiBaseCS_HomeUser", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE USER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
            End Try
            Try
                ' db_owner membership is what the IsDataBaseInstalled probes test with
                ' IS_ROLEMEMBER while connected as this user.
                oCmd = New SqlClient.SqlCommand("EXEC sp_addrolemember 'db_owner','MultiBaseCS_HomeUser'", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: EXEC sp_addrolemember 'db_owner','MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try
            Try
                oCmd = New SqlClient.SqlCommand("EXEC sp_addrolemember 'db_backupoperator','MultiBaseCS_HomeUser'", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: EXEC sp_addrolemember 'db_backupoperator','MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try

            ' *** Create a Table for Home
            Try
                ' The names MultiBaseCS and MultiBaseCS_Home are the tables
                ' IsDataBaseInstalled_MultiBaseCS_Beringer selects from. Renaming either here
                ' without changing the probe makes this step always look failed.
                oCmd = New SqlClient.SqlCommand("CREATE TABLE MultiBaseCS (ID INT)", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE TABLE MultiBaseCS (ID INT): " & ex.Message, Icons.icoError)
            End Try

            ' *** Create a Table for Home
            Try
                oCmd = New SqlClient.SqlCommand("CREATE TABLE MultiBaseCS_Home (ID INT)", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE TABLE MultiBaseCS_Home (ID INT): " & ex.Message, Icons.icoError)
            End Try

            ' After closing, two five-second sleeps with DoEvents between them give ten seconds
            ' before DoWork probes the database as the shared user. The window repaints only at
            ' the DoEvents calls.
            oConn.Close()

            Application.DoEvents()
            Application.DoEvents()

            Threading.Thread.Sleep(5 * 1000)

            Application.DoEvents()
            Application.DoEvents()

            Threading.Thread.Sleep(5 * 1000)

            Application.DoEvents()
            Application.DoEvents()

        Catch ex As Exception
            Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: " & ex.Message, Icons.icoError)
        End Try

    End Sub

    ''' <summary>
    ''' Creates MultiBaseCS_Home with the same sequence as the Beringer routine: database, shared
    ''' login if absent, USE, user with db_owner and db_backupoperator, then the marker tables that
    ''' IsDataBaseInstalled_MultiBaseCS reads. Unlike the map, reference and licence routines, it
    ''' does not test for an existing database first and leaves the recovery model unchanged. A
    ''' repeated call therefore lists an error for each object that already exists.
    ''' </summary>
    Private Sub CreateAndInitDatabase_MultiBaseCS()
        Dim oConn As New SqlClient.SqlConnection
        Dim oCmd As SqlClient.SqlCommand
        Dim iCount As Integer

        Try
            Application.DoEvents()
            Application.DoEvents()

            oConn = ConnectDatabase(Database.Master, True, False)
            If oConn Is Nothing Then
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: Es konnte keine Verbindung zur Instanz hergestellt werden.", Icons.icoError)
                Exit Sub
            Else
                If oConn.State = ConnectionState.Closed Then
                    oConn.Open()
                End If
            End If

            ' ** Create Database
            Try
                oCmd = New SqlClient.SqlCommand("CREATE DATABASE MultiBaseCS_Home", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE DATABASE MultiBaseCS_Home: " & ex.Message, Icons.icoError)
            End Try

            ' *** Create SA-Login
            Try
                oCmd = New SqlClient.SqlCommand("SELECT COUNT(*) FROM sys.server_principals WHERE Name='MultiBaseCS_HomeUser'", oConn)
                oCmd.CommandTimeout = 500
                iCount = oCmd.ExecuteScalar
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: SELECT COUNT(*) FROM sys.server_principals WHERE Name='MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try
            If iCount = 0 Then
                Try
                    oCmd = New SqlClient.SqlCommand("CREATE LOGIN MultiBaseCS_HomeUser WITH PASSWORD='PASSWORD_PLACEHOLDER'", oConn)
                    oCmd.ExecuteNonQuery()
                Catch ex As Exception
                    Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE LOGIN MultiBaseCS_HomeUser WITH PASSWORD='PASSWORD_PLACEHOLDER': " & ex.Message, Icons.icoError)
                End Try
                Try
                    oCmd = New SqlClient.SqlCommand("ALTER SERVER ROLE sysadmin ADD MEMBER MultiBaseCS_HomeUser", oConn)
                    oCmd.ExecuteNonQuery()
                Catch ex As Exception
                    Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: ALTER SERVER ROLE sysadmin ADD MEMBER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
                End Try
            End If

            Try
                oCmd = New SqlClient.SqlCommand("USE MultiBaseCS_Home", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: USE MultiBaseCS_Home: " & ex.Message, Icons.icoError)
            End Try

            ' *** Create Home-User
            Try
                oCmd = New SqlClient.SqlCommand("CREATE USER MultiBaseCS_HomeUser", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE USER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
            End Try
            Try
                oCmd = New SqlClient.SqlCommand("EXEC sp_addrolemember 'db_owner','MultiBaseCS_HomeUser'", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: EXEC sp_addrolemember 'db_owner','MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try
            Try
                oCmd = New SqlClient.SqlCommand("EXEC sp_addrolemember 'db_backupoperator','MultiBaseCS_HomeUser'", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: EXEC sp_addrolemember 'db_backupoperator','MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try

            ' *** Create a Table for Home
            Try
                ' Both tables must be readable by the shared user for
                ' IsDataBaseInstalled_MultiBaseCS to return True; their content is never checked.
                oCmd = New SqlClient.SqlCommand("CREATE TABLE MultiBaseCS (ID INT)", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE TABLE MultiBaseCS (ID INT): " & ex.Message, Icons.icoError)
            End Try

            ' *** Create a Table for Home
            Try
                oCmd = New SqlClient.SqlCommand("CREATE TABLE MultiBaseCS_Home (ID INT)", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: CREATE TABLE MultiBaseCS_Home (ID INT): " & ex.Message, Icons.icoError)
            End Try

            oConn.Close()

            Application.DoEvents()
            Application.DoEvents()

            Threading.Thread.Sleep(5 * 1000)

            Application.DoEvents()
            Application.DoEvents()

            Threading.Thread.Sleep(5 * 1000)

            Application.DoEvents()
            Application.DoEvents()

        Catch ex As Exception
            Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS: " & ex.Message, Icons.icoError)
        End Try

    End Sub

    ''' <summary>
    ''' Creates MultiBaseCS_MapData through the SA connection and makes the shared user db_owner
    ''' there. No table is created, because IsDataBaseInstalled_MapData checks only the role. The
    ''' early return on a successful probe means a repeated call does nothing.
    ''' </summary>
    Private Sub CreateAndInitDatabase_MapData()
        Dim oConn As SqlClient.SqlConnection
        Dim oCmd As SqlClient.SqlCommand
        Dim iCount As Integer

        Try
            If IsDataBaseInstalled_MapData(False) = True Then
                Exit Sub
            End If

            Application.DoEvents()
            Application.DoEvents()

            oConn = ConnectDatabase(Database.Master, True, False)
            If oConn Is Nothing Then
                Call AddListItem("ERROR: CreateAndInitDatabase_MapData: Es konnte keine Verbindung zur Instanz hergestellt werden.", Icons.icoError)
                Exit Sub
            Else
                If oConn.State = ConnectionState.Closed Then
                    oConn.Open()
                End If
            End If

            ' ** Create Database
            Try
                oCmd = New SqlClient.SqlCommand("CREATE DATABASE MultiBaseCS_MapData", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MapData: CREATE DATABASE MultiBaseCS_MapData: " & ex.Message, Icons.icoError)
            End Try

            Try
                ' Switches the new database to the simple recovery model. The map, reference and
                ' licence routines do this; the Home and Beringer routines do not.
                oCmd = New SqlClient.SqlCommand("ALTER DATABASE MultiBaseCS_MapData SET RECOVERY SIMPLE", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MapData: ALTER DATABASE MultiBaseCS_MapData SET RECOVERY SIMPLE: " & ex.Message, Icons.icoError)
            End Try

            ' *** Create SA-Login
            Try
                oCmd = New SqlClient.SqlCommand("SELECT COUNT(*) FROM sys.server_principals WHERE Name='MultiBaseCS_HomeUser'", oConn)
                oCmd.CommandTimeout = 500
                iCount = oCmd.ExecuteScalar
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MapData: SELECT COUNT(*) FROM sys.server_principals WHERE Name='MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try
            If iCount = 0 Then
                Try
                    oCmd = New SqlClient.SqlCommand("CREATE LOGIN MultiBaseCS_HomeUser WITH PASSWORD='PASSWORD_PLACEHOLDER'", oConn)
                    oCmd.ExecuteNonQuery()
                Catch ex As Exception
                    Call AddListItem("ERROR: CreateAndInitDatabase_MapData: CREATE LOGIN MultiBaseCS_HomeUser WITH PASSWORD='PASSWORD_PLACEHOLDER': " & ex.Message, Icons.icoError)
                End Try
                Try
                    oCmd = New SqlClient.SqlCommand("ALTER SERVER ROLE sysadmin ADD MEMBER MultiBaseCS_HomeUser", oConn)
                    oCmd.ExecuteNonQuery()
                Catch ex As Exception
                    Call AddListItem("ERROR: CreateAndInitDatabase_MapData: ALTER SERVER ROLE sysadmin ADD MEMBER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
                End Try
            End If

            Try
                oCmd = New SqlClient.SqlCommand("USE MultiBaseCS_MapData", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MapData: USE MultiBaseCS_MapData: " & ex.Message, Icons.icoError)
            End Try

            ' *** Create Home-User
            Try
                oCmd = New SqlClient.SqlCommand("CREATE USER MultiBaseCS_HomeUser", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MapData: CREATE USER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
            End Try
            Try
                oCmd = New SqlClient.SqlCommand("EXEC sp_addrolemember 'db_owner','MultiBaseCS_HomeUser'", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MapData: EXEC sp_addrolemember 'db_owner','MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try

            ' Only one five-second pause here, against ten seconds in the Home and Beringer
            ' routines, before DoWork re-probes.
            oConn.Close()

            Application.DoEvents()
            Application.DoEvents()

            Threading.Thread.Sleep(5 * 1000)

            Application.DoEvents()
            Application.DoEvents()

        Catch ex As Exception
            Call AddListItem("ERROR: CreateAndInitDatabase_MapData: " & ex.Message, Icons.icoError)
        End Try

    End Sub

    ''' <summary>
    ''' Same shape as CreateAndInitDatabase_MapData, plus one table that the reference probe reads
    ''' to confirm the step.
    ''' </summary>
    Private Sub CreateAndInitDatabase_MultiBaseCS_Referenz()
        Dim oConn As SqlClient.SqlConnection
        Dim oCmd As SqlClient.SqlCommand
        Dim iCount As Integer

        Try

            ' Returning early when the probe already succeeds keeps a repeated call from trying to
            ' create objects that exist.
            If IsDataBaseInstalled_MultiBaseCS_Referenz(False) = True Then
                Exit Sub
            End If

            Application.DoEvents()
            Application.DoEvents()

            oConn = ConnectDatabase(Database.Master, True, False)
            If oConn Is Nothing Then
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Referenz: Es konnte keine Verbindung zur Instanz hergestellt werden.", Icons.icoError)
                Exit Sub
            Else
                If oConn.State = ConnectionState.Closed Then
                    oConn.Open()
                End If
            End If

            ' ** Create Database
            Try
                oCmd = New SqlClient.SqlCommand("CREATE DATABASE MultiBaseCS_Referenz", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: IsDataBaseInstalled_MultiBaseCS_Referenz: CREATE DATABASE MultiBaseCS_Referenz: " & ex.Message, Icons.icoError)
            End Try

            Try
                oCmd = New SqlClient.SqlCommand("ALTER DATABASE MultiBaseCS_Referenz SET RECOVERY SIMPLE", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: IsDataBaseInstalled_MultiBaseCS_Referenz: ALTER DATABASE MultiBaseCS_Referenz SET RECOVERY SIMPLE: " & ex.Message, Icons.icoError)
            End Try

            ' *** Create SA-Login
            Try
                oCmd = New SqlClient.SqlCommand("SELECT COUNT(*) FROM sys.server_principals WHERE Name='MultiBaseCS_HomeUser'", oConn)
                oCmd.CommandTimeout = 500
                iCount = oCmd.ExecuteScalar
            Catch ex As Exception
                Call AddListItem("ERROR: IsDataBaseInstalled_MultiBaseCS_Referenz: SELECT COUNT(*) FROM sys.server_principals WHERE Name='MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try
            If iCount = 0 Then
                Try
                    oCmd = New SqlClient.SqlCommand("CREATE LOGIN MultiBaseCS_HomeUser WITH PASSWORD='PASSWORD_PLACEHOLDER'", oConn)
                    oCmd.ExecuteNonQuery()
                Catch ex As Exception
                    Call AddListItem("ERROR: IsDataBaseInstalled_MultiBaseCS_Referenz: CREATE LOGIN MultiBaseCS_HomeUser WITH PASSWORD='PASSWORD_PLACEHOLDER': " & ex.Message, Icons.icoError)
                End Try
                Try
                    oCmd = New SqlClient.SqlCommand("ALTER SERVER ROLE sysadmin ADD MEMBER MultiBaseCS_HomeUser", oConn)
                    oCmd.ExecuteNonQuery()
                Catch ex As Exception
                    Call AddListItem("ERROR: IsDataBaseInstalled_MultiBaseCS_Referenz: ALTER SERVER ROLE sysadmin ADD MEMBER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
                End Try
            End If

            Try
                oCmd = New SqlClient.SqlCommand("USE MultiBaseCS_Referenz", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: IsDataBaseInstalled_MultiBaseCS_Referenz: USE MultiBaseCS_Referenz: " & ex.Message, Icons.icoError)
            End Try

            ' *** Create Home-User
            Try
                oCmd = New SqlClient.SqlCommand("CREATE USER MultiBaseCS_HomeUser", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: IsDataBaseInstalled_MultiBaseCS_Referenz: CREATE USER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
            End Try
            Try
                oCmd = New SqlClient.SqlCommand("EXEC sp_addrolemember 'db_owner','MultiBaseCS_HomeUser'", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: IsDataBaseInstalled_MultiBaseCS_Referenz: EXEC sp_addrolemember 'db_owner','MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try

            ' *** Create a Table for Referenz
            Try
                ' This is the only table here. The probe selects from it after the role check, so
                ' its name must stay in step with IsDataBaseInstalled_MultiBaseCS_Referenz.
                oCmd = New SqlClient.SqlCommand("CREATE TABLE MultiBaseCS_Referenz (ID INT)", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: IsDataBaseInstalled_MultiBaseCS_Referenz: CREATE TABLE MultiBaseCS_Referenz (ID INT): " & ex.Message, Icons.icoError)
            End Try

            oConn.Close()

            Application.DoEvents()
            Threading.Thread.Sleep(5 * 1000)

            Application.DoEvents()
            Application.DoEvents()

        Catch ex As Exception
            Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Referenz: " & ex.Message, Icons.icoError)
        End Try

    End Sub

    ''' <summary>
    ''' Creates MultiBaseCS_Lizenz like the map routine: database, simple recovery, shared login if
    ''' absent, and user with db_owner. There is no table, which matches
    ''' IsDataBaseInstalled_MultiBaseCS_Lizenz testing only the role.
    ''' </summary>
    Private Sub CreateAndInitDatabase_MultiBaseCS_Lizenz()
        Dim oConn As SqlClient.SqlConnection
        Dim oCmd As SqlClient.SqlCommand
        Dim iCount As Integer

        Try
            ' The licence probe takes no LogError and writes nothing, so this early-exit check is
            ' silent.
            If IsDataBaseInstalled_MultiBaseCS_Lizenz() = True Then
                Exit Sub
            End If

            Application.DoEvents()
            Application.DoEvents()

            oConn = ConnectDatabase(Database.Master, True, False)
            If oConn Is Nothing Then
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Lizenz: Es konnte keine Verbindung zur Instanz hergestellt werden.", Icons.icoError)
                Exit Sub
            Else
                If oConn.State = ConnectionState.Closed Then
                    oConn.Open()
                End If
            End If

            ' ** Create Database
            Try
                oCmd = New SqlClient.SqlCommand("CREATE DATABASE MultiBaseCS_Lizenz", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Lizenz: CREATE DATABASE MultiBaseCS_Lizenz: " & ex.Message, Icons.icoError)
            End Try

            Try
                oCmd = New SqlClient.SqlCommand("ALTER DATABASE MultiBaseCS_Lizenz SET RECOVERY SIMPLE", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Lizenz: ALTER DATABASE MultiBaseCS_Lizenz SET RECOVERY SIMPLE: " & ex.Message, Icons.icoError)
            End Try

            ' *** Create SA-Login
            Try
                oCmd = New SqlClient.SqlCommand("SELECT COUNT(*) FROM sys.server_principals WHERE Name='MultiBaseCS_HomeUser'", oConn)
                oCmd.CommandTimeout = 500
                iCount = oCmd.ExecuteScalar
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Lizenz: SELECT COUNT(*) FROM sys.server_principals WHERE Name='MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try
            If iCount = 0 Then
                Try
                    oCmd = New SqlClient.SqlCommand("CREATE LOGIN MultiBaseCS_HomeUser WITH PASSWORD='PASSWORD_PLACEHOLDER'", oConn)
                    oCmd.ExecuteNonQuery()
                Catch ex As Exception
                    Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Lizenz: CREATE LOGIN MultiBaseCS_HomeUser WITH PASSWORD='PASSWORD_PLACEHOLDER': " & ex.Message, Icons.icoError)
                End Try
                Try
                    oCmd = New SqlClient.SqlCommand("ALTER SERVER ROLE sysadmin ADD MEMBER MultiBaseCS_HomeUser", oConn)
                    oCmd.ExecuteNonQuery()
                Catch ex As Exception
                    Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Lizenz: ALTER SERVER ROLE sysadmin ADD MEMBER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
                End Try
            End If

            Try
                oCmd = New SqlClient.SqlCommand("USE MultiBaseCS_Lizenz", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Lizenz: USE MultiBaseCS_Lizenz: " & ex.Message, Icons.icoError)
            End Try

            ' *** Create Home-User
            Try
                oCmd = New SqlClient.SqlCommand("CREATE USER MultiBaseCS_HomeUser", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Lizenz: CREATE USER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
            End Try
            Try
                oCmd = New SqlClient.SqlCommand("EXEC sp_addrolemember 'db_owner','MultiBaseCS_HomeUser'", oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Lizenz: EXEC sp_addrolemember 'db_owner','MultiBaseCS_HomeUser': " & ex.Message, Icons.icoError)
            End Try

            oConn.Close()

            Application.DoEvents()
            Application.DoEvents()

            Threading.Thread.Sleep(5 * 1000)

            Application.DoEvents()
            Application.DoEvents()

        Catch ex As Exception
            Call AddListItem("ERROR: CreateAndInitDatabase_MultiBaseCS_Lizenz: " & ex.Message, Icons.icoError)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the database named sDataBase with the backup InitialDataBase\&lt;name&gt;.bak
    ''' beside the executable. It asks the instance for its backup directory and data root through
    ''' xp_instance_regread, copies the backup into that directory and restores from the copy when
    ''' one exists. The database is set to single-user mode, restored WITH REPLACE with its files
    ''' moved into the DATA folder, and returned to multi-user mode. Its MultiBaseCS_HomeUser user
    ''' is then dropped and the copy deleted.
    ''' </summary>
    Private Sub RestoreDatabase(sDataBase As String)
        Dim sInitialDB As String
        Dim sBackUpPath As String = ""
        Dim sDataPath As String
        ' sDbName quotes the name as an identifier by doubling closing brackets, so A]B becomes
        ' [A]]B]. sDbText doubles single quotes for use inside string literals, so O'X becomes
        ' O''X.
        Dim sDbName As String = "[" & Replace(sDataBase, "]", "]]") & "]"
        Dim sDbText As String = Replace(sDataBase, "'", "''")

        Try
            sInitialDB = Path.GetDirectoryName(Application.ExecutablePath) & "\InitialDataBase\" & sDataBase & ".bak"
            ' Without the bundled backup file, the method lists an error and changes nothing.
            If File.Exists(sInitialDB) = False Then
                Call AddListItem("ERROR: RestoreDatabase: Die Wiederherstellungs-Datei konnte nicht gefunden werden.", Icons.icoError)
                Exit Sub
            End If

            Dim cData As SqlClient.SqlConnection = Me.ConnectDatabase(Database.Master, True, False)
            If cData Is Nothing Then
                Call AddListItem("ERROR: RestoreDatabase: Es konnte keine Verbindung zur Instanz hergestellt werden.", Icons.icoError)
                Exit Sub
            Else
                If cData.State = ConnectionState.Closed Then
                    cData.Open()
                End If
            End If

            Dim oDA As New SqlClient.SqlDataAdapter
            Dim oCmd As New SqlClient.SqlCommand("EXEC master.dbo.xp_instance_regread N'HKEY_LOCAL_MACHINE', N'Software\Microsoft\MSSQLServer\MSSQLServer', N'BackupDirectory'", cData)
            oCmd.CommandTimeout = 500
            oDA.SelectCommand = oCmd
            Dim ds As New DataSet
            oDA.Fill(ds)
            oDA.Dispose()
            ' xp_instance_regread returns the registry value in a column named Data, taken here
            ' from the first row and trimmed. The same adapter object is reused for the second
            ' query.
            sBackUpPath = ds.Tables(0).Rows(0).Item("Data").ToString.Trim
            oCmd = New SqlClient.SqlCommand("EXEC master.dbo.xp_instance_regread N'HKEY_LOCAL_MACHINE', N'Software\Microsoft\MSSQLServer\Setup', N'SQLDataRoot'", cData)
            oCmd.CommandTimeout = 500
            oDA.SelectCommand = oCmd
            ds = New DataSet
            oDA.Fill(ds)
            oDA.Dispose()
            ' DATA is appended to the instance root, so a root of D:\Sql\Inst gives
            ' D:\Sql\Inst\DATA as the target folder for the .mdf and .ldf files.
            sDataPath = ds.Tables(0).Rows(0).Item("Data").ToString.Trim & "\DATA"

            ' Any older copy with the same file name in the backup directory is deleted first,
            ' because File.Copy without overwrite throws when the target exists. The restore then
            ' reads from the copy whenever the copy exists.
            If sBackUpPath <> "" Then
                If File.Exists(sBackUpPath & "\" & sDataBase & ".bak") = True Then
                    File.Delete(sBackUpPath & "\" & sDataBase & ".bak")
                End If
                File.Copy(sInitialDB, sBackUpPath & "\" & sDataBase & ".bak")
                If File.Exists(sBackUpPath & "\" & sDataBase & ".bak") = True Then
                    sInitialDB = sBackUpPath & "\" & sDataBase & ".bak"
                End If
            End If

            ' USE master ensures the session is not inside the database being restored.
            oCmd = New SqlClient.SqlCommand("USE master", cData)
            oCmd.CommandTimeout = 500
            oCmd.ExecuteNonQuery()

            ' ROLLBACK IMMEDIATE rolls back and disconnects other sessions so that RESTORE can get
            ' exclusive access. If the database does not exist yet, this statement throws and the
            ' outer Catch ends the method, so only an existing database is replaced.
            oCmd = New SqlClient.SqlCommand("ALTER DATABASE " & sDbName & " SET Single_User WITH Rollback Immediate", cData)
            oCmd.CommandTimeout = 500
            oCmd.ExecuteNonQuery()

            If File.Exists(sInitialDB) = True Then
                ' The MOVE clauses require the backup's logical file names to be the database name
                ' and the name plus _log. A database X thus lands as DATA\X.mdf and
                ' DATA\X_log.ldf.
                oCmd = New SqlClient.SqlCommand("RESTORE DATABASE " & sDbName & " FROM DISK='" & Replace(sInitialDB, "'", "''") & "' WITH REPLACE, MOVE '" & sDbText & "' TO '" & Replace(sDataPath, "'", "''") & "\" & sDbText & ".mdf', MOVE '" & sDbText & "_log' TO '" & Replace(sDataPath, "'", "''") & "\" & sDbText & "_log.ldf'", cData)
            Else
                oCmd = New SqlClient.SqlCommand("RESTORE DATABASE " & sDbName & " FROM DISK='" & Replace(sInitialDB, "'", "''") & "' WITH REPLACE, MOVE '" & sDbText & "' TO '" & Replace(sDataPath, "'", "''") & "\" & sDbText & ".mdf', MOVE '" & sDbText & "_log' TO '" & Replace(sDataPath, "'", "''") & "\" & sDbText & "_log.ldf'", cData)
            End If
            oCmd.CommandTimeout = 500
            oCmd.ExecuteNonQuery()

            oCmd = New SqlClient.SqlCommand("ALTER DATABASE " & sDbName & " SET Multi_User", cData)
            oCmd.CommandTimeout = 500
            oCmd.ExecuteNonQuery()

            ' Switching into the restored database lets DROP USER act on the user carried in the
            ' backup. A failure there, such as no such user, is listed and the cleanup still runs.
            oCmd = New SqlClient.SqlCommand("USE " & sDbName, cData)
            oCmd.CommandTimeout = 500
            oCmd.ExecuteNonQuery()

            Try
                oCmd = New SqlClient.SqlCommand("DROP USER MultiBaseCS_HomeUser", cData)
                oCmd.CommandTimeout = 500
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                Call AddListItem("ERROR: RestoreDatabase: " & "DROP USER MultiBaseCS_HomeUser: " & ex.Message, Icons.icoError)
            End Try

            ' Removes the temporary copy made in the backup directory.
            If File.Exists(sBackUpPath & "\" & sDataBase & ".bak") = True Then
                File.Delete(sBackUpPath & "\" & sDataBase & ".bak")
            End If

        Catch ex As Exception
            Call AddListItem("ERROR: RestoreDatabase: " & ex.Message, Icons.icoError)
        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' The instance counts as installed when ConnectDatabase can open and close an SA connection to
    ''' master; no query is run. LogError decides whether a connection error is listed.
    ''' </summary>
    Private Function IsInstanceInstalled(LogError As Boolean) As Boolean
        Dim oConn As SqlClient.SqlConnection

        Try
            oConn = ConnectDatabase(Database.Master, True, LogError)
            If oConn Is Nothing Then
                Return False
            End If

            Return True

        Catch ex As Exception
            Call AddListItem("ERROR: IsInstanceInstalled: " & ex.Message, Icons.icoError)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Probes the Home database by logging in as MultiBaseCS_HomeUser instead of SA, so it also
    ''' confirms the login, the database user and the db_owner role. ExecuteScalar on each SELECT *
    ''' throws when a table is missing or unreadable, and the Catch turns that into False. An empty
    ''' table passes. This Catch logs whatever LogError says; the flag only governs ConnectDatabase.
    ''' </summary>
    Public Function IsDataBaseInstalled_MultiBaseCS(LogError As Boolean) As Boolean
        Dim hConn As SqlClient.SqlConnection

        Try
            hConn = Me.ConnectDatabase(Database.MultiBaseCS, False, LogError)
            If hConn Is Nothing Then
                Return False
            End If

            ' ConnectDatabase returns the connection closed, so it is opened again here. The
            ' Finally block closes it on every path.
            hConn.Open()

            ' IS_ROLEMEMBER returns 1 or 0 for the current user. A NULL result makes CBool throw,
            ' which also ends in False.
            Dim hCmd As New SqlClient.SqlCommand("USE MultiBaseCS_Home; SELECT IS_ROLEMEMBER('db_owner')", hConn)
            hCmd.CommandTimeout = 500

            If CBool(hCmd.ExecuteScalar) = False Then
                Return False
            End If

            hCmd = New SqlClient.SqlCommand("USE MultiBaseCS_Home; SELECT * FROM MultiBaseCS", hConn)
            hCmd.CommandTimeout = 500
            hCmd.ExecuteScalar()

            hCmd = New SqlClient.SqlCommand("USE MultiBaseCS_Home; SELECT * FROM MultiBaseCS_Home", hConn)
            hCmd.CommandTimeout = 500
            hCmd.ExecuteScalar()

            Return True

        Catch ex As Exception
            Call AddListItem("ERROR: IsDataBaseInstalled_MultiBaseCS: " & ex.Message, Icons.icoError)
            Return False
        Finally
            If hConn IsNot Nothing Then hConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same probe as for Home, run against MultiBaseCS_BirdBaseBeringer and its tables MultiBaseCS
    ''' and MultiBaseCS_Home. Its Catch also logs regardless of LogError.
    ''' </summary>
    Public Function IsDataBaseInstalled_MultiBaseCS_Beringer(LogError As Boolean) As Boolean
        Dim hConn As SqlClient.SqlConnection

        Try
            hConn = Me.ConnectDatabase(Database.MultiBaseCS_Beringer, False, LogError)
            If hConn Is Nothing Then
                Return False
            End If

            hConn.Open()

            Dim hCmd As New SqlClient.SqlCommand("USE MultiBaseCS_BirdBaseBeringer; SELECT IS_ROLEMEMBER('db_owner')", hConn)
            hCmd.CommandTimeout = 500
            If CBool(hCmd.ExecuteScalar) = False Then
                Return False
            End If

            hCmd = New SqlClient.SqlCommand("USE MultiBaseCS_BirdBaseBeringer; SELECT * FROM MultiBaseCS", hConn)
            hCmd.CommandTimeout = 500
            hCmd.ExecuteScalar()

            hCmd = New SqlClient.SqlCommand("USE MultiBaseCS_BirdBaseBeringer; SELECT * FROM MultiBaseCS_Home", hConn)
            hCmd.CommandTimeout = 500
            hCmd.ExecuteScalar()

            Return True

        Catch ex As Exception
            Call AddListItem("ERROR: IsDataBaseInstalled_Beringer: " & ex.Message, Icons.icoError)
            Return False
        Finally
            If hConn IsNot Nothing Then hConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Licence probe: a successful login as the shared user plus db_owner membership is enough, and
    ''' no table is read. It never writes to the list, since ConnectDatabase gets LogError False and
    ''' the Catch is silent.
    ''' </summary>
    Public Function IsDataBaseInstalled_MultiBaseCS_Lizenz() As Boolean
        Dim hConn As SqlClient.SqlConnection

        Try
            hConn = Me.ConnectDatabase(Database.MultiBaseCS_Lizenz, False, False)
            If hConn Is Nothing Then
                Return False
            End If

            hConn.Open()

            Dim hCmd As New SqlClient.SqlCommand("USE MultiBaseCS_Lizenz; SELECT IS_ROLEMEMBER('db_owner')", hConn)
            hCmd.CommandTimeout = 500
            If CBool(hCmd.ExecuteScalar) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            Return False
        Finally
            If hConn IsNot Nothing Then hConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reference probe: a role check plus a read of table MultiBaseCS_Referenz. Its Catch is
    ''' silent, so with LogError False nothing is listed at all.
    ''' </summary>
    Public Function IsDataBaseInstalled_MultiBaseCS_Referenz(LogError As Boolean) As Boolean
        Dim hConn As SqlClient.SqlConnection

        Try
            hConn = Me.ConnectDatabase(Database.MultiBaseCS_Referenz, False, LogError)
            If hConn Is Nothing Then
                Return False
            End If

            hConn.Open()

            Dim hCmd As New SqlClient.SqlCommand("USE MultiBaseCS_Referenz; SELECT IS_ROLEMEMBER('db_owner')", hConn)
            hCmd.CommandTimeout = 500
            If CBool(hCmd.ExecuteScalar) = False Then
                Return False
            End If

            hCmd = New SqlClient.SqlCommand("USE MultiBaseCS_Referenz; SELECT * FROM MultiBaseCS_Referenz", hConn)
            hCmd.CommandTimeout = 500
            hCmd.ExecuteScalar()

            Return True

        Catch ex As Exception
            Return False
        Finally
            If hConn IsNot Nothing Then hConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the Install value of the v3.5 setup key as text. A missing key or value fails the
    ''' IsNumeric test and gives False. Any value of 1 or more counts as installed.
    ''' </summary>
    Public Function IsFramework35Installed() As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sPath As String
        Dim sReleaseNr As String = ""

        sPath = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.5"

        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
        If regKey IsNot Nothing Then
            If regKey.GetValue("Install") IsNot Nothing Then
                sReleaseNr = regKey.GetValue("Install")
            End If
        End If
        If IsNumeric(sReleaseNr) = True AndAlso CType(sReleaseNr, Integer) >= 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same scheme using the Release value of the v4 Full key: 528040 or more passes, so 528040
    ''' passes and 500000 fails.
    ''' </summary>
    Public Function IsFramework48Installed() As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sPath As String
        Dim sReleaseNr As String = ""

        sPath = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full"

        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
        If regKey IsNot Nothing Then
            If regKey.GetValue("Release") IsNot Nothing Then
                sReleaseNr = regKey.GetValue("Release")
            End If
        End If
        If IsNumeric(sReleaseNr) = True AndAlso CType(sReleaseNr, Integer) >= 528040 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads CurrentMajorVersionNumber from the Windows NT CurrentVersion key under the Wow6432Node
    ''' path and passes for 10 or more. A missing key or value gives False, which CheckWork treats
    ''' as a blocker.
    ''' </summary>
    Public Function IsWindows10OrHigher() As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sPath As String
        Dim sReleaseNr As String = ""

        sPath = "SOFTWARE\Wow6432Node\Microsoft\Windows NT\CurrentVersion"

        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
        If regKey IsNot Nothing Then
            If regKey.GetValue("CurrentMajorVersionNumber") IsNot Nothing Then
                sReleaseNr = regKey.GetValue("CurrentMajorVersionNumber")
            End If
        End If
        If IsNumeric(sReleaseNr) = True AndAlso CType(sReleaseNr, Integer) >= 10 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Looks for any of fourteen registry keys: six App Paths entries for program editions and
    ''' eight keys under a vendor subkey of HKLM\SOFTWARE. The first key found returns True, so the
    ''' order does not change the result. ShowInfo adds a progress line and a one-second pause.
    ''' </summary>
    Public Function IsMultiBaseCSInstalled(ShowInfo As Boolean) As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sPath As String

        Try

            If ShowInfo = True Then
                Call AddListItem("Prüfe auf MultiBaseCS Programminstallation... Bitte warten...", Icons.icoGear)
                Application.DoEvents()
                System.Threading.Thread.Sleep(1000)
            End If
            Application.DoEvents()

            sPath = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MultiBaseCSHome"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MultiBaseCSPro"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MultiBaseCSServer"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MultiBaseCS4Server"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MultiBaseCS4Pro"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MultiBaseCS4Home"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\melrevik GmbH\UpdateManager\MultiBaseCS 4 Server"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\melrevik GmbH\UpdateManager\MultiBaseCS 4 Professional"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\melrevik GmbH\UpdateManager\MultiBaseCS 4 Home"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\melrevik GmbH\UpdateManager\MultiBaseCS 4 BirdBase"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\melrevik GmbH\UpdateManager\MultiBaseCS 5 Server"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\melrevik GmbH\UpdateManager\MultiBaseCS 5 Professional"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\melrevik GmbH\UpdateManager\MultiBaseCS 5 Home"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            sPath = "SOFTWARE\melrevik GmbH\UpdateManager\MultiBaseCS 5 BirdBase"
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath, False)
            If Not (regKey Is Nothing) Then Return True

            Return False

        Catch ex As Exception
            Call AddListItem("ERROR: IsMultiBaseCSInstalled: " & ex.Message, Icons.icoError)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the largest sector size that fsutil fsinfo sectorinfo reports for a drive, or 0 when
    ''' nothing matches or anything fails. Lines are matched on German labels: those starting with
    ''' Physische Bytes pro Sektor, and those containing both Bytes/Sektor and Dateisystem. The
    ''' number after the first colon is taken. Output in another language therefore yields 0, which
    ''' passes CheckWork's test for more than 4096.
    ''' </summary>
    Public Function GetSectorSize(DriveLetter As String) As Integer
        Dim cmd As New Process
        Dim line As String = ""
        Dim s As String = ""
        Dim iSize As Integer = 0
        Dim LocIndex As Integer = 0

        Try
            ' Normalises the argument to the X: form passed to fsutil, so C:\ becomes C: and C
            ' becomes C:.
            If DriveLetter.EndsWith("\") = True Then
                DriveLetter = DriveLetter.Substring(0, DriveLetter.Length - 1).Trim
            End If
            If DriveLetter.EndsWith(":") = False Then
                DriveLetter = DriveLetter & ":"
            End If

            With cmd.StartInfo
                .FileName = "cmd.exe"
                .CreateNoWindow = True
                .RedirectStandardInput = True
                .RedirectStandardOutput = True
                .RedirectStandardError = True
                .UseShellExecute = False
            End With

            cmd.Start()
            cmd.StandardInput.WriteLine("fsutil fsinfo sectorinfo " & DriveLetter)
            ' Closing standard input makes cmd.exe exit after this one command. ReadLine then
            ' eventually returns Nothing and ends the loop below.
            cmd.StandardInput.Close()

            Do While True
                line = cmd.StandardOutput.ReadLine()
                If line Is Nothing Then
                    Exit Do
                End If
                If line.ToLower.StartsWith("Physische Bytes pro Sektor".ToLower) = True Then
                    LocIndex = line.IndexOf(":")
                    ' Suppose the text after the first colon is 4096: s becomes 4096. iSize keeps
                    ' the maximum over all matching lines, so a line with 512 followed by one with
                    ' 4096 yields 4096.
                    s = line.Substring(LocIndex + 1).Trim
                    If IsNumeric(s) = True Then
                        If CInt(s) > iSize Then
                            iSize = CInt(s)
                        End If
                    End If
                ElseIf line.ToLower.Contains("Bytes/Sektor".ToLower) = True Then
                    If line.ToLower.Contains("Dateisystem".ToLower) = True Then
                        LocIndex = line.IndexOf(":")
                        s = line.Substring(LocIndex + 1).Trim
                        If IsNumeric(s) = True Then
                            If CInt(s) > iSize Then
                                iSize = CInt(s)
                            End If
                        End If
                    End If
                End If
            Loop

            cmd.WaitForExit()
            cmd.Close()

            Return iSize

        Catch ex As Exception
            Return 0
        End Try

    End Function


    ''' <summary>
    ''' Tries the registry keys SOFTWARE\Microsoft\PowerShell\1 through \9 in turn and returns True
    ''' at the first whose Install value is 1. A key without that value gives Nothing, which
    ''' converts to 0, so the loop moves on. If no key matches, the result is False.
    ''' </summary>
    Public Function IsPowerShellInstalled(ShowInfo As Boolean) As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sSubKey As String
        Dim iVer As Integer = 1
        Dim iInstall As Integer

        Try

            If ShowInfo = True Then
                Call AddListItem("Prüfe auf Windows PowerShell-Installation... Bitte warten...", Icons.icoGear)
                Threading.Thread.Sleep(500)
            End If

            Do
                sSubKey = "SOFTWARE\Microsoft\PowerShell\" & iVer
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sSubKey, True)
                If regKey IsNot Nothing Then
                    iInstall = regKey.GetValue("Install")
                    regKey.Close()
                    If iInstall = 1 Then
                        Return True
                    End If
                End If
                iVer = iVer + 1
            Loop Until iVer > 9

            Return False

        Catch ex As Exception
            Call AddListItem("ERROR: IsPowerShellInstalled: " & ex.Message, Icons.icoError)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Map probe: a login as the shared user and a db_owner check, with no table read. The Catch is
    ''' silent, so only connection errors can be listed, and only with LogError True.
    ''' </summary>
    Public Function IsDataBaseInstalled_MapData(LogError As Boolean) As Boolean
        Dim hConn As SqlClient.SqlConnection

        Try
            hConn = Me.ConnectDatabase(Database.MapData, False, LogError)
            If hConn Is Nothing Then
                Return False
            End If

            hConn.Open()

            Dim hCmd As New SqlClient.SqlCommand("USE MultiBaseCS_MapData; SELECT IS_ROLEMEMBER('db_owner')", hConn)
            hCmd.CommandTimeout = 500

            If CBool(hCmd.ExecuteScalar) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            Return False
        Finally
            If hConn IsNot Nothing Then hConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds a SQL-authenticated connection string for the named instance MultiBaseCS on
    ''' localhost, test-opens it and returns it closed, so callers must call Open themselves;
    ''' connection pooling can make that second open cheap. Master uses SA; the other databases use
    ''' SA or the shared MultiBaseCS_HomeUser, depending on ConnectAsSA. Any failure returns
    ''' Nothing. These passwords must match the ones given to setup and to CREATE LOGIN.
    ''' </summary>
    Private Function ConnectDatabase(ToDataBase As Database, ConnectAsSA As Boolean, LogError As Boolean) As SqlClient.SqlConnection
        Dim cs As New SqlClient.SqlConnectionStringBuilder
        Dim sConnect As String = ""

        Try
            With cs
                .DataSource = "localhost\MultiBaseCS"
                Select Case ToDataBase
                    Case Database.Master
                        .InitialCatalog = "master"
                        .IntegratedSecurity = False
                        .UserID = "SA"
                        .Password = "PASSWORD_PLACEHOLDER"
                    Case Database.MultiBaseCS
                        If ConnectAsSA = True Then
                            .InitialCatalog = "MultiBaseCS_Home"
                            .IntegratedSecurity = False
                            .UserID = "SA"
                            .Password = "PASSWORD_PLACEHOLDER"
                        Else
                            .InitialCatalog = "MultiBaseCS_Home"
                            .IntegratedSecurity = False
                            .UserID = "MultiBaseCS_HomeUser"
                            .Password = "PASSWORD_PLACEHOLDER"
                        End If
                    Case Database.MultiBaseCS_Beringer
                        If ConnectAsSA = True Then
                            .InitialCatalog = "MultiBaseCS_BirdBaseBeringer"
                            .IntegratedSecurity = False
                            .UserID = "SA"
                            .Password = "PASSWORD_PLACEHOLDER"
                        Else
                            .InitialCatalog = "MultiBaseCS_BirdBaseBeringer"
                            .IntegratedSecurity = False
                            .UserID = "MultiBaseCS_HomeUser"
                            .Password = "PASSWORD_PLACEHOLDER"
                        End If
                    Case Database.MapData
                        If ConnectAsSA = True Then
                            .InitialCatalog = "MultiBaseCS_MapData"
                            .IntegratedSecurity = False
                            .UserID = "SA"
                            .Password = "PASSWORD_PLACEHOLDER"
                        Else
                            .InitialCatalog = "MultiBaseCS_MapData"
                            .IntegratedSecurity = False
                            .UserID = "MultiBaseCS_HomeUser"
                            .Password = "PASSWORD_PLACEHOLDER"
                        End If
                    Case Database.MultiBaseCS_Referenz
                        If ConnectAsSA = True Then
                            .InitialCatalog = "MultiBaseCS_Referenz"
                            .IntegratedSecurity = False
                            .UserID = "SA"
                            .Password = "PASSWORD_PLACEHOLDER"
                        Else
                            .InitialCatalog = "MultiBaseCS_Referenz"
                            .IntegratedSecurity = False
                            .UserID = "MultiBaseCS_HomeUser"
                            .Password = "PASSWORD_PLACEHOLDER"
                        End If
                    Case Database.MultiBaseCS_Lizenz
                        If ConnectAsSA = True Then
                            .InitialCatalog = "MultiBaseCS_Lizenz"
                            .IntegratedSecurity = False
                            .UserID = "SA"
                            .Password = "PASSWORD_PLACEHOLDER"
                        Else
                            .InitialCatalog = "MultiBaseCS_Lizenz"
                            .IntegratedSecurity = False
                            .UserID = "MultiBaseCS_HomeUser"
                            .Password = "PASSWORD_PLACEHOLDER"
                        End If
                End Select
            End With
            sConnect = cs.ConnectionString

            Dim SQLConnect As New SqlClient.SqlConnection(sConnect)
            SQLConnect.Open()
            SQLConnect.Close()
            Return SQLConnect

        Catch ex As Exception
            If LogError = True Then
                ' Every occurrence of the password text in the connection string is replaced with
                ' *** before the string is listed.
                Call AddListItem("ERROR: ConnectDatabase: " & ex.Message & ", Connection-String: " & Replace(sConnect, cs.Password, "***"), Icons.icoError)
            End If
            Return Nothing
        End Try

    End Function

#Region "Parameters Checken"

    ''' <summary>
    ''' This runs the prerequisite checks in a fixed order and stops at the first blocker. It then
    ''' finds the first missing part of the installation (instance, Home, Beringer, Referenz, Lizenz,
    ''' map data), puts the matching WorkMode into cmdStart.Tag and returns. Clicking the button runs
    ''' DoWork from that step onward.
    ''' </summary>
    Private Sub CheckWork()
        Dim sName As String = ""
        Dim bErr As Boolean = False

        Try

            ' Tag starts as Close, so any early exit below leaves a Schließen button that ends the
            ' program, while the reason stays visible in the list.
            Me.lstEvents.Items.Clear()
            Me.Cursor = Cursors.WaitCursor
            Me.UseWaitCursor = True
            Application.DoEvents()
            With Me.cmdStart
                .Enabled = False
                .Tag = CType(WorkMode.Close, Integer)
            End With
            Call SetButtonText()

            If Me.IsWindows10OrHigher() = False Then
                Call AddListItem("Windows 10/11 ist nicht vorhanden.", Icons.icoError)
                Me.cmdStart.Enabled = True
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Exit Sub
            Else
                Call AddListItem("Windows 10/11 ist vorhanden.", Icons.icoOK)
            End If

            ' A 32-bit result stops here and lists where the component for 32-bit systems can be
            ' downloaded.
            If Me.Is64BitOS = False Then
                Call AddListItem("32-Bit Betriebssystem vorhanden", Icons.icoError)
                Call AddListItem("Diese Datenbankkomponente kann auf Ihrem Betriebssystem nicht ausgeführt werden.", Icons.icoError)
                Call AddListItem("Bitte verwenden Sie die Datenbankkomponente für 32-Bit Betriebssysteme.", Icons.icoError)
                Call AddListItem("Den Download finden Sie unter folgendem Link: " & cSQLServer2014EXP_x32_Link, Icons.icoError)
                Me.cmdStart.Enabled = True
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Exit Sub
            Else
                Call AddListItem("64-Bit Betriebssystem vorhanden.", Icons.icoOK)
            End If

            ' Both framework checks run before bErr is tested, so a user missing both sees both
            ' lines at once.
            If IsFramework35Installed() = False Then
                Call AddListItem("Microsoft .net Framework 3.5 ist nicht vorhanden.", Icons.icoError)
                bErr = True
            Else
                Call AddListItem("Microsoft .net Framework 3.5 ist vorhanden.", Icons.icoOK)
            End If

            If IsFramework48Installed() = False Then
                Call AddListItem("Microsoft .net Framework 4.8 ist nicht vorhanden.", Icons.icoError)
                bErr = True
            Else
                Call AddListItem("Microsoft .net Framework 4.8 ist vorhanden.", Icons.icoOK)
            End If

            If bErr = True Then
                Me.cmdStart.Enabled = True
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Exit Sub
            End If

            If IsMultiBaseCSInstalled(True) = False Then
                Call AddListItem("MultiBaseCS Installation ist nicht vorhanden.", Icons.icoError)
                ' Button2 makes No the default, so pressing Enter cancels. Only an explicit Yes
                ' continues when no installed edition is found.
                If MessageBox.Show("Es wird empfohlen, zunächst eine der MultiBaseCS Programm-Editionen zu installieren." & ControlChars.CrLf & ControlChars.CrLf & "Dadurch werden notwendige Komponenten für diese Datenbankinstallation geprüft und bei Bedarf installiert." & ControlChars.CrLf & ControlChars.CrLf & "Möchten Sie das Datenbanksetup trotzdem fortsetzen?", "MultiBaseCS", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                    Me.cmdStart.Enabled = True
                    Me.Cursor = Cursors.Default
                    Me.UseWaitCursor = False
                    Application.DoEvents()
                    Exit Sub
                End If
            Else
                Call AddListItem("MultiBaseCS Installation ist vorhanden.", Icons.icoOK)
            End If

            ' PowerShell is a hard requirement here: a message box explains it and the checks
            ' stop.
            If IsPowerShellInstalled(True) = False Then
                Call AddListItem("Windows PowerShell-Installation ist nicht vorhanden.", Icons.icoError)
                MessageBox.Show("Windows PowerShell ist auf Ihrem Computer noch nicht installiert." & ControlChars.CrLf & ControlChars.CrLf & "Bitte installieren Sie zunächst Windows PowerShell, bevor Sie die Installation der MultiBaseCS Datenbankkomponente fortsetzen.", "MultiBaseCS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.cmdStart.Enabled = True
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Exit Sub
            Else
                Call AddListItem("Windows PowerShell-Installation ist vorhanden.", Icons.icoOK)
            End If

            ' CheckAndReplaceRegKey may change the locale and set _MustRestart. Together with a
            ' pending Windows restart, this stops the checks unless the user has already chosen to
            ' ignore restarts.
            Call CheckAndReplaceRegKey()

            If (_MustRestart = True OrElse RestartPending = True) AndAlso _IgnoreMustRestart = False Then
                Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                Me.cmdStart.Enabled = True
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Exit Sub
            End If

            ' GetSectorSize returns 0 when it cannot parse the fsutil output, so the check passes
            ' in that case. Only sizes above 4096 bytes, such as 8192, lead to the prompt.
            If GetSectorSize("C:") > 4096 Then
                Call AddListItem("Die Sektorengröße der Festplatte C: ist größer als 4.096 Bytes.", Icons.icoError)
                If MessageBox.Show("Die Sektorengröße der Festplatte C: ist größer als 4.096 Bytes." & ControlChars.CrLf & ControlChars.CrLf & "Damit der SQL-Server problemlos betrieben werden kann, darf die Sektorengröße maximal 4.096 Bytes betragen." & ControlChars.CrLf & ControlChars.CrLf & "Die Sektorengröße kann durch eine Anpassung in der Windows Registry auf einen entsprechenden Wert angepasst werden." & ControlChars.CrLf & ControlChars.CrLf & "Soll diese Anpassung vorgenommen werden?", "MultiBaseCS", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes Then
                    Call AddListItem("Das Setup wurde abgebrochen.", Icons.icoError)
                    Me.cmdStart.Enabled = True
                    Me.Cursor = Cursors.Default
                    Me.UseWaitCursor = False
                    Application.DoEvents()
                    Exit Sub
                Else
                    ' CreateSubKey makes sure the Device key exists before SetValue writes the
                    ' two-entry multi-string value. Writing under HKLM needs administrator rights,
                    ' and a failure lands in the outer Catch.
                    My.Computer.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\stornvme\Parameters\Device")
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\stornvme\Parameters\Device", "ForcedPhysicalSectorSizeInBytes", New String() {"*", "4095"}, Microsoft.Win32.RegistryValueKind.MultiString)
                    If MessageBox.Show("Nach dem Aktualisieren der Einstellungen in der Windows Registry ist ein Neustart des Rechners notwendig." & ControlChars.CrLf & ControlChars.CrLf & "Möchten Sie den Rechner jetzt neu starten?", "MultiBaseCS", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                        ' The /f switch forces running applications to close and /t 0 removes the
                        ' delay. The command is fed to a hidden cmd.exe through standard input,
                        ' and the code then waits for cmd to exit.
                        Dim sCmd As String = "shutdown /r /f /t 0"
                        Dim psi As New ProcessStartInfo With {
                                .FileName = "cmd.exe",
                                .RedirectStandardInput = True,
                                .RedirectStandardOutput = True,
                                .RedirectStandardError = True,
                                .UseShellExecute = False,
                                .CreateNoWindow = True
                            }
                        Dim p As New Process With {
                                .StartInfo = psi
                            }
                        p.Start()
                        p.StandardInput.WriteLine(sCmd)
                        p.StandardInput.Close()
                        p.WaitForExit()
                        p.Close()
                    End If
                    ' If the user postpones the reboot, the checks stop here with the registry
                    ' change already written and a restart warning in the list.
                    Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                    Me.cmdStart.Enabled = True
                    Me.Cursor = Cursors.Default
                    Me.UseWaitCursor = False
                    Application.DoEvents()
                    Exit Sub
                End If
            End If

            Call AddListItem("Ihre Systemkonfiguration wird geprüft... Bitte warten...", Icons.icoGear)

            If RestartPending = True AndAlso _IgnoreMustRestart = False Then
                Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                Me.cmdStart.Enabled = True
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Exit Sub
            End If

            ' From here on, each component is probed in the order DoWork installs them. The first
            ' one missing becomes the Tag, so a click starts the chain exactly there.
            If IsInstanceInstalled(False) = False Then

                ' The instance step is offered only when setup.exe exists in the bundled folder;
                ' otherwise the user is told to download the component again.
                ' ConfigurationFile.ini is checked later, by InstallInstance.
                If IO.File.Exists(System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\" & cSQLServer2022EXP_x64 & "\setup.exe") = True Then
                    sName = "Microsoft SQL Server 2022 Express (x64)"
                Else
                    Call AddListItem("Die Installationskomponenten für den Microsoft SQL Server sind nicht vorhanden.", Icons.icoError)
                    Call AddListItem("Bitte laden Sie die MultiBaseCS Datenbankkomponente erneut", Icons.icoError)
                    Call AddListItem("von der Internetseite www.downloads.example herunter.", Icons.icoError)
                    Me.cmdStart.Enabled = True
                    Me.Cursor = Cursors.Default
                    Me.UseWaitCursor = False
                    Application.DoEvents()
                    Exit Sub
                End If

                Call AddListItem("Die MultiBaseCS Serverinstanz ist nicht vorhanden. Starten Sie die Installation.", Icons.icoWarning)
                Call AddListItem("SQL Server-Version: " & sName, Icons.icoInfo)
                With Me.cmdStart
                    .Enabled = True
                    .Tag = CType(WorkMode.InstallInstance, Integer)
                End With
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Call SetButtonText()
                ' This warning is informational only. The button stays enabled, and a click then
                ' asks whether to continue despite the pending restart.
                If RestartPending = True AndAlso _IgnoreMustRestart = False Then
                    Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                End If
                Exit Sub
            Else
                Call AddListItem("Die MultiBaseCS Serverinstanz ist vorhanden.", Icons.icoOK)
            End If

            If IsDataBaseInstalled_MultiBaseCS(False) = False Then
                Call AddListItem("Die MultiBaseCS Home-Datenbank ist bisher nicht eingerichtet.", Icons.icoWarning)
                With Me.cmdStart
                    .Enabled = True
                    .Tag = CType(WorkMode.InstallDatabase, Integer)
                End With
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Call SetButtonText()
                If RestartPending = True AndAlso _IgnoreMustRestart = False Then
                    Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                End If
                Exit Sub
            Else
                Call AddListItem("Die MultiBaseCS Home-Datenbank ist eingerichtet.", Icons.icoOK)
            End If

            If IsDataBaseInstalled_MultiBaseCS_Beringer(False) = False Then
                Call AddListItem("Die MultiBaseCS Beringer-Datenbank ist bisher nicht eingerichtet.", Icons.icoWarning)
                With Me.cmdStart
                    .Enabled = True
                    .Tag = CType(WorkMode.InstallDatabaseBeringer, Integer)
                End With
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Call SetButtonText()
                If RestartPending = True AndAlso _IgnoreMustRestart = False Then
                    Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                End If
                Exit Sub
            Else
                Call AddListItem("Die MultiBaseCS Beringer-Datenbank ist eingerichtet.", Icons.icoOK)
            End If


            If IsDataBaseInstalled_MultiBaseCS_Referenz(False) = False Then
                Call AddListItem("Die MultiBaseCS Referenzdatenbank ist bisher nicht eingerichtet.", Icons.icoWarning)
                With Me.cmdStart
                    .Enabled = True
                    .Tag = CType(WorkMode.InstallDatabaseReferenz, Integer)
                End With
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Call SetButtonText()
                If RestartPending = True AndAlso _IgnoreMustRestart = False Then
                    Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                End If
                Exit Sub
            Else
                Call AddListItem("Die MultiBaseCS Referenzdatenbank ist eingerichtet.", Icons.icoOK)
            End If

            If IsDataBaseInstalled_MultiBaseCS_Lizenz() = False Then
                Call AddListItem("Die MultiBaseCS Lizenzdatenbank ist bisher nicht eingerichtet.", Icons.icoWarning)
                With Me.cmdStart
                    .Enabled = True
                    .Tag = CType(WorkMode.InstallDatabaseLizenz, Integer)
                End With
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Call SetButtonText()
                If RestartPending = True AndAlso _IgnoreMustRestart = False Then
                    Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                End If
                Exit Sub
            Else
                Call AddListItem("Die MultiBaseCS Lizenzdatenbank ist eingerichtet.", Icons.icoOK)
            End If

            If IsDataBaseInstalled_MapData(False) = False Then
                Call AddListItem("Die MultiBaseCS Kartendatenbank ist bisher nicht eingerichtet.", Icons.icoWarning)
                With Me.cmdStart
                    .Enabled = True
                    .Tag = CType(WorkMode.InstallDatabaseMap, Integer)
                End With
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                Application.DoEvents()
                Call SetButtonText()
                If RestartPending = True AndAlso _IgnoreMustRestart = False Then
                    Call AddListItem("Es ist ein Neustart erforderlich.", Icons.icoWarning)
                End If
                Exit Sub
            Else
                Call AddListItem("Die MultiBaseCS Kartendatenbank ist eingerichtet.", Icons.icoOK)
            End If

            ' Every probe passed, so only the Close step remains for the button.
            Call AddListItem("Die MultiBaseCS Datenbankkomponente wurde erfolgreich installiert.", Icons.icoOK)
            If IsMultiBaseCSInstalled(False) = False Then
                Call AddListItem("Sie können nun MultiBaseCS installieren.", Icons.icoOK)
            End If
            With Me.cmdStart
                .Enabled = True
                .Tag = CType(WorkMode.Close, Integer)
            End With
            Me.Cursor = Cursors.Default
            Me.UseWaitCursor = False
            Application.DoEvents()
            Call SetButtonText()
            Exit Sub

        Catch ex As Exception
            Call AddListItem("ERROR: CheckWork: " & ex.Message, Icons.icoError)

        End Try
        Exit Sub

    End Sub

#End Region

    ''' <summary>
    ''' Shown fires after the form is first displayed, so the window and its event list are visible
    ''' while CheckWork's blocking checks add lines. The single column is first sized 20 pixels
    ''' narrower than the list.
    ''' </summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.lstEvents.Columns.Item(0).Width = Me.lstEvents.Width - 20
        Call CheckWork()
    End Sub

#Region "ListView-Hilfsroutine"

    ''' <summary>
    ''' Appends one line with the given icon, using the same text as its tooltip, between
    ''' BeginUpdate and EndUpdate. It then processes pending messages, so the line paints even while
    ''' the caller keeps the UI thread busy. It returns False instead of throwing, so logging cannot
    ''' break the step that called it.
    ''' </summary>
    Private Function AddListItem(ByVal sText As String, ByVal Icon As Icons) As Boolean
        Dim LstItem As New ListViewItem

        Try
            Me.lstEvents.BeginUpdate()

            ' Add an item to a ListView control. 
            LstItem.Text = sText
            LstItem.ImageIndex = Icon
            LstItem.ToolTipText = sText

            Me.lstEvents.Items.Add(LstItem)
            ' Tooltips are switched on so that a line cut off by the column width, with wrapping
            ' turned off, can still be read in full.
            Me.lstEvents.ShowItemToolTips = True
            Me.lstEvents.LabelWrap = False

            Me.lstEvents.EndUpdate()
            Application.DoEvents()
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Keeps the single column 20 pixels narrower than the list whenever the list is resized,
    ''' matching the width set in frmMain_Shown.
    ''' </summary>
    Private Sub lstEvents_SizeChanged(sender As Object, e As EventArgs) Handles lstEvents.SizeChanged
        Me.lstEvents.Columns.Item(0).Width = Me.lstEvents.Width - 20
    End Sub

#End Region

End Class
