<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: AssemblyFixture(GetType(Host))>

''' <summary>
''' The stand-in host as the tests arrange it: its registry (the seed, plus the state that each test
''' starts from), the SQL Server stand-in instance, and the form's own members.
''' </summary>
Public Class Host
    Implements IDisposable

    Public Const Exe As String = "MBCSDatabaseSetup.exe"
    Public Shared ReadOnly SetupFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SQLServer_Express_2022_x64_DEU")
    Private Shared ReadOnly PidFile As String = IO.Path.Combine(SetupFolder, "MULTIBASECS.pid")

    ''' <summary>Every test starts with the locale set, the main program present and no restart pending.</summary>
    Public Shared Sub Reset()
        Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "Locale", "00000407")
        Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\MultiBaseCSHome").Close()
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce", False)
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\stornvme", False)
        Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Updates", True).DeleteValue("UpdateExeVolatile", False)
        Environment.SetEnvironmentVariable("FSUTIL_QUEUE", Nothing)
    End Sub

    ''' <summary>Calls a member of the form, private ones too; an Integer stands for an enum value.</summary>
    Public Shared Function Run(f As frmMain, sName As String, ParamArray args As Object()) As Object
        Dim m As MethodInfo = GetType(frmMain).GetMethod(sName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        Dim p As ParameterInfo() = m.GetParameters()
        For i As Integer = 0 To args.Length - 1
            If p(i).ParameterType.IsEnum Then args(i) = [Enum].ToObject(p(i).ParameterType, args(i))
        Next
        Try
            Return m.Invoke(f, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Shared Function Lines(f As frmMain) As List(Of String)
        Return f.lstEvents.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList()
    End Function

    ''' <summary>A new, empty instance, started by the setup stand-in as InstallInstance starts it.</summary>
    Public Shared Sub StartInstance()
        StopInstance()
        Using p As Process = Process.Start(IO.Path.Combine(SetupFolder, "setup.exe"), "/SAPWD=PASSWORD_PLACEHOLDER /ConfigurationFile=" & IO.Path.Combine(SetupFolder, "ConfigurationFile.ini"))
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    Public Shared Sub StopInstance()
        If IO.File.Exists(PidFile) Then
            Try
                Using p As Process = Process.GetProcessById(CInt(IO.File.ReadAllText(PidFile)))
                    p.Kill()
                    p.WaitForExit()
                End Using
            Catch ex As ArgumentException
            End Try
            IO.File.Delete(PidFile)
        End If
        SqlClient.SqlConnection.ClearAllPools()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopInstance()
    End Sub

End Class

''' <summary>
''' Answers the message boxes that open on this thread, in turn, with the buttons named ("Yes",
''' "No", "OK"), and keeps their texts. A message box beyond those gets its last button.
''' </summary>
Public Class Prompts
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly _answers As Queue(Of String)
    Private ReadOnly _seen As New HashSet(Of Form)
    Private WithEvents _timer As New Timer With {.Interval = 200}

    Public Sub New(ParamArray answers As String())
        _answers = New Queue(Of String)(answers)
        _timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles _timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType().Name = "MessageBoxForm" AndAlso _seen.Add(f) Then
                Texts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                Dim buttons As List(Of Button) = f.Controls.OfType(Of Button).ToList()
                If _answers.Count > 0 Then
                    Dim sAnswer As String = _answers.Dequeue()
                    buttons.First(Function(b) b.Text = sAnswer).PerformClick()
                Else
                    buttons.Last().PerformClick()
                End If
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub

End Class
