''' <summary>
''' Stand-in for the setup.exe of SQL Server 2022 Express. It reads INSTANCENAME from the file in
''' /ConfigurationFile, takes the SA password from /SAPWD, starts the instance (this program with
''' /INSTANCE) in the background with its output in a log file, writes the instance's process id
''' beside itself and returns once the instance answers. With /INSTANCE it is that instance.
''' </summary>
Module Setup

    Function Main(args As String()) As Integer
        Dim opts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each a As String In args
            Dim i As Integer = a.IndexOf("="c)
            If a.StartsWith("/") AndAlso i > 0 Then opts(a.Substring(1, i - 1)) = a.Substring(i + 1).Trim(""""c)
        Next
        Dim sSelf As String = Reflection.Assembly.GetEntryAssembly().Location
        Dim sDir As String = IO.Path.GetDirectoryName(sSelf)

        If opts.ContainsKey("INSTANCE") Then
            Dim log As New IO.StreamWriter(IO.Path.Combine(sDir, opts("INSTANCE") & ".log"), True) With {.AutoFlush = True}
            Console.SetOut(log)
            Console.SetError(log)
            Instance.Run(opts("INSTANCE"), opts("SAPWD"))
            Return 0
        End If

        If Not opts.ContainsKey("SAPWD") OrElse Not opts.ContainsKey("ConfigurationFile") Then
            Console.Error.WriteLine("setup: /SAPWD= and /ConfigurationFile= are required.")
            Return 1
        End If
        Dim sName As String = ""
        For Each sLine As String In IO.File.ReadAllLines(opts("ConfigurationFile"))
            Dim i As Integer = sLine.IndexOf("="c)
            If i > 0 AndAlso sLine.Substring(0, i).Trim.Equals("INSTANCENAME", StringComparison.OrdinalIgnoreCase) Then
                sName = sLine.Substring(i + 1).Trim.Trim(""""c)
            End If
        Next
        If sName = "" Then
            Console.Error.WriteLine("setup: the configuration file names no INSTANCENAME.")
            Return 1
        End If
        If Instance.Port(sName) > 0 Then
            Console.Error.WriteLine("setup: the instance " & sName & " is already installed.")
            Return 1
        End If

        Dim psi As New ProcessStartInfo(sSelf, "/INSTANCE=" & sName & " ""/SAPWD=" & opts("SAPWD") & """") With {
            .UseShellExecute = False,
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        Dim p As Process = Process.Start(psi)
        IO.File.WriteAllText(IO.Path.Combine(sDir, sName & ".pid"), p.Id.ToString)
        For i As Integer = 1 To 60
            If Instance.Port(sName) > 0 Then Return 0
            If p.HasExited Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Console.Error.WriteLine("setup: the instance " & sName & " did not start; see " & sName & ".log.")
        Return 1
    End Function

End Module
