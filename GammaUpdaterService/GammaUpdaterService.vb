Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting

''' <summary>
''' Windows service that accepts one TCP client at a time on the configured address and port,
''' answers each with the file version of Updater.dll, then runs the requested command: A starts a
''' background update whose progress goes back over the same connection, X stops that update, and B
''' refreshes the updater's own files from the update folder. The listener, settings and client
''' fields are shared by the service control callbacks, the listener thread and the update thread.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class GammaUpdaterService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Win32 call that shows a message box in a Terminal Services session; SetLastError lets
    ''' SendMessage read the failure code with Marshal.GetLastWin32Error, and the user's choice
    ''' comes back through pResponse.
    ''' </summary>
    <Runtime.InteropServices.DllImport("wtsapi32.dll", _
   CharSet:=Runtime.InteropServices.CharSet.Auto, _
   SetLastError:=True)>
    Public Shared Function WTSSendMessage(ByVal hServer As Long, ByVal SessionId As Long, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef pTitle As String, ByVal TitleLength As Long, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef pMessage As String, ByVal MessageLength As Long, ByVal Style As Long, ByVal timeout As Long, ByRef pResponse As Long, ByVal bWait As Long) As Long
    End Function

    Private workerThread As Thread
    ''' <summary>
    ''' When True, OnStop waits for the pause event before aborting the listener thread.
    ''' </summary>
    Private inElab As Boolean
    Private MySett As MySettigns
    ''' <summary>
    ''' Set when the configuration file could not be written or read; Analyze then sends only the
    ''' version reply and runs no command.
    ''' </summary>
    Private err As Boolean = False
    ''' <summary>
    ''' Keeps ReadConfig from running again once it has succeeded; Analyze clears it to force a
    ''' fresh read.
    ''' </summary>
    Private readSettings As Boolean = False
    Dim Desktop As String
    Private LocalAppData As String
    ''' <summary>
    ''' File version of Updater.dll, read again on every request and sent in the reply that starts
    ''' with 9.
    ''' </summary>
    Private versionUpdater As String = ""
    'Impostazione variabili
    Dim server As TcpListener = Nothing
    ''' <summary>
    ''' Connection being served right now; there is only one at a time because the accept loop waits
    ''' for each request to finish.
    ''' </summary>
    Dim client As TcpClient
    ' The connection that started the running update (command A): its progress goes there.
    Private upClient As TcpClient
    Private port As String
    Private localAddr As IPAddress
    Private stream As NetworkStream = Nothing
    ''' <summary>
    ''' Send buffer; WriteStream replaces it with a newly encoded array on every call, so its
    ''' declared size of 513 bytes does not limit message length.
    ''' </summary>
    Dim res(512) As Byte
    Dim data As String = Nothing
    Private proxy As Proxy.Proxy
    Private upThread As Thread = Nothing
    ''' <summary>
    ''' Receive buffer of two bytes (VB array bounds are inclusive), so ReadStream returns at most
    ''' two characters per request.
    ''' </summary>
    Dim bytes(1) As Byte
    ''' <summary>
    ''' Signaled when a client has been fully handled or the listener has closed, which lets
    ''' DoBeginAcceptSocket return and accept the next client.
    ''' </summary>
    Private cliConn As New ManualResetEvent(False)
    Private updateJob As New ManualResetEvent(False)
    'varibili di configurazione
    Dim basepath As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    Dim strLogFilePath As String
    Dim strLogFile As String
    Dim serverPath As String
    Dim clientPath As String
    Dim updaterUpdate As String

    Private Enum CommandJob
        StartJob = 0
        StopJob = 1
    End Enum
    ''' <summary>
    ''' Selects how InitCustomProperties sets the log file name: First leaves it unchanged, and the
    ''' other two ask ConfigHelper to derive it from the configured log path.
    ''' </summary>
    Private Enum InitType
        First = 0
        UpFile = 1
        MaxFile = 2
    End Enum
    Public Sub New()
        InitializeComponent()
    End Sub
    'Metodo Start da tiletE a SocketThread
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try


            ' Listening runs on its own thread, so OnStart returns to the service control manager
            ' instead of blocking in the accept loop.
            If workerThread Is Nothing OrElse (workerThread.ThreadState And ThreadState.Unstarted Or ThreadState.Stopped) <> 0 Then
                workerThread = New Thread(AddressOf NewSock)
                workerThread.Start()
            End If
        Catch ex As Exception

            ' Writes to a fixed file in the install folder, because the configured log file name
            ' may not be known yet.
            ConfigHelper.writeErrorLog("Servizio GammaUpdaterService Non avviato correttamante, " & vbNewLine & "possibili cause :", ex.Message, basepath & "ErrorSocketLog.txt")
        End Try

    End Sub
    ''' <summary>
    ''' Aborts the listener thread, then stops the TcpListener in Finally so a pending accept ends
    ''' even if the abort throws; AcceptCallback then sees the closed socket and releases the wait.
    ''' </summary>
    Protected Overrides Sub OnStop()
        'Aggiunge 1 sec alle rischieste da MC cosi da aspettare la trasmissione della richiesta
        Try
            ' interrompe la comunicazione tramite socket 
            RequestAdditionalTime(1000)

            'Force
            If (Not workerThread Is Nothing AndAlso workerThread.IsAlive) Then
                ' While this flag is set, stopping blocks until pause is signaled, and only
                ' OnPause signals it in this class.
                If (inElab) Then
                    ConfigHelper.writeLog("Servizio GammaUpdaterService in attesa che il servizio termini l'esecuzione", strLogFile)
                    pause.WaitOne()
                End If

                workerThread.Abort()
                ConfigHelper.writeLog("Servizio GammaUpdaterService interrotto", strLogFile)
            End If

        Catch ex As Exception

            ConfigHelper.writeErrorLog("Servizio GammaUpdaterService Non interrotto correttamente, " & vbNewLine & "possibili cause:", ex.Message, strLogFile)

        Finally

            If server IsNot Nothing Then
                server.Stop()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Loads the settings into fields. A missing config file is created with defaults (loopback
    ''' address, port 8000, not configured) and loading continues from those values. A failed write
    ''' or read sets err and returns before any field is copied. Later errors, such as a malformed
    ''' IP address, are only logged.
    ''' </summary>
    Private Sub InitCustomProperties(ByVal init As InitType)

        Try
            ' RemoveIcon and AddIcon move the shortcut between the common desktop and this
            ' account's local app data.
            Desktop = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
            LocalAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Catch ex As Exception
        End Try

        ' MySett is created once and reused; Analyze sets it to Nothing to force a fresh instance.
        If MySett Is Nothing Then MySett = New MySettigns(basepath & "GammaUpdaterService.exe.config")
        If Not File.Exists(basepath & "GammaUpdaterService.exe.config") Then
            MySett.LogFilePath = ""
            MySett.IpClient = "127.0.0.1"
            MySett.PortClient = "8000"
            MySett.GammaClientPath = ""
            MySett.GammaServerPath = ""
            MySett.CrystalPathClient = ""
            MySett.CrystalPathServer = ""
            MySett.UpdtaterUpdatePath = ""
            MySett.LandaTiaFileIniPath = "\FRAMEWORK\EXE\teamsys.ini"
            MySett.IsConfigured = False
            MySett.DiffUpdate = False
            Try
                MySett.WriteConfig()
            Catch ex As Exception

                ConfigHelper.writeErrorLog("Scrittura file di configurazione non riuscita: ", ex.Message, basepath & "ConfigLogError.txt")
                err = True
                Exit Sub
            End Try
        Else
            Try
                ' The config is read only the first time, or again after Analyze has cleared
                ' readSettings.
                If readSettings = False Then MySett.ReadConfig()

                readSettings = True
            Catch ex As Exception

                ConfigHelper.writeErrorLog("Lettura file di configurazione non riuscita: ", ex.Message, basepath & "ConfigLogError.txt")
                err = True
                Exit Sub
            End Try
        End If


        Try
            clientPath = MySett.GammaClientPath
            serverPath = MySett.GammaServerPath
            updaterUpdate = MySett.UpdtaterUpdatePath
            strLogFilePath = MySett.LogFilePath
            Select Case init
                Case InitType.First

                Case InitType.MaxFile
                    strLogFile = ConfigHelper.MaxFileName(strLogFilePath)
                Case InitType.UpFile
                    strLogFile = ConfigHelper.UpFileName(strLogFilePath)
            End Select

            port = MySett.PortClient

            ' An empty port or 0 falls back to port 8000, the same default that is written to a
            ' new config file.
            If String.IsNullOrEmpty(port) Or port.Equals("0") Then
                port = "8000"
            End If
            ' Parse throws on a malformed address; the catch below logs it and localAddr keeps its
            ' previous value, which is Nothing on the first call.
            localAddr = IPAddress.Parse(MySett.IpClient)

        Catch ex As Exception
            ConfigHelper.writeErrorLog("Inizializazzione servizio non riuscita controllare la presenza del file di configurazione" & vbNewLine & "possibili cause:", ex.Message, basepath & "ConfigLogError.txt")
        End Try

    End Sub

    ''' <summary>
    ''' Writes a startup summary to the log: the version, the configured paths (or a not-configured
    ''' notice when the client path is empty), and the service account. When strLogFile is Nothing,
    ''' only a note goes to the config error file.
    ''' </summary>
    Private Sub writeAllCustomProperties()
        Dim startName As String = ""
        If strLogFile Is Nothing Then
            ConfigHelper.writeErrorLog("Log file mancante", Nothing, basepath & "ConfigLogError.txt")

        Else
            Dim installer As ProjectInstaller = New ProjectInstaller()
            ' The first installer of ProjectInstaller is cast to ServiceProcessInstaller; its
            ' Account is used only when WMI returns no account name.
            Dim processInstaller As ServiceProcessInstaller = CType(installer.Installers(0), ServiceProcessInstaller)
            Dim account As ServiceAccount = processInstaller.Account
            If Not String.IsNullOrEmpty(clientPath) Then
                ConfigHelper.writeLog("Inizalizzazione servizio", strLogFile)
                ConfigHelper.writeLog("Versione GammaUpdater: " & versionUpdater, strLogFile)
                ConfigHelper.writeLog("Percorso Client:" & clientPath, strLogFile)
                ConfigHelper.writeLog("Percorso Server: " & serverPath, strLogFile)
                ConfigHelper.writeLog("Percorso Updater: " & updaterUpdate, strLogFile)
                ConfigHelper.writeLog("Percorso Installazione: " & basepath, strLogFile)
                ConfigHelper.writeLog("Percorso File di Log: " & strLogFilePath, strLogFile)
            Else
                ConfigHelper.writeLog("Il servizio non è stato configurato ", strLogFile)
            End If


            Try
                ' WMI query for the account this service actually runs under; any failure leaves
                ' startName empty.
                Dim ManagementObj As New Management.ManagementObject("Win32_Service.Name='GammaUpdaterService'")
                ManagementObj.Get()
                startName = ManagementObj("startname").ToString
            Catch ex As Exception

            End Try
            If String.IsNullOrEmpty(startName) Then startName = account.ToString
            ConfigHelper.writeLog("Servizio inizializzato con account " & startName, strLogFile)
        End If
    End Sub




#Region "ON PAUSE CONTINUE"
    ''' <summary>
    ''' Pausing signals pause, which releases an OnStop waiting on it, and Continue clears it again;
    ''' listening itself is not suspended.
    ''' </summary>
    Protected Overrides Sub OnPause()
        pause.Set()

    End Sub
    Protected Overrides Sub OnContinue()
        pause.Reset()
    End Sub

#End Region


    ''' <summary>
    ''' Listener thread body: loads the settings, binds to localAddr and port, and accepts clients
    ''' one by one until server.Stop in OnStop unbinds the socket. Bind failures such as a port in
    ''' use are logged and end the thread.
    ''' </summary>
    Private Sub NewSock()


        InitCustomProperties(InitType.First)

        Try


            ' If the IP address failed to parse, localAddr is Nothing and this constructor throws
            ' ArgumentNullException, which the ArgumentException handler catches.
            server = New TcpListener(localAddr, Integer.Parse(port))

            ' Start listening for client requests. 
            server.Start()

            ' Each pass blocks until one client has been completely handled, so requests are
            ' served strictly in sequence.
            While server.Server.IsBound
                DoBeginAcceptSocket(server)
            End While
        Catch e As ArgumentException
            ConfigHelper.writeErrorLog("Il Servivio GammaAutoUpdater verrà interrotto, possibili cause: ", e.Message, strLogFile)
            If Not (server Is Nothing) Then
                server.Stop()
            End If
        Catch e As SocketException
            ConfigHelper.writeErrorLog("Il Servivio GammaAutoUpdater verrà interrotto, possibili cause: ", e.Message, strLogFile)
            If Not (server Is Nothing) Then
                server.Stop()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Turns the asynchronous accept into a blocking one: reset the event, start accepting, then
    ''' wait until AcceptCallback signals.
    ''' </summary>
    Private Sub DoBeginAcceptSocket(ByVal listener As TcpListener)
        ' Resetto l'evento in modo da poterlo usare,
        ' in questo modo il thread principale attende
        ' che sia settato prima di ripeterlo.
        cliConn.Reset()
        ' Accetto la connessione in maniera asincrona
        ' passando il TcpListener per poter richiamare
        ' la EndAcceptTcpClient() nella callback
        listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf AcceptCallback), listener)
        ' blocco il thread in attesa che si esca
        ' dalla callback
        cliConn.WaitOne()
    End Sub
    Private Sub AcceptCallback(ByVal ar As IAsyncResult)
        ' Dichiarazione della connessione TCP

        ' Accetto la connessione client
        Try
            ' After server.Stop, the pending accept completes here with an exception; signaling
            ' cliConn lets the loop check IsBound again and exit.
            client = server.EndAcceptTcpClient(ar)
        Catch
            ' la Socket è stata chiusa
            ' quindi non ho connessione da
            ' reclamare, quindi esco
            cliConn.Set()
            Return
        End Try


        ' segnalo che il client è connesso
        ' in modo da permettere al thread principale
        ' di ripartire e riprendere l'ascolto
        ' su nuove richieste di connessione in ingresso.

        Try
            ' The whole request is served inside the callback, before cliConn is set, so no new
            ' accept starts until this one finishes.
            ListenAll()
        Catch ex As Exception
            ConfigHelper.writeErrorLog("Connessione client non riuscita", ex.Message, basepath & "ErrorSocketLog.txt")
        Finally
            cliConn.Set()
        End Try


    End Sub
    ''' <summary>
    ''' Reads one command from the current client and dispatches it.
    ''' </summary>
    Private Sub ListenAll()
        Try
            stream = client.GetStream()
            Dim result As String = ReadStream(stream)
            Analyze(result)
        Finally
            ' Only an update's connection stays open: the update closes it when it ends.
            If client IsNot upClient Then client.Close()
        End Try
    End Sub
    Private Sub Analyze(result As String)
        ' With no update folder configured, the settings are dropped so the config file is read
        ' again, which lets a later edit take effect without a restart.
        If updaterUpdate = "" Then
            MySett = Nothing
            readSettings = False
        End If
        InitCustomProperties(InitType.UpFile)
        ' Read on every request, so a replaced Updater.dll shows its new version in the next
        ' reply.
        versionUpdater = ConfigHelper.ReadFileVersion(basepath & "Updater.dll")
        writeAllCustomProperties()
        WriteStream(client.GetStream(), "9" & versionUpdater & ":0")
        If err = False Then
            If result.Equals("A") Then
                ' The connection is kept in upClient and left open by ListenAll so progress
                ' messages can reach it; this overwrites any earlier upClient.
                upClient = client
                upThread = New Thread(AddressOf MethodStart)
                upThread.Start()
                Console.WriteLine("upThread Avviato con id " & upThread.ManagedThreadId.ToString() & " !")
            ElseIf result.Equals("X") Then

                ' Stops the running update from a second connection and closes the update's
                ' connection.
                Terminate()
            ElseIf result.Equals("B") Then
                Try
                    ' The desktop shortcut is stashed and removed while files are replaced, then
                    ' restored afterwards. An exception skips AddIcon, so the copy stays in local
                    ' app data and the client receives Errore followed by the message.
                    RemoveIcon("Gamma  Enterprise.lnk")
                    UpdateService("Updater.dll")
                    UpdateClient("GammaUpdater.exe")
                    UpdateClient("Configurazione.exe")
                    ' Copied when it is absent locally or when its timestamp differs.
                    UpdateFileClient("CHECKSETUP")

                    AddIcon("Gamma  Enterprise.lnk")
                    WriteStream(client.GetStream(), "OK")

                Catch ex As Exception
                    WriteStream(client.GetStream(), "Errore: " & ex.Message)
                    ConfigHelper.writeErrorLog("Problemi nell' aggiornamento di GammaUpdater: ", ex.Message, basepath & "AutoUpLogError.txt")
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Passes Style, timeout and bWait as zero and returns the response that WTSSendMessage writes
    ''' into Result.
    ''' </summary>
    Private Function SendMessage(ByVal title As String, ByVal message As String, ByRef errorCode As String) As Integer

        Dim hServer As IntPtr = IntPtr.Zero
        Dim SessionId As Integer
        Dim bWait As Boolean
        Dim Result As Integer
        Dim TitleLength As Integer
        Dim MessageLength As Integer
        Dim Value As Long
        Dim lastError As Integer

        'variables
        SessionId = -1
        TitleLength = title.Length
        MessageLength = message.Length
        Result = 0
        Value = WTSSendMessage(hServer, SessionId, title, TitleLength,
                               message, MessageLength, 0, 0,
                               Result, 0)
        bWait = (Value <> 0)
        lastError = Marshal.GetLastWin32Error()
        Return Result
    End Function

    ''' <summary>
    ''' Sends the message as ASCII with a trailing hyphen as terminator. à is first turned into a'
    ''' because ASCII encoding cannot carry it; other non-ASCII characters arrive as question marks.
    ''' Example: Errore: x is sent as Errore: x-.
    ''' </summary>
    Private Sub WriteStream(ByVal stream As NetworkStream, ByVal message As String)

        message = message.Replace("à", "a'")
        res = System.Text.Encoding.ASCII.GetBytes(message + "-")
        stream.Write(res, 0, res.Length)

    End Sub
    Private Function ReadStream(ByVal stream As NetworkStream) As String
        ' Reads whatever has arrived, up to two bytes; a closed connection yields 0 bytes and
        ' therefore an empty string.
        Dim nReaded = stream.Read(bytes, 0, bytes.Length)
        Return System.Text.Encoding.ASCII.GetString(bytes, 0, nReaded)
    End Function
    ''' <summary>
    ''' Ends an update. It unhooks the progress handler first so no more messages target the
    ''' connection, interrupts the proxy when that is allowed, and closes upClient. The proxy itself
    ''' is kept and reused by the next A.
    ''' </summary>
    Private Sub Terminate()

        If Not proxy Is Nothing Then RemoveHandler proxy.OnUpdate, AddressOf ServicesLiveUpdate_OnUpdate
        If proxy IsNot Nothing AndAlso proxy.CanInterrupt Then
            proxy.Interrupt()

        End If
        If Not (upClient Is Nothing) Then
            upClient.Close()

        End If
    End Sub

    ''' <summary>
    ''' Update thread body: creates the proxy once, subscribes to progress, and sends A. Terminate
    ''' runs afterwards and also removes the subscription, so the next run does not add a second
    ''' handler.
    ''' </summary>
    Private Sub MethodStart()

        If proxy Is Nothing Then

            Try

                ' On failure the proxy stays Nothing and the update is skipped after the error is
                ' logged.
                Me.proxy = New Proxy.Proxy(basepath & "\Updater.dll", "Dom1", "Updater.Updater")

            Catch Ex As Exception

                ConfigHelper.writeErrorLog("si sono verificati problemi con l'assembly 'Updater'", Ex.Message, strLogFile)
            End Try


        End If
        If Not proxy Is Nothing Then
            AddHandler proxy.OnUpdate, AddressOf ServicesLiveUpdate_OnUpdate
            Try
                ' A RemotingException ends the run without a log entry, other errors are logged,
                ' and Terminate runs in every case.
                proxy.ManageMessage("A")

            Catch exRem As RemotingException
            Catch Ex As Exception
                ConfigHelper.writeErrorLog("si sono verificati degli errori durante l'aggiornamento", vbCrLf & Ex.Message, strLogFile)
            Finally
                Terminate()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Returns True when the file in the update folder and the installed one have different
    ''' last-write times, newer or older, because any nonzero Compare result converts to True.
    ''' Errors are logged and count as no update.
    ''' </summary>
    Private Function CheckUpdateService(ByVal name As String) As Boolean
        Try
            If Date.Compare(New FileInfo(updaterUpdate & name).LastWriteTimeUtc, New FileInfo(basepath & name).LastWriteTimeUtc) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ConfigHelper.writeErrorLog("Verifica disponibilità aggiornamenti ", ex.Message, strLogFile)
            Return False
        End Try
    End Function
    Private Sub UpdateService(ByVal name As String)
        ' Logs the version before and after the overwrite, and rethrows any failure so that
        ' Analyze reports it to the client.
        If CheckUpdateService(name) Then
            Try
                ConfigHelper.writeLog("Il servizio Updater versione :" & ConfigHelper.ReadAssemblyVersion(basepath & name) & " sta per essere aggiornato alla versione : " & ConfigHelper.ReadFileVersion(updaterUpdate & name), strLogFile)
                File.Copy(updaterUpdate & name, basepath & name, True)
                ConfigHelper.writeLog("servizio aggiornato alla versione: " & ConfigHelper.ReadAssemblyVersion(basepath & name), strLogFile)
            Catch ex As Exception
                ConfigHelper.writeLog("errore aggiornamento " & name & " ver: " & ConfigHelper.ReadAssemblyVersion(basepath & name), strLogFile)
                Throw

            End Try
        End If
    End Sub

    Private Sub UpdateClient(ByVal name As String)
        ' The process name is the text before the first dot: Tool.exe gives Tool.
        Dim nameClient() As String = name.Split("."c)
        Dim sNameClient As String = nameClient(0)
        If CheckUpdateService(name) Then
            Try
                ConfigHelper.writeLog("Il programma GammaUpdater versione :" & ConfigHelper.ReadAssemblyVersion(basepath & name) & " sta per essere aggiornato alla versione : " & ConfigHelper.ReadFileVersion(updaterUpdate & name), strLogFile)
                ' Only the first matching process is killed; the 500 ms pause lets it release the
                ' file before the copy.
                If (Process.GetProcessesByName(sNameClient).Length <> 0) Then
                    Process.GetProcessesByName(sNameClient)(0).Kill()
                    Threading.Thread.Sleep(500)

                End If
                File.Copy(updaterUpdate & name, basepath & name, True)
                ConfigHelper.writeLog("programma aggiornato alla versione: " & ConfigHelper.ReadAssemblyVersion(basepath & name), strLogFile)
            Catch ex As Exception
                ConfigHelper.writeLog("errore aggiornamento " & name & " ver: " & ConfigHelper.ReadAssemblyVersion(basepath & name), strLogFile)
                Throw

            End Try
        End If
    End Sub
    Private Sub UpdateFileClient(ByVal name As String)

        Try
            ' OrElse skips the timestamp check when the local file is missing, so the file is
            ' simply copied in.
            If Not New FileInfo(basepath & name).Exists OrElse CheckUpdateService(name) Then
                File.Copy(updaterUpdate & name, basepath & name, True)

            End If
        Catch ex As Exception
            ConfigHelper.writeLog("errore aggiornamento " & name & " ver: " & ConfigHelper.ReadAssemblyVersion(basepath & name), strLogFile)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Moves a common-desktop shortcut into local app data, overwriting any earlier stash; nothing
    ''' happens when the desktop has no shortcut.
    ''' </summary>
    Private Sub RemoveIcon(ByVal nomeLink As String)
        Dim copyDest As String = Path.Combine(LocalAppData, nomeLink)
        Dim percorsoShortcut As String = Path.Combine(Desktop, nomeLink)
        If File.Exists(percorsoShortcut) Then
            File.Copy(percorsoShortcut, copyDest, True)
            File.Delete(percorsoShortcut)
        End If
    End Sub
    ''' <summary>
    ''' Restores the stashed shortcut only when the desktop lacks one; the stash stays in place for
    ''' the next cycle.
    ''' </summary>
    Private Sub AddIcon(ByVal nomeLink As String)
        Dim copyDest As String = Path.Combine(LocalAppData, nomeLink)
        Dim percorsoShortcut As String = Path.Combine(Desktop, nomeLink)
        If (File.Exists(copyDest) AndAlso Not File.Exists(percorsoShortcut)) Then
            File.Copy(copyDest, percorsoShortcut)
        End If
    End Sub

    ''' <summary>
    ''' Progress callback from the proxy, forwarded to the update's connection; if sending fails,
    ''' for example because the client is gone, the update is terminated.
    ''' </summary>
    Public Sub ServicesLiveUpdate_OnUpdate(ByVal message As String)
        Try
            WriteStream(upClient.GetStream(), message)
        Catch
            Terminate()
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Same field layout as the Win32 SECURITY_ATTRIBUTES structure.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Public nLength As Integer
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Integer
    End Structure

    ''' <summary>
    ''' Event shared by OnPause, OnContinue and OnStop; it starts unsignaled.
    ''' </summary>
    Private Shared pause As ManualResetEvent = New ManualResetEvent(False)


    ''' <summary>
    ''' Disposes the designer components, then always disposes the base service in Finally.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso (Not components Is Nothing) Then
                components.Dispose()

            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' ServiceBase.Run blocks and hands control to the service control manager until the
        ' service stops.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New GammaUpdaterService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.CanPauseAndContinue = True
        Me.ServiceName = "Service1"

    End Sub

End Class
