Imports System.Net.Sockets

''' <summary>
''' A copy of the install folder (bin/) with a client and server tree beside it, for running the
''' service under mono-service and Updater.dll through Proxy.
''' </summary>
Friend Class InstallFolder
    Implements IDisposable

    ''' <summary>
    ''' The GUID in "N" format gives each instance its own root, so tests can run side by side;
    ''' every other path below sits under it.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "gu_inst_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Install As String = Root & "/inst/"
    Public ReadOnly Client As String = Root & "/tree\Gamma\Client\"
    Public ReadOnly Server As String = Root & "/tree\Server\"
    Public ReadOnly Updates As String = Root & "/upd\"
    Public ReadOnly Logs As String = Root & "/logs\"
    ''' <summary>
    ''' Set once in the constructor, either to the fixedPort argument or to a free port picked by
    ''' the system.
    ''' </summary>
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' StopService reads the service's process id from this file, and its absence means no service
    ''' was started.
    ''' </summary>
    Private ReadOnly lockFile As String = Root & "/service.lock"

    Public Sub New(Optional configure As Boolean = True, Optional fixedPort As Integer = 0)
        Directory.CreateDirectory(Install)
        ' Copies the built program from bin two levels above the test output, leaving out .pdb and
        ' .config files, so the service has no settings file unless configure writes one.
        Dim bin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../bin"))
        For Each f As String In Directory.GetFiles(bin)
            If Not f.EndsWith(".pdb") AndAlso Not f.EndsWith(".config") Then IO.File.Copy(f, Install & Path.GetFileName(f))
        Next
        ' Listening on port 0 lets the system choose a free port; the probe is stopped at once so
        ' that the service can bind it.
        Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Port = If(fixedPort = 0, CType(probe.LocalEndpoint, Net.IPEndPoint).Port, fixedPort)
        probe.Stop()
        For Each folder As String In {Updates, Logs, Root & "/crystal\Server\", Root & "/crystal\Client\", Server & "FRAMEWORK\EXE\", Server & "CONTAB\EXE\", Server & "CONTAB\RPT\SUB\", Server & "MAGAZ\"}
            Directory.CreateDirectory(folder)
        Next
        ' Each row is "name;folder", and ReadFromGammaModuleFile takes column 1, the folder name,
        ' by default.
        WriteFile(Server & "FRAMEWORK\EXE\Moduli.csv", "Contabilita;CONTAB" & vbCrLf & "Magazzino;MAGAZ" & vbCrLf)
        WriteFile(Server & "FRAMEWORK\EXE\landatia.ini", "[Setup]" & vbCrLf & "VersioneApp=01.02.00.0003" & vbCrLf & "[Directory]" & vbCrLf & "DirectorySource=S:\" & vbCrLf)
        WriteFile(Server & "CONTAB\EXE\conta.exe", "exe")
        WriteFile(Server & "CONTAB\RPT\SUB\conta.rpt", "rpt")
        WriteFile(Server & "MAGAZ\mag.txt", "mag")
        ' With configure False no settings file is written, so the first start of the service must
        ' create its defaults.
        If configure Then
            Dim settings As New MySettigns(Install & "GammaUpdaterService.exe.config") With {
                .IpClient = "127.0.0.1", .PortClient = Port.ToString(), .LogFilePath = Logs,
                .GammaClientPath = Client, .GammaServerPath = Server, .UpdtaterUpdatePath = Updates,
                .CrystalPathClient = Root & "/crystal\Client\", .CrystalPathServer = Root & "/crystal\Server\",
                .LandaTiaFileIniPath = "\FRAMEWORK\EXE\landatia.ini"}
            settings.WriteConfig()
        End If
    End Sub

    ''' <summary>
    ''' Puts copies of the files command B updates into UpdtaterUpdatePath, dated Newer.
    ''' </summary>
    Public Sub AddNewerUpdates()
        ' CHECKSETUP is written into Install first because it is one of SelfUpdateFiles, and the
        ' loop copies every one of them from Install.
        WriteFile(Install & "CHECKSETUP", "[CheckProcessiStd]" & vbCrLf)
        For Each name As String In SelfUpdateFiles
            IO.File.Copy(Install & name, Updates & name)
            ' Dating the copies Newer makes them newer than the installed files, and ServiceTests
            ' checks that the installed files carry this time after command B.
            IO.File.SetLastWriteTimeUtc(Updates & name, Newer)
        Next
    End Sub

    Public Shared ReadOnly SelfUpdateFiles As String() = {"Updater.dll", "GammaUpdater.exe", "Configurazione.exe", "CHECKSETUP"}
    Public Shared ReadOnly Newer As New Date(2030, 1, 1)

    Public Shared Sub WriteFile(file As String, text As String)
        IO.File.WriteAllText(file, text)
    End Sub

    ''' <summary>
    ''' A shell script that the update runs (ActiveX name, so ExecCmd starts it): the update lasts
    ''' that long.
    ''' </summary>
    Public Sub AddSlowFile(seconds As Integer)
        Dim script As String = Server & "CONTAB\EXE\fwuo_gammacheck.exe"
        ' The script only sleeps, so the step that runs it takes the given number of seconds;
        ' chmod gives it the execute bit, and WaitForExit makes sure the bit is set before the
        ' method returns.
        WriteFile(script, "#!/bin/sh" & vbLf & "sleep " & seconds & vbLf)
        Process.Start("chmod", "+x " & script.Replace("\", "/")).WaitForExit()
    End Sub

    Public Function LastLog() As String
        ' MaxFileName gives the last log of today before the first gap in the numbering; with logs
        ' 1, 2 and 4 this reads log 2.
        Return IO.File.ReadAllText(ConfigHelper.MaxFileName(Logs))
    End Function

    ''' <summary>
    ''' Polls every 200 ms for up to 15 s, then evaluates the condition once more, so the result is
    ''' true when it holds even at the deadline.
    ''' </summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Now.AddSeconds(15)
        While Not condition() AndAlso Now < deadline
            Threading.Thread.Sleep(200)
        End While
        Return condition()
    End Function

    Public Function AllLogs() As String
        Return String.Concat(Directory.GetFiles(Logs).Select(Function(f) IO.File.ReadAllText(f)))
    End Function

    Public Shared Function Listening(port As Integer) As Boolean
        ' /proc/net/tcp writes ports in hex; for example, port 8000 becomes ":1F40 00000000:0000
        ' 0A", which is a socket with that local port, a zero remote address and state 0A, meaning
        ' listening. Only the IPv4 table is read.
        Dim entry As String = String.Format(":{0:X4} 00000000:0000 0A", port)
        Return IO.File.ReadAllText("/proc/net/tcp").Contains(entry)
    End Function

    ''' <summary>
    ''' Starts the service as the README does, without a display, and waits until it listens.
    ''' </summary>
    Public Sub StartService(Optional listenPort As Integer = 0)
        Dim psi As New ProcessStartInfo("mono-service", "-d:" & Install & " -l:" & lockFile & " GammaUpdaterService.exe") With {.UseShellExecute = False, .WorkingDirectory = Install}
        psi.EnvironmentVariables.Remove("DISPLAY")
        ' WaitForExit waits only for the mono-service command, so readiness is then judged by
        ' polling the port.
        Process.Start(psi).WaitForExit()
        Dim deadline As Date = Now.AddSeconds(20)
        ' listenPort lets a test wait on a port other than Port, such as 8000 when no settings
        ' were written.
        While Not Listening(If(listenPort = 0, Port, listenPort))
            If Now > deadline Then Throw New TimeoutException("the service does not listen")
            Threading.Thread.Sleep(100)
        End While
    End Sub

    Public Sub StopService()
        If Not IO.File.Exists(lockFile) Then Return
        Dim pid As Integer = Integer.Parse(IO.File.ReadAllText(lockFile).Trim())
        ' kill sends its default signal; the loop then waits up to 10 s for /proc/<pid> to
        ' disappear, so Dispose does not delete Root while the service is still running.
        Process.Start("kill", pid.ToString()).WaitForExit()
        Dim deadline As Date = Now.AddSeconds(10)
        While Directory.Exists("/proc/" & pid) AndAlso Now < deadline
            Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Sends a command and gathers the replies until the service closes the connection or
    ''' nothing more comes within the wait.
    ''' </summary>
    Public Function Send(command As String, Optional waitSeconds As Integer = 30, Optional onConnect As Action = Nothing) As String
        Using tcp As New TcpClient("127.0.0.1", Port)
            Dim stream As NetworkStream = tcp.GetStream()
            ' command.Length works as the byte count because ASCII encodes one byte per character.
            stream.Write(Text.Encoding.ASCII.GetBytes(command), 0, command.Length)
            ' onConnect runs on this thread after the command is sent and before any read, so a
            ' test can open a second connection while the update runs; replies that arrive in the
            ' meantime wait in the socket.
            If onConnect IsNot Nothing Then onConnect()
            tcp.ReceiveTimeout = waitSeconds * 1000
            Dim reply As New Text.StringBuilder()
            Dim buffer(4095) As Byte
            Try
                ' Read returns 0 once the service closes the connection, while a wait longer than
                ' ReceiveTimeout throws IOException, which is caught and ends the gathering.
                Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                While n > 0
                    reply.Append(Text.Encoding.ASCII.GetString(buffer, 0, n))
                    n = stream.Read(buffer, 0, buffer.Length)
                End While
            Catch ex As IOException
            End Try
            Return reply.ToString()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service is stopped before its files are deleted.
        StopService()
        Directory.Delete(Root, True)
    End Sub
End Class
