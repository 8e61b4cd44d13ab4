Imports System.Runtime.InteropServices
Imports System.Text
Imports System.ServiceProcess
''' <summary>
''' Updater is driven through Proxy.IBaseInterface. ManageMessage receives one-letter commands,
''' GammaUpdate copies the server folders to the client folders, and progress goes back through
''' OnUpdate as strings made of a one-digit code followed by a payload. Because the class inherits
''' MarshalByRefObject, callers in another application domain reach this instance through a remoting
''' proxy instead of a copy, so the fields below persist between calls.
''' </summary>
<Serializable()>
Public Class Updater
    Inherits MarshalByRefObject
    Implements Proxy.IBaseInterface

    ''' <summary>
    ''' Full path of the service's .exe.config file. It is set only when that file exists in the
    ''' base directory, and it is reopened later to reset RegisterAll.
    ''' </summary>
    Private configFile As String
    ''' <summary>
    ''' Base directory of the current AppDomain. It also serves as the "already initialised" marker
    ''' that ManageMessage tests, and it is where the CHECKSETUP ini file is looked for.
    ''' </summary>
    Dim basepath As String
    ''' <summary>
    ''' Log folder read from LogFilePath. strlogfile is the file name that ConfigHelper.MaxFileName
    ''' derives from it, and it is passed to every log call. Both stay Nothing when the config file
    ''' is missing.
    ''' </summary>
    Private strLogFilePath As String
    Private strlogfile As String

    ''' <summary>
    ''' Root folders read from the config. Paths are built by plain string concatenation, for
    ''' example clientPath &amp; "FRAMEWORK\EXE", so the configured values are expected to end with
    ''' a backslash.
    ''' </summary>
    Private serverPath As String
    Private clientPath As String

    ''' <summary>
    ''' Client and server folders for the CRUFL files handled by DownloadUpdateCrystalFile.
    ''' </summary>
    Private crystalServPath As String
    Private crystalCliPath As String
    ''' <summary>
    ''' Shared buffer of result lines such as "Copiato", "Registrato" and "Errore". Each download
    ''' method creates it if needed, appends to it while working, writes it to the log with
    ''' writeListTxtFile and then clears it, so lines never carry over between methods.
    ''' </summary>
    Private files As List(Of String)
    Private cryfiles As List(Of String)
    ''' <summary>
    ''' Interrupt flag. Interrupt sets it, the update checks it before each module and each file,
    ''' and ManageMessage resets it after every "A" command so a stale stop request does not cancel
    ''' the next update.
    ''' </summary>
    Private intr As Boolean = False
    ''' <summary>
    ''' Created lazily by GammaUpdate. It supplies the module dictionary, the server version, and
    ''' the landatia.ini and uninstall-entry updates.
    ''' </summary>
    Private chkUp As CheckUpdate
    ''' <summary>
    ''' When True, every ActiveX file that already exists on the client is registered again after
    ''' the copy step, even if it was up to date. GammaUpdate then writes "0" back to the config, so
    ''' this happens on one run only.
    ''' </summary>
    Private registerAll As Boolean

    ''' <summary>
    ''' Service names read from the CheckServiceStd section of CHECKSETUP. StopServices stops the
    ''' ones that are running.
    ''' </summary>
    Private tsServiceNames As List(Of String)
    ''' <summary>
    ''' Only the services that StopServices actually brought to Stopped. StartServices restarts
    ''' exactly these, so services that were already stopped stay stopped.
    ''' </summary>
    Private tsServiceStopped As List(Of String)
    ''' <summary>
    ''' Executable names from the CheckProcessiStd section, rebuilt by CheckProcessi on every
    ''' update.
    ''' </summary>
    Private tsExeNames As List(Of String)

    ''' <summary>
    ''' Reads the paths from the service's config file. If the file is absent, only basepath is set,
    ''' and ManageMessage will not call this again because basepath is no longer Nothing.
    ''' </summary>
    Private Sub InitCustomProperties()

        basepath = AppDomain.CurrentDomain.BaseDirectory()
        If IO.File.Exists(basepath & "GammaUpdaterService.exe.config") Then
            configFile = basepath & "GammaUpdaterService.exe.config"

            '' inizzializzo i percorsi
            Try
                ' Any failure in these reads jumps to the outer Catch, so the remaining keys keep
                ' their earlier values (Nothing on the first run). The error log call then uses
                ' whatever strlogfile holds at that point.
                strLogFilePath = ConfigHelper.ReadConfigFormFile(configFile, "LogFilePath")
                strlogfile = ConfigHelper.MaxFileName(strLogFilePath)
                clientPath = ConfigHelper.ReadConfigFormFile(configFile, "GammaClientPath")
                serverPath = ConfigHelper.ReadConfigFormFile(configFile, "GammaServerPath")
                crystalCliPath = ConfigHelper.ReadConfigFormFile(configFile, "CrystalPathClient")
                crystalServPath = ConfigHelper.ReadConfigFormFile(configFile, "CrystalPathServer")
                Try
                    ' The string goes through VB's implicit String-to-Boolean conversion. "0"
                    ' gives False, and "True" or a non-zero number gives True. A missing or
                    ' unparsable value throws into the empty Catch and leaves registerAll False
                    ' without aborting initialisation.
                    registerAll = ConfigHelper.ReadConfigFormFile(configFile, "RegisterAll")
                Catch ex As Exception

                End Try
                ConfigHelper.writeLog("Fine Inizializzazione Updater" & vbNewLine, strlogfile)
            Catch ex As Exception
                ConfigHelper.writeErrorLog("Inizializazzione servizio non riuscita controllare la presenza del file di configurazione" & vbNewLine & "possibili cause:", ex.Message, strlogfile)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Dispatches the commands sent through the proxy. Only "A" (update) and "B" (interrupt) do any
    ''' work; "C", "D" and any other letter return at once. Initialisation happens lazily on the
    ''' first message of any kind.
    ''' </summary>
    Private Sub ManageMessage(m As String) Implements Proxy.IBaseInterface.ManageMessage
        If basepath Is Nothing Then
            InitCustomProperties()
        End If
        Select Case m
            Case "A" 'Aggiorna
                Try
                    ' An exception from GammaUpdate still propagates to the caller; the Finally
                    ' only makes sure the flag is cleared first.
                    GammaUpdate()
                Finally
                    intr = False
                End Try
                Exit Sub
            Case "B" 'Interrompi
                ' Interrupt only raises the flag. A running update notices it at its next module
                ' or file check.
                Interrupt()
                Exit Sub
            Case "C" 'Stato del servizio
                Exit Sub
            Case "D" 'Checksttup canel test phase
                Exit Sub
            Case Else
                Exit Sub
        End Select
    End Sub


    Private Sub GammaDeveloperUpdate()

    End Sub


    ''' <summary>
    ''' Runs a full update in a fixed order: read the module list, collect and stop the listed
    ''' services, create the setupincorso lock file, copy and register files, remove the lock,
    ''' restart the stopped services, then run the post-update steps. A failure while reading the
    ''' module list raises "7:" and is rethrown wrapped. Failures after that are logged, the lock is
    ''' removed and services are restarted; only a RemotingException is rethrown.
    ''' </summary>
    Private Sub GammaUpdate()
        Dim dictionModule As Generic.Dictionary(Of String, String) = Nothing
        Dim outcome As New System.Text.StringBuilder
        ConfigHelper.writeLog("Account utilizzato per la copia e registrazione: " & Environment.UserName, strlogfile)
        Try
            If chkUp Is Nothing Then
                chkUp = New CheckUpdate
            End If
            ' Whether Startup.exe exists in FRAMEWORK\EXE under the parent of clientPath decides
            ' the Boolean passed to CreateModuleDictionary. The dictionary's keys label progress
            ' messages, while its values are folder names relative to the client and server roots.
            If IO.File.Exists(clientPath & "..\FRAMEWORK\EXE\Startup.exe") Then
                dictionModule = chkUp.CreateModuleDictionary(False)
            Else
                dictionModule = chkUp.CreateModuleDictionary(True)
            End If
            ' An empty dictionary is treated as an error. The two flags choose which csv file the
            ' exception names. When both flags report True, the method returns quietly after the
            ' "7:" event, and no service is touched.
            If dictionModule.Count = 0 Then
                RaiseEvent OnUpdate("7:") 'errore
                If Not chkUp.IsUpdate Then
                    Throw New Exception("File " & serverPath & "..\FRAMEWORK\EXE\Moduli.csv mancante o inaccessibile")
                End If
                If Not chkUp.IsUpdatePers Then
                    Throw New Exception("File " & serverPath & "..\FRAMEWORK\EXE\Moduli_pers.csv mancante o inaccessibile")
                End If
                Exit Sub
            Else
                ' Announces the whole module list in one message. For example, keys "A1" and "B2"
                ' produce "5A1:B2:", with every key followed by a colon.
                outcome.Append("5")
                For Each s As String In dictionModule.Keys
                    outcome.Append(s & ":")
                Next
                RaiseEvent OnUpdate(outcome.ToString())
            End If
        Catch ex As Exception
            ' This also catches the two exceptions thrown just above. The caller therefore
            ' receives a second "7:" event and an exception whose message starts with "Errore
            ' lettura lista moduli".
            RaiseEvent OnUpdate("7:") 'errore
            Throw New Exception("Errore lettura lista moduli :" & vbNewLine & ex.Message)
        End Try

        Try
            ' CheckProcessi must run before StopServices because it rebuilds tsServiceNames, which
            ' StopServices iterates.
            CheckProcessi()

            StopServices()

            'Scrittura file lock
            If Not IO.Directory.Exists(clientPath & "FRAMEWORK\EXE") Then
                IO.Directory.CreateDirectory(clientPath & "FRAMEWORK\EXE")
            End If
            ' The empty setupincorso file marks an update in progress on the client. It is created
            ' only after the services are stopped and removed as soon as Update returns. Each
            ' Catch below also removes it, so a failed run does not leave it behind.
            Dim setupincorso As IO.FileStream = IO.File.Create(clientPath & "FRAMEWORK\EXE\setupincorso")
            ConfigHelper.writeLog("Creato file: " & clientPath & "FRAMEWORK\EXE\setupincorso", strlogfile)
            ' Closing the stream releases the handle; otherwise the later Delete could fail on a
            ' file that is still open.
            setupincorso.Close()

            Update(dictionModule)
            'cancello file lock
            If IO.File.Exists(clientPath & "FRAMEWORK\EXE\setupincorso") Then
                IO.File.Delete(clientPath & "FRAMEWORK\EXE\setupincorso")
            End If
            ConfigHelper.writeLog("Eliminato file: " & clientPath & "FRAMEWORK\EXE\setupincorso", strlogfile)


            ' Services are restarted before the config reset and the ini and registry steps, so
            ' those later steps run with the services back up.
            StartServices()

            'se il parametro RegistrAll è presente nel file di configurazione quindi deve essere impostato  a 0 
            Dim configDocument As System.Xml.XmlDocument = Nothing

            ' Resets RegisterAll to "0" so the full registration happens once. A failed load is
            ' ignored, and WriteSetting is then called with configDocument still Nothing.
            If registerAll Then
                Try
                    configDocument = ConfigHelper.LoadConfigDocument(configFile)
                Catch ex As Exception
                End Try
                ConfigHelper.WriteSetting("RegisterAll", "0", configDocument, configFile)
            End If
            If chkUp Is Nothing Then
                chkUp = New CheckUpdate
            End If

            ' The post-update steps run only when the copy was not interrupted; an interrupted run
            ' just logs that the user stopped it. Each step has its own handlers, so a failure is
            ' logged without undoing the copy.
            If Not intr Then
                Try
                    chkUp.UpdateLandaTiaIni()
                Catch exf As IO.FileNotFoundException
                    ConfigHelper.writeLog(exf.Message, strlogfile)
                Catch exc As ArgumentOutOfRangeException
                    ConfigHelper.writeErrorLog("Errore lettura file di configurazione" & vbNewLine & "Potrebbero mancare alcune configurazioni come il percorso del LandaTiaIni l'ip o la porta !" & vbNewLine & " , possibili cause: ", vbNewLine & exc.Message, strlogfile)
                Catch ex As Exception
                    ConfigHelper.writeErrorLog("Errore aggiornamento file landatia.ini locale, possibili cause: ", vbNewLine & ex.Message, strlogfile)
                End Try

                Try
                    Try
                        chkUp.SetUninstalGammaEntry(clientPath.Split("\")(2), clientPath.Substring(0, clientPath.LastIndexOf("\")), chkUp.ServerVersion.Substring(0, chkUp.ServerVersion.LastIndexOf(".")))
                    Catch ex As Exception
                        ConfigHelper.writeErrorLog("Errore aggiornamento registro, possibili cause: ", vbNewLine & ex.Message, strlogfile)
                    End Try
                Finally
                    ' Dispose runs whether or not the registry call succeeded.
                    chkUp.Dispose()
                End Try
                ConfigHelper.writeLog("Aggiornamento Gamma terminato", strlogfile)

            Else
                ConfigHelper.writeLog("Aggiornamento Gamma interrotto dall' utente", strlogfile)
            End If

        Catch ex1 As System.Runtime.Remoting.RemotingException
            ' A remoting failure gets the same cleanup but is rethrown so the remote caller sees
            ' it. Every other exception is swallowed after logging.
            If IO.File.Exists(clientPath & "FRAMEWORK\EXE\setupincorso") Then
                IO.File.Delete(clientPath & "FRAMEWORK\EXE\setupincorso")
            End If
            StartServices()
            Throw
        Catch ex As Exception
            'cancello file lock
            If IO.File.Exists(clientPath & "FRAMEWORK\EXE\setupincorso") Then
                IO.File.Delete(clientPath & "FRAMEWORK\EXE\setupincorso")
            End If
            ' Logs the full ToString, including the stack trace, whereas most handlers here log
            ' only Message.
            ConfigHelper.writeErrorLog("Aggiornamento, possibili cause", ex.ToString(), strlogfile)
            StartServices()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the service and process lists from the optional CHECKSETUP ini file in the base
    ''' directory. Keys are numbered from 0 and read until the first empty value. With Service0 and
    ''' Service1 set and Service2 absent, two names are collected; if Service1 is missing, the scan
    ''' stops after Service0. Without the file both lists stay empty, so no service is stopped.
    ''' </summary>
    Private Sub CheckProcessi()
        Dim valoreprocesso As String
        Dim ScanFlag As Boolean = True
        Dim numservice As Int16 = 0

        tsExeNames = New List(Of String)
        tsServiceNames = New List(Of String)
        Try
            If IO.File.Exists(basepath & "CHECKSETUP") Then
                While ScanFlag
                    valoreprocesso = ReadIniValue(basepath & "CHECKSETUP", "CheckProcessiStd", "Process" & numservice.ToString())
                    ' ReadIniValue returns Nothing after an error, and VB's <> treats Nothing like
                    ' "", so a read failure also ends the scan.
                    If (valoreprocesso <> "") Then
                        tsExeNames.Add(valoreprocesso)
                        numservice = numservice + 1
                    Else
                        ScanFlag = False
                    End If
                End While

                numservice = 0
                ScanFlag = True
                While ScanFlag
                    valoreprocesso = ReadIniValue(basepath & "CHECKSETUP", "CheckServiceStd", "Service" & numservice.ToString())
                    If (valoreprocesso <> "") Then
                        tsServiceNames.Add(valoreprocesso)
                        numservice = numservice + 1
                    Else
                        ScanFlag = False
                    End If
                End While
            End If


        Catch ex As Exception
            ConfigHelper.writeErrorLog("Errore in CheckProcessi:", ex.Message, strlogfile)
        End Try
    End Sub

    ''' <summary>
    ''' Stops each listed service that exists and is running, and records which ones really stopped.
    ''' Every error is logged and swallowed, so the update goes ahead even if services are still
    ''' running.
    ''' </summary>
    Private Sub StopServices()
        Try
            Dim msgErr As String = ""
            tsServiceStopped = New List(Of String)
            For Each tsService As String In tsServiceNames
                ' The existence check comes first because a ServiceController for a name that is
                ' not installed throws when Status is read. That exception would end the whole
                ' loop through the outer Catch.
                If DoesServiceExist(tsService) Then
                    Using sc As New ServiceController(tsService)
                        If sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            Try
                                ' Stop the service.
                                ConfigHelper.writeLog("Interruzione " & tsService, strlogfile)
                                ' The wait that follows has no timeout, so this thread stays there
                                ' until the service reports Stopped.
                                sc.Stop()
                                ' Wait for the service to stop.
                                sc.WaitForStatus(ServiceControllerStatus.Stopped)
                                ' Write the new status of the service.
                                ConfigHelper.writeLog(String.Format("The {1} service status is now set to {0}.", sc.Status.ToString(), tsService), strlogfile)
                            Catch ex As InvalidOperationException
                                ' In the event the process is unable to stop.
                                ConfigHelper.writeLog(String.Format("Could not stop the {0} service: {1}", tsService, ex.Message), strlogfile)
                            Finally
                                ' The Finally judges by the status after the attempt. A service
                                ' that stopped despite an exception still goes into
                                ' tsServiceStopped, and one that did not stop is added to msgErr.
                                If sc.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                                    msgErr &= " - " & tsService & vbNewLine
                                Else
                                    tsServiceStopped.Add(tsService)
                                End If
                            End Try
                        End If
                    End Using
                End If
            Next

            ' Writes one summary line listing every service that could not be stopped, each as " -
            ' name" on its own line.
            If Not String.IsNullOrEmpty(msgErr) Then
                ConfigHelper.writeLog(String.Format("Non è stato possibile interrompere i seguenti servizi: {0}", msgErr), strlogfile)
            End If
        Catch ex As Exception
            ConfigHelper.writeLog(String.Format("StopServices errore: {0}", ex.Message), strlogfile)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for an exact, case-sensitive match on ServiceName among the services installed on the
    ''' local machine. A display name or different casing returns False.
    ''' </summary>
    Private Function DoesServiceExist(ByVal serviceName As String) As Boolean
        Return ServiceProcess.ServiceController.GetServices().Any(Function(s) s.ServiceName.Equals(serviceName))
    End Function

    ''' <summary>
    ''' Restarts the services that StopServices recorded, but only those still Stopped at this
    ''' point. It is called on success and from both error paths of GammaUpdate, and its errors are
    ''' only logged.
    ''' </summary>
    Private Sub StartServices()
        Try
            Dim msgErr As String = ""
            For Each tsService As String In tsServiceStopped
                Using sc As New ServiceController(tsService)
                    If sc.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                        Try
                            ' Start the service if the current status is stopped.
                            sc.Start()
                            ' Wait for the service to start.
                            sc.WaitForStatus(ServiceControllerStatus.Running)
                            ' Write the new status of the service.
                            ConfigHelper.writeLog(String.Format("The {1} service status is now set to {0}.", sc.Status.ToString(), tsService), strlogfile)
                        Catch ex As InvalidOperationException
                            ' In the event the process is unable to start.
                            ConfigHelper.writeLog(String.Format("Could not start the {0} service: {1}", tsService, ex.Message), strlogfile)
                        Finally
                            ' As in StopServices, the outcome is taken from the status after the
                            ' attempt.
                            If sc.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                                msgErr &= " - " & tsService & vbNewLine
                                ConfigHelper.writeLog(String.Format("Could not start the {0} service.", tsService), strlogfile)
                            End If
                        End Try
                    End If
                End Using

                ' This summary check sits inside the loop, so once msgErr is non-empty it is
                ' logged again after each remaining service, with the text growing each time.
                If Not String.IsNullOrEmpty(msgErr) Then
                    ConfigHelper.writeLog(String.Format("Non è stato possibile avviare i seguenti servizi: {0}", msgErr), strlogfile)
                End If
            Next
        Catch ex As Exception
            ConfigHelper.writeLog(String.Format("Startservices errore: {0}", ex.Message), strlogfile)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the module dictionary in enumeration order and syncs each module folder from
    ''' serverPath to clientPath, then the CRUFL files, then the fixed user folders. Progress for
    ''' module i of n is (i*100)/(n+1) percent. With n = 4, the first module reports 20 at its start
    ''' (code "1") and 40 when done (code "2"), and the CRUFL step reaches 100 because i ends at
    ''' n+1.
    ''' </summary>
    Private Sub Update(ByVal moduleList As Generic.Dictionary(Of String, String))
        Dim client As New IO.DirectoryInfo(clientPath)
        Dim server As New IO.DirectoryInfo(serverPath)
        Dim servercristal As New IO.DirectoryInfo(crystalServPath)
        ' System32 under %SystemRoot%. The Risorse\Runtime DLL and OCX files are installed there.
        Dim SystemFolderPath As String = Environment.ExpandEnvironmentVariables("%SystemRoot%\System32")
        Dim SystemFolder As New IO.DirectoryInfo(SystemFolderPath)
        Dim i As Integer = 1
        For Each cModule As Generic.KeyValuePair(Of String, String) In moduleList
            ' An interrupt leaves at once, which also skips the CRUFL and user-folder steps.
            If Me.intr Then Exit Sub
            RaiseEvent OnUpdate("1" & cModule.Key & ":" & (i * 100) / (moduleList.Count + 1))
            ConfigHelper.writeLog("MODULO: " & cModule.Value.ToUpper, strlogfile)
            'controllo se esiste la cartella modulo sul server
            If IO.Directory.Exists(server.FullName & cModule.Value) Then
                'controllo se esiste la cartella modulo sul client
                If Not FileIO.FileSystem.DirectoryExists(client.FullName & cModule.Value) Then
                    ' A missing client folder is created with an upper-cased name. Because Windows
                    ' paths are case-insensitive, later paths using the original casing still
                    ' resolve to it.
                    IO.Directory.CreateDirectory(client.FullName & cModule.Value.ToUpper())
                End If
                ' Clears attributes such as read-only on the module folder itself.
                IO.File.SetAttributes(client.FullName & cModule.Value, IO.FileAttributes.Normal)

                Dim subFolders() As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(serverPath & cModule.Value).GetDirectories
                If subFolders.Length <> 0 Then
                    ' Compares the key, not the folder value, against "Risorse", ignoring case.
                    ' Ordinary modules only get their EXE, RPT and NET subfolders synced: RPT with
                    ' its whole tree, the other two one level deep. Other subfolders are ignored.
                    If cModule.Key.ToUpper() <> "Risorse".ToUpper Then
                        For Each subFolder As System.IO.DirectoryInfo In subFolders
                            If subFolder.Name.ToUpper = "EXE" Or subFolder.Name.ToUpper = "RPT" Or subFolder.Name.ToUpper = "NET" Then
                                RaiseEvent OnUpdate("8" & subFolder.Name & "#" & cModule.Key & ":" & 0)
                                'controllo sottocartella modulo sul server, effettuo opportuni aggiornamenti date le sottocartelle
                                Dim fm As New IO.DirectoryInfo(server.FullName & cModule.Value)
                                Dim cm As New IO.DirectoryInfo(client.FullName & cModule.Value)
                                DownloadDirectory(subFolder, fm, cm, subFolder.Name.ToUpper = "RPT") ' se cartella rpt aggiorna in profondità altrimenti solo il livello più prossimo
                            End If
                        Next
                    Else 'cartella risorse
                        ' For the Risorse module every server subfolder is mirrored. Runtime is
                        ' handled twice: its DLL and OCX files go to System32 and are registered
                        ' there, and all of its files are copied to the client Runtime folder
                        ' without registration. Other subfolders go through DownloadUpdatedFile.
                        For Each SubFolderUtenti As System.IO.DirectoryInfo In subFolders
                            RaiseEvent OnUpdate("8" & SubFolderUtenti.Name & "#" & cModule.Key & ":" & 0)
                            If Not FileIO.FileSystem.DirectoryExists(client.FullName & cModule.Value & "\" & SubFolderUtenti.Name) Then
                                IO.Directory.CreateDirectory(client.FullName & cModule.Value & "\" & SubFolderUtenti.Name)
                            End If
                            If SubFolderUtenti.Name.ToUpper = "Runtime".ToUpper Then
                                IO.File.SetAttributes(client.FullName & cModule.Value & "\" & SubFolderUtenti.Name, IO.FileAttributes.Normal)
                                DownloadOnlyDllAndOcx(SystemFolder.FullName & "\", server.FullName & cModule.Value & "\" & SubFolderUtenti.Name)
                                DownloadWithoutRegister(client.FullName & cModule.Value & "\" & SubFolderUtenti.Name, server.FullName & cModule.Value & "\" & SubFolderUtenti.Name)
                            Else
                                IO.File.SetAttributes(client.FullName & cModule.Value & "\" & SubFolderUtenti.Name, IO.FileAttributes.Normal)
                                Me.DownloadUpdatedFile(client.FullName & cModule.Value & "\" & SubFolderUtenti.Name, server.FullName & cModule.Value & "\" & SubFolderUtenti.Name)
                            End If
                        Next
                    End If

                Else
                    ' A module without subfolders has its files synced directly in the module
                    ' folder.
                    DownloadUpdatedFile(client.FullName & cModule.Value, server.FullName & cModule.Value)
                End If


            Else 'modulo non presente sul server
                ' A module missing on the server is logged and reported with code "4", but the
                ' loop continues.
                ConfigHelper.writeErrorLog("Aggiornamento: cartella " & cModule.Value & " non presente sul server", "il modulo " & cModule.Value & " non esiste", strlogfile)
                RaiseEvent OnUpdate("4" & cModule.Key & ":" & (i * 100) / (moduleList.Count + 1))
            End If
            i = i + 1
            RaiseEvent OnUpdate("2" & cModule.Key & ":" & (i * 100) / (moduleList.Count + 1))
        Next

        ' CRUFL errors are logged and reported with code "4", but they do not cancel the
        ' user-folder step that follows.
        Try
            'aggiornamento cristal
            DownloadUpdateCrystalFile(crystalCliPath, crystalServPath)
            If cryfiles IsNot Nothing AndAlso cryfiles.Count > 0 Then
                ConfigHelper.writeListTxtFile(strlogfile, cryfiles)
            End If
            RaiseEvent OnUpdate("1" & servercristal.Name & ":" & (i * 100) / (moduleList.Count + 1))
        Catch ex As Exception
            ConfigHelper.writeErrorLog("Aggiornamento CRUFL, verificare se cristal report è installato correttamente", ex.Message, strlogfile)
            RaiseEvent OnUpdate("4" & servercristal.Name & ":" & (i * 100) / (moduleList.Count + 1))
        End Try

        Try
            ' Uses client.FullName as the root, so the user folders are created under clientPath.
            CreateUserFolder(client.FullName)
        Catch ex As Exception
            ConfigHelper.writeErrorLog("Errore: creazione cartelle utente ", ex.Message, strlogfile)
            ' On failure this reports with the CRUFL folder name, not a user folder name.
            RaiseEvent OnUpdate("4" & servercristal.Name & ":" & (i * 100) / (moduleList.Count + 1))
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors one server subfolder into ClientFolder. With IsRecursive, the children are handled
    ''' first, each treating the current subfolder as its server parent, so server ...\RPT\Std ends
    ''' up in client ...\RPT\Std. The files of this level are synced afterwards. A folder named NET
    ''' switches DownloadUpdatedFile to .NET COM registration.
    ''' </summary>
    Private Sub DownloadDirectory(ByVal SubFolder As System.IO.DirectoryInfo, ByVal servFolder As System.IO.DirectoryInfo, ByVal ClientFolder As System.IO.DirectoryInfo, ByVal IsRecursive As Boolean)
        If Not FileIO.FileSystem.DirectoryExists(ClientFolder.FullName & "\" & SubFolder.Name) Then
            IO.Directory.CreateDirectory(ClientFolder.FullName & "\" & SubFolder.Name)
        End If
        If IsRecursive Then
            Dim subFolders() As System.IO.DirectoryInfo = SubFolder.GetDirectories
            For Each sub1 As System.IO.DirectoryInfo In subFolders
                DownloadDirectory(sub1, SubFolder, New IO.DirectoryInfo(ClientFolder.FullName & "\" & SubFolder.Name), IsRecursive)
            Next
        End If
        If Not FileIO.FileSystem.DirectoryExists(ClientFolder.FullName & "\" & SubFolder.Name) Then
            IO.Directory.CreateDirectory(ClientFolder.FullName & SubFolder.Name)
        End If
        ' Clears the read-only attribute on the folder before files are written into it.
        IO.File.SetAttributes(ClientFolder.FullName & "\" & SubFolder.Name, IO.FileAttributes.Normal)
        DownloadUpdatedFile(ClientFolder.FullName & "\" & SubFolder.Name, servFolder.FullName & "\" & SubFolder.Name, SubFolder.Name.ToUpper = "NET")
    End Sub

    ''' <summary>
    ''' Decides whether a file needs COM registration. Names are compared lower-cased and trimmed,
    ''' and the extension upper-cased. "Grid.OCX" and "core.dll" give True, and
    ''' "fwuo_printviewer.exe" gives True as one of the two executables registered through
    ''' /regserver. "unicows.dll" gives False despite its extension, because its branch is empty.
    ''' Any other .exe gives False.
    ''' </summary>
    Public Function IsActiveXComponent(filename As IO.FileInfo) As Boolean
        Dim nome As String = filename.Name.ToLower().Trim()
        If (nome = "unicows.dll" OrElse nome = "qvres32_italian.dll" OrElse nome = "icsharpcode.avalonedit.dll") Then

        ElseIf (nome = "fwuo_gammacheck.exe" OrElse nome = "fwuo_printviewer.exe") Then
            Return True
        Else
            Dim ext As String = filename.Extension.ToUpper()
            If ext = ".DLL" OrElse ext = ".OCX" Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Syncs the files of one server folder into the client folder, skipping .ini, .oca, .lib,
    ''' .exp, .scc and .old files. A file is copied when it is absent on the client or when its
    ''' LastWriteTimeUtc differs. ActiveX files are unregistered before an overwrite and registered
    ''' after it. With isNet there is no such registration; instead, assemblies with a .tlb beside
    ''' them are unregistered before the copy loop and registered again after it.
    ''' </summary>
    Private Sub DownloadUpdatedFile(ByVal client As String, ByVal server As String, Optional ByVal isNet As Boolean = False)
        Dim ClientFolder As System.IO.DirectoryInfo = New IO.DirectoryInfo(client)
        Dim ServerFolder As System.IO.DirectoryInfo = New IO.DirectoryInfo(server)
        ' Progress divides by the total server file count, including skipped extensions, while i
        ' advances only for processed files. With 5 files of which one is .ini, the last processed
        ' file reports 80, not 100.
        Dim filecount As Integer = ServerFolder.GetFiles().Length
        If Me.files Is Nothing Then
            Me.files = New Generic.List(Of String)
        End If
        Dim i As Integer = 1
        If isNet Then
            ' Uses the .tlb files currently in the client folder as the list of assemblies to
            ' unregister. "Foo.tlb" leads to unregistering "Foo.dll" in the same folder before it
            ' can be overwritten. Return values are ignored.
            For Each cfile As IO.FileInfo In ClientFolder.GetFiles()
                If cfile.Extension.ToUpper = ".TLB" Then
                    Me.DllUnregisterServer(ClientFolder.FullName & "\" & IO.Path.GetFileNameWithoutExtension(cfile.FullName) & ".dll")
                End If
            Next
        End If
        For Each file As IO.FileInfo In ServerFolder.GetFiles
            ' Checked for each file, so an interrupt can leave a folder partly updated. The .NET
            ' re-registration and the log flush at the end are skipped as well.
            If Me.intr Then Exit Sub
            Try
                If file.Extension.ToLower() <> ".ini" AndAlso file.Extension.ToLower() <> ".oca" _
                    AndAlso file.Extension.ToLower() <> ".lib" AndAlso file.Extension.ToLower() <> ".exp" _
                    AndAlso file.Extension.ToLower() <> ".scc" AndAlso file.Extension.ToLower() <> ".old" Then
                    ' GetFiles with the file name as search pattern serves as an existence test,
                    ' and its first element is reused below to compare timestamps.
                    If ClientFolder.GetFiles(file.Name).Length = 0 Then 'file non esistente
                        Try
                            file.CopyTo(ClientFolder.FullName & "\" & file.Name, True) 'copia
                            Me.files.Add("Copiato " & file.Name)
                            If Not isNet Then
                                If Me.IsActiveXComponent(file) Then
                                    Using rr As RegSvr = New RegSvr()
                                        ' ActiveX executables register themselves through the
                                        ' /regserver switch on their command line; DLL and OCX
                                        ' files go through RegisterComDLL.
                                        If file.Extension.ToUpper = ".EXE" Then
                                            rr.ExecCmd(client & "\" & file.Name & " /regserver") 'registra
                                        Else
                                            rr.RegisterComDLL(client & "\" & file.Name)
                                        End If
                                        Me.files.Add("Registrato " & file.Name)
                                    End Using
                                End If
                            End If
                        Catch exx As Exception
                            ' Copy or registration errors are recorded in the result list rather
                            ' than logged at once, and processing continues with the next file.
                            Me.files.Add("Errore " & file.Name & " -" & If(exx.InnerException, exx).ToString())
                        End Try
                        RaiseEvent OnUpdate("0" & "..\" & file.Directory.Name & "\" & file.Name & ":" & (i * 100) / filecount) ' e ' file copiati
                    Else
                        ' Only equal UTC timestamps count as up to date; size and content are not
                        ' compared, and a client file newer than the server's is overwritten too.
                        If ClientFolder.GetFiles(file.Name)(0).LastWriteTimeUtc = file.LastWriteTimeUtc Then
                            'file identico 

                        ElseIf Me.IsActiveXComponent(file) Then
                            'file diverso ma DLL, copio
                            Try

                                ' Clears read-only on the target so the overwrite below can
                                ' succeed, since CopyTo with overwrite fails on a read-only
                                ' destination.
                                System.IO.File.SetAttributes(client & "\" & file.Name, IO.FileAttributes.Normal)
                                If Not isNet Then
                                    Using rr As RegSvr = New RegSvr()
                                        If file.Extension.ToUpper = ".EXE" Then
                                            rr.ExecCmd(client & "\" & file.Name & " /unregserver") 'deregistra
                                        Else
                                            rr.UnRegisterComDLL(client & "\" & file.Name)
                                        End If
                                        Me.files.Add("Deregistrato " & file.Name)
                                    End Using
                                End If
                                file.CopyTo(ClientFolder.FullName & "\" & file.Name, True) 'copia                                  
                                Me.files.Add("Copiato " & file.Name)
                                ' When registerAll is set, registration is skipped here because
                                ' the block after this If registers every ActiveX file anyway, so
                                ' the file is not registered twice.
                                If Not registerAll Then
                                    If Not isNet Then
                                        If Me.IsActiveXComponent(file) Then
                                            Using rr As RegSvr = New RegSvr()
                                                If file.Extension.ToUpper = ".EXE" Then
                                                    rr.ExecCmd(client & "\" & file.Name & " /regserver") 'registra
                                                Else
                                                    rr.RegisterComDLL(client & "\" & file.Name)
                                                End If
                                                Me.files.Add("Registrato " & file.Name)
                                            End Using
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Me.files.Add("Errore " & file.Name & " -" & If(ex.InnerException, ex).ToString())
                            End Try
                        Else
                            'file diverso ma non DLL, copio
                            IO.File.SetAttributes(ClientFolder.FullName & "\" & file.Name, IO.FileAttributes.Normal)
                            file.CopyTo(ClientFolder.FullName & "\" & file.Name, True)
                            Me.files.Add("Copiato " & file.Name)
                        End If
                        ' Runs for every file that already existed, whatever the branch above did
                        ' and even when the file was identical. With registerAll, every such
                        ' ActiveX file is registered again.
                        Try
                            If registerAll Then
                                If Not isNet Then
                                    If Me.IsActiveXComponent(file) Then
                                        Using rr As RegSvr = New RegSvr()
                                            If file.Extension.ToUpper = ".EXE" Then
                                                rr.ExecCmd(client & "\" & file.Name & " /regserver") 'registra
                                            Else
                                                rr.RegisterComDLL(client & "\" & file.Name)
                                            End If
                                            Me.files.Add("Registrato " & file.Name)
                                        End Using
                                    End If
                                End If

                            End If
                        Catch ex As Exception
                            Me.files.Add("Errore " & file.Name & " -" & If(ex.InnerException, ex).ToString())
                        End Try
                        RaiseEvent OnUpdate("0" & "..\" & file.Directory.Name & "\" & file.Name & ":" & (i * 100) / filecount) ' e ' file modificati
                    End If
                    i = i + 1
                End If
            Catch ex As Exception
                ' A failure outside the inner handlers, for example while reading the client
                ' timestamp, still advances i and reports code "3" with the file name.
                i = i + 1
                ConfigHelper.writeErrorLog("Aggiornamento: " & file.Name & " modulo " & ServerFolder.Name.ToUpper(), ex.Message, strlogfile)
                RaiseEvent OnUpdate("3" & file.Name & ":" & (i * 100) / filecount) 'errore
            End Try
        Next
        ' Registers again, through DllRegisterServer, the assemblies whose .tlb files are now
        ' present, including ones just copied from the server.
        If isNet Then
            For Each cfile As IO.FileInfo In ClientFolder.GetFiles()
                If cfile.Extension.ToUpper = ".TLB" Then
                    Me.DllRegisterServer(ClientFolder.FullName & "\" & IO.Path.GetFileNameWithoutExtension(cfile.FullName) & ".dll")
                End If
            Next
        End If
        ' Writes this folder's result lines in one block and clears the shared list for the next
        ' caller.
        If Me.files IsNot Nothing AndAlso Me.files.Count > 0 Then
            ConfigHelper.writeListTxtFile(strlogfile, Me.files)
            Me.files.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Updates the client files whose names start with CRUFL. They are copied and registered when
    ''' missing, or unregistered, overwritten and registered again when the timestamp differs.
    ''' Missing .bat files are copied without registration. Paths are joined without a separator, so
    ''' the configured client folder must end with a backslash.
    ''' </summary>
    Private Sub DownloadUpdateCrystalFile(ByVal client As String, ByVal server As String)
        Dim ClientFolder As New IO.DirectoryInfo(client)
        Dim ServerFolder As New IO.DirectoryInfo(server)
        Dim i As Integer = 1
        Dim filecount As Integer = ServerFolder.GetFiles().Length
        If Me.files Is Nothing Then
            Me.files = New Generic.List(Of String)
        End If
        ' Checked once before the loop; once started, the CRUFL loop runs to completion.
        If Me.intr Then Exit Sub
        ConfigHelper.writeLog("CRYSTAL: " & ClientFolder.FullName.ToUpper, strlogfile)
        For Each ff As IO.FileInfo In ServerFolder.GetFiles
            Try
                ' If the client folder does not exist, every server file raises
                ' FileNotFoundException and gets its own error log entry, and nothing is copied.
                If FileIO.FileSystem.DirectoryExists(ClientFolder.FullName) Then
                    If ff.Name.ToUpper.StartsWith("CRUFL") Then 'file da aggiornare prima che siano utilizzati
                        RaiseEvent OnUpdate("8" & ClientFolder.FullName & "#" & "CRISTAL:" & 0)
                        If IO.File.Exists(ClientFolder.FullName & ff.Name) Then
                            IO.File.SetAttributes(ClientFolder.FullName & ff.Name, IO.FileAttributes.Normal)
                            ' Only a changed timestamp triggers the unregister, copy and register
                            ' cycle; an identical file is left registered as it is.
                            If ClientFolder.GetFiles(ff.Name)(0).LastWriteTimeUtc <> ff.LastWriteTimeUtc Then
                                Using rr As RegSvr = New RegSvr()
                                    If ff.Extension.ToUpper = ".EXE" Then
                                        rr.ExecCmd(ClientFolder.FullName & ff.Name & " /unregserver") 'deregistra
                                    Else
                                        rr.UnRegisterComDLL(ClientFolder.FullName & ff.Name)
                                    End If
                                End Using
                                Me.files.Add("Deregistrato " & ff.Name)
                                ff.CopyTo(ClientFolder.FullName & ff.Name, True) 'copia
                                Me.files.Add("Copiato " & ff.Name)
                                Using rr As RegSvr = New RegSvr()
                                    If ff.Extension.ToUpper = ".EXE" Then
                                        rr.ExecCmd(ClientFolder.FullName & ff.Name & " /regserver") 'registra
                                    Else
                                        rr.RegisterComDLL(ClientFolder.FullName & ff.Name)
                                    End If
                                End Using
                                Me.files.Add("Registrato " & ff.Name)
                            End If
                        Else
                            ff.CopyTo(ClientFolder.FullName & ff.Name)
                            Me.files.Add("Copiato " & ff.Name)
                            Using rr As RegSvr = New RegSvr()
                                If ff.Extension.ToUpper = ".EXE" Then
                                    rr.ExecCmd(ClientFolder.FullName & ff.Name & " /regserver") 'registra
                                Else
                                    rr.RegisterComDLL(ClientFolder.FullName & ff.Name)
                                End If
                            End Using
                            Me.files.Add("Registrato " & ff.Name)
                        End If
                        RaiseEvent OnUpdate("0" & ff.FullName & ":" & (i * 100) / filecount) ' e ' file copiati
                    End If
                    ' Runs for every server file, CRUFL or not. Only missing .bat files are
                    ' copied; existing ones are never overwritten.
                    If ClientFolder.GetFiles(ff.Name).Length = 0 AndAlso ff.Extension.ToLower = ".bat" Then
                        ff.CopyTo(ClientFolder.FullName & "\" & ff.Name)
                    End If
                Else
                    Throw New IO.FileNotFoundException
                End If
                i = i + 1
            Catch ex As Exception
                i = i + 1
                ConfigHelper.writeErrorLog("Aggiornamento file crystal: " & ff.Name & " modulo " & ServerFolder.Name.ToUpper(), ex.Message, strlogfile)
            End Try
        Next
        If Me.files IsNot Nothing AndAlso Me.files.Count > 0 Then
            ConfigHelper.writeListTxtFile(strlogfile, Me.files)
            Me.files.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Installs the DLL and OCX files of a folder into the client folder (System32 when called from
    ''' Update) with COM registration, and copies its other files without registration. dxdbgrid.dll
    ''' is never copied. File names are appended to the client path directly, which works because
    ''' Update passes it with a trailing backslash.
    ''' </summary>
    Private Sub DownloadOnlyDllAndOcx(ByVal client As String, ByVal server As String)
        Dim ClientFolder As IO.DirectoryInfo = New IO.DirectoryInfo(client)
        Dim ServerFolder As IO.DirectoryInfo = New IO.DirectoryInfo(server)
        Dim i As Integer = 1
        Dim filecount As Integer = ServerFolder.GetFiles().Length
        If Me.files Is Nothing Then Me.files = New Generic.List(Of String)
        If Me.intr Then Exit Sub
        For Each file As IO.FileInfo In ServerFolder.GetFiles()
            Try
                If FileIO.FileSystem.DirectoryExists(ClientFolder.FullName) Then
                    If file.Name.ToLower() <> "dxdbgrid.dll" Then
                        If file.Extension.ToLower() = ".dll" Or file.Extension.ToLower() = ".ocx" Then
                            If IO.File.Exists(ClientFolder.FullName & file.Name) Then
                                ' The attributes are reset even when the file turns out to be
                                ' current.
                                IO.File.SetAttributes(ClientFolder.FullName & file.Name, IO.FileAttributes.Normal)
                                If ClientFolder.GetFiles(file.Name)(0).LastWriteTimeUtc = file.LastWriteTimeUtc Then

                                Else
                                    Try
                                        'effettuo deregistrazione
                                        Using rr As RegSvr = New RegSvr()
                                            If file.Extension.ToUpper = ".EXE" Then
                                                rr.ExecCmd(ClientFolder.FullName & file.Name & " /unregserver") 'deregistra
                                            Else
                                                rr.UnRegisterComDLL(ClientFolder.FullName & file.Name)
                                            End If
                                        End Using
                                        Me.files.Add("Deregistrato " & file.Name & " in " & ClientFolder.FullName & file.Name)
                                        file.CopyTo(ClientFolder.FullName & file.Name, True) 'copia
                                        Me.files.Add("Copiato " & file.Name & " in " & ClientFolder.FullName & file.Name)
                                        Using rr As RegSvr = New RegSvr()
                                            If file.Extension.ToUpper = ".EXE" Then
                                                rr.ExecCmd(ClientFolder.FullName & file.Name & " /regserver") 'registra
                                            Else
                                                rr.RegisterComDLL(ClientFolder.FullName & file.Name)
                                            End If
                                        End Using
                                        Me.files.Add("Registrato " & file.Name & " in " & ClientFolder.FullName & file.Name)
                                    Catch ex As Exception
                                        ' Registration failures for these three zip helper DLLs
                                        ' are not logged; for any other file a warning is written.
                                        ' The result list keeps only the steps that succeeded
                                        ' before the failure.
                                        If file.Name.ToLower <> "unzdll.dll" And _
                                            file.Name.ToLower <> "zipdll.dll" And _
                                            file.Name.ToLower <> "zipit.dll" Then
                                            ConfigHelper.writeLog("ATTENZIONE: Non è stato possibile registrare " & file.Name, strlogfile)
                                        End If
                                    End Try
                                End If
                            Else
                                Try
                                    file.CopyTo(ClientFolder.FullName & file.Name) 'copia
                                    Me.files.Add("Copiato " & file.Name & " in " & ClientFolder.FullName & file.Name)
                                    Using rr As RegSvr = New RegSvr()
                                        If file.Extension.ToUpper = ".EXE" Then
                                            rr.ExecCmd(ClientFolder.FullName & file.Name & " /regserver") 'registra
                                        Else
                                            rr.RegisterComDLL(ClientFolder.FullName & file.Name)
                                        End If
                                    End Using
                                    Me.files.Add("Registrato " & file.Name & " in " & ClientFolder.FullName & file.Name)
                                Catch ex As Exception
                                    If file.Name.ToLower <> "unzdll.dll" And _
                                        file.Name.ToLower <> "zipdll.dll" And _
                                        file.Name.ToLower <> "zipit.dll" Then
                                        ConfigHelper.writeLog("ATTENZIONE: Non è stato possibile registrare " & file.Name, strlogfile)
                                    End If
                                End Try
                            End If
                            RaiseEvent OnUpdate("0" & "..\" & file.Directory.Name & "\" & file.Name & ":" & (i * 100) / filecount) ' e ' file copiati
                        Else
                            ' Files other than DLL and OCX follow the same timestamp rule but are
                            ' never registered. Copy errors are logged as warnings and the loop
                            ' continues.
                            If IO.File.Exists(ClientFolder.FullName & file.Name) Then
                                If ClientFolder.GetFiles(file.Name)(0).LastWriteTimeUtc = file.LastWriteTimeUtc Then

                                Else
                                    IO.File.SetAttributes(ClientFolder.FullName & file.Name, IO.FileAttributes.Normal)
                                    Try
                                        file.CopyTo(ClientFolder.FullName & file.Name, True) 'copia
                                        Me.files.Add("Copiato " & file.Name & " in " & ClientFolder.FullName & file.Name)
                                    Catch ex As Exception
                                        ConfigHelper.writeLog("ATTENZIONE: Errore copia file " & file.Name, strlogfile)
                                    End Try
                                End If
                            Else
                                Try
                                    file.CopyTo(ClientFolder.FullName & file.Name)
                                    Me.files.Add("Copiato " & file.Name & " in " & ClientFolder.FullName & file.Name)
                                Catch ex As Exception
                                    ConfigHelper.writeLog("ATTENZIONE: Errore copia file " & file.Name, strlogfile)
                                End Try
                            End If
                            RaiseEvent OnUpdate("0" & "..\" & file.Directory.Name & "\" & file.Name & ":" & (i * 100) / filecount) ' e ' file copiati
                        End If
                    End If
                Else
                    Throw New IO.FileNotFoundException
                End If
                ' i counts every server file handled, skipped ones included, so with 4 files the
                ' progress values are 25, 50, 75 and 100.
                i = i + 1
            Catch ex As Exception
                i = i + 1
                ConfigHelper.writeErrorLog("Aggiornamento file: " & file.Name & " modulo " & ServerFolder.Name.ToUpper(), ex.Message, strlogfile)
            End Try
        Next
        If Me.files IsNot Nothing AndAlso Me.files.Count > 0 Then
            ConfigHelper.writeListTxtFile(strlogfile, Me.files)
            Me.files.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Makes sure a fixed set of 11 folders exists under the given root, such as Userfile\Exe and
    ''' Risorse\Immagini, and leaves existing ones alone. The folders it creates are written to the
    ''' log as a list. A failure on one folder is logged, and the others are still attempted.
    ''' </summary>
    Private Sub CreateUserFolder(ByVal path As String)
        Dim foldernames As New Generic.List(Of String)
        foldernames.Add("Userfile\Exe")
        foldernames.Add("Userfile\NET")
        foldernames.Add("Userfile\Rpt")
        foldernames.Add("Userfile\Temp")
        foldernames.Add("Userfile\WorkFiles")
        foldernames.Add("Userfile\XMLTables")
        foldernames.Add("Userfile\WordApp")
        foldernames.Add("Risorse\XMLTables")
        foldernames.Add("Risorse\WordApp")
        foldernames.Add("Risorse\Immagini")
        foldernames.Add("Temp")
        If Me.files Is Nothing Then
            Me.files = New Generic.List(Of String)
        End If
        ConfigHelper.writeLog("CREAZIONE CARTELLE UTENTE", strlogfile)
        For Each foldername As String In foldernames
            Try
                ' Se la cartella non esiste allora la creo
                If Not IO.Directory.Exists(IO.Path.Combine(path, foldername)) Then
                    Try
                        ' Path.Combine inserts a separator if the root lacks one, so this step
                        ' does not depend on a trailing backslash.
                        IO.Directory.CreateDirectory(IO.Path.Combine(path, foldername))
                        Me.files.Add(foldername)
                    Catch
                        Throw
                    End Try
                End If
            Catch ex As Exception
                ConfigHelper.writeErrorLog("Creazione cartelle utente: " + foldername.ToUpper().ToString(), ex.Message, strlogfile)
            End Try
        Next
        If Me.files IsNot Nothing AndAlso Me.files.Count > 0 Then
            ConfigHelper.writeListTxtFile(strlogfile, Me.files)
            Me.files.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors every file of the server folder into the client folder with the same timestamp rule,
    ''' with no extension filter and no registration. Update uses it for Risorse\Runtime after the
    ''' DLLs have gone to System32. Copy errors go to the result list, not the error log.
    ''' </summary>
    Private Sub DownloadWithoutRegister(ByVal client As String, ByVal server As String)
        Dim ServerFolder As New IO.DirectoryInfo(server)
        Dim ClientFolder As New IO.DirectoryInfo(client)
        If Me.intr Then Exit Sub
        If Me.files Is Nothing Then Me.files = New Generic.List(Of String)

        For Each ff As IO.FileInfo In ServerFolder.GetFiles
            Try
                If IO.File.Exists(ClientFolder.FullName & "\" & ff.Name) Then
                    If ClientFolder.GetFiles(ff.Name)(0).LastWriteTimeUtc = ff.LastWriteTimeUtc Then
                        'una qualunque differenza nelle date, indipendentemente dal segno, implica un file o più  afferente ad aggiornamento
                        Continue For
                    Else
                        Try
                            ' Clears read-only so the overwrite can succeed.
                            IO.File.SetAttributes(ClientFolder.FullName & "\" & ff.Name, IO.FileAttributes.Normal)
                            ff.CopyTo(ClientFolder.FullName & "\" & ff.Name, True)
                            Me.files.Add("Copiato " & ff.Name)
                        Catch ex As Exception
                            Me.files.Add("Errore " & ff.Name & " -" & If(ex.InnerException, ex).ToString())
                        End Try
                    End If
                Else
                    Try
                        ff.CopyTo(ClientFolder.FullName & "\" & ff.Name)
                        Me.files.Add("Copiato " & ff.Name)
                    Catch ex As Exception
                        Me.files.Add("Errore " & ff.Name & " -" & If(ex.InnerException, ex).ToString())
                    End Try
                End If

            Catch ex As Exception
                ConfigHelper.writeErrorLog("Aggiornamento file: " & ff.Name & " modulo " & ServerFolder.Name.ToUpper(), ex.Message, strlogfile)
            End Try

        Next
        If Me.files IsNot Nothing AndAlso Me.files.Count > 0 Then
            ConfigHelper.writeListTxtFile(strlogfile, Me.files)
            Me.files.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Registers a .NET assembly for COM. LoadFrom loads it into the current AppDomain, and
    ''' SetCodeBase records its file path in the registry so COM clients can find it outside the
    ''' GAC. Returns 1 on success and 0 on any exception.
    ''' </summary>
    Public Function DllRegisterServer(ByVal pfile As String) As Integer

        Try
            Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(pfile)
            Dim regsvr As System.Runtime.InteropServices.RegistrationServices = New System.Runtime.InteropServices.RegistrationServices
            regsvr.RegisterAssembly(asm, AssemblyRegistrationFlags.SetCodeBase)
            Return 1
        Catch ex As Exception

            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Removes the COM registration of a .NET assembly. The assembly is loaded through a temporary
    ''' "Executor" AppDomain, which the Finally unloads whatever happens. Any exception, including a
    ''' file that is not a .NET assembly, returns False.
    ''' </summary>
    Public Function DllUnregisterServer(ByVal pfile As String) As Boolean

        Dim newDomain As System.AppDomain = Nothing
        Try
            newDomain = System.AppDomain.CreateDomain("Executor")
            Dim asm As Reflection.Assembly = newDomain.Load(Reflection.AssemblyName.GetAssemblyName(pfile))
            Dim regsvr As System.Runtime.InteropServices.RegistrationServices = New System.Runtime.InteropServices.RegistrationServices
            Return regsvr.UnregisterAssembly(asm)
        Catch ex As Exception
            Return False
        Finally
            If newDomain IsNot Nothing Then System.AppDomain.Unload(newDomain)
        End Try


    End Function
    ''' <summary>
    ''' Reads one value from an ini file through the Win32 API. It returns "" when the file or key
    ''' is missing, since the default is empty, and the trimmed value otherwise. On an error the
    ''' handler logs it and the function returns Nothing, because ReadIniValue is never assigned on
    ''' that path.
    ''' </summary>
    Public Function ReadIniValue(ByVal IniFileName As String, ByVal SectionName As String, ByVal KeyName As String) As String
        If Not IO.File.Exists(IniFileName) Then Return ""
        On Error GoTo L0
        ' The buffer holds 500 characters, so a longer value comes back truncated to 499
        ' characters.
        Dim strTemp As New StringBuilder(500)
        Dim defaultValue As String = ""
        GetPrivateProfileString(SectionName, KeyName, defaultValue, strTemp, strTemp.Capacity, IniFileName)
        ReadIniValue = Trim(strTemp.ToString)
        Exit Function
L0:
        ConfigHelper.writeErrorLog(String.Format("ReadIniValue errore IniFileName: {0} - SectionName: {1} - KeyName: {2}", IniFileName, SectionName, KeyName), Err.Description, strlogfile)
    End Function

    ''' <summary>
    ''' The Unicode modifier with the W alias makes strings marshal as UTF-16 to
    ''' GetPrivateProfileStringW. The StringBuilder receives the value, and nSize is its capacity in
    ''' characters.
    ''' </summary>
    Public Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" ( _
ByVal lpSectionName As String, _
ByVal lpKeyName As String, _
ByVal lpDefault As String, _
ByVal lpReturnedString As StringBuilder, _
ByVal nSize As Integer, _
ByVal lpFileName As String) As Long

    ''' <summary>
    ''' Progress channel. The first character is a code: 0 file done, 1 module or CRUFL step
    ''' started, 2 module done, 3 file error, 4 module or step error, 5 module list, 7 list error, 8
    ''' subfolder started. The rest is a name followed by ":" and, where it applies, a percentage.
    ''' </summary>
    Public Event OnUpdate(ByVal msg As String) Implements Proxy.IBaseInterface.OnUpdate

    ''' <summary>
    ''' Only sets the flag and does not wait for the running update to stop; ManageMessage clears
    ''' the flag when that update ends.
    ''' </summary>
    Public Sub Interrupt() Implements Proxy.IBaseInterface.Interrupt
        If Not intr Then
            intr = True
        End If
    End Sub


End Class
