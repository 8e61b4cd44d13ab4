' Shared, stateless helpers for several kinds of file work. They read and write Windows INI files
' through the kernel32 profile-string functions, and they read and upsert key/value pairs in the
' appSettings section of XML config files. They also walk directory trees, read assembly and file
' versions, read and append semicolon-separated module files, and write numbered daily log files.
' The XML helpers share one pattern: load the document, find appSettings, locate add elements by
' their key attribute, then save the whole document. Settings.Read and Settings.Save depend on the
' dictionary overloads of ReadConfigFormFile and WriteSetting.
Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Xml


Public Class ConfigHelper
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" ( _
    ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As String, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Returns nonzero on success and zero on failure; when the file does not exist the Windows
    ''' function creates it.
    ''' </summary>
    Private Declare Auto Function WritePrivateProfileString Lib "kernel32.dll" ( _
    ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpString As String, _
    ByVal lpFileName As String) As Integer


    ''' <summary>
    ''' Reads into a 255-character buffer of spaces and cuts it to the length the API reports, so
    ''' values longer than 254 characters come back truncated. A missing key returns lpDefault. A
    ''' zero length only means an empty result, so with bRaiseError an empty value or an empty
    ''' default also throws.
    ''' </summary>
    Public Shared Function IniRead(Filename As String, Section As String, Key As String, Optional lpDefault As String = "", Optional bRaiseError As Boolean = False) As String
        Dim lpReturnedString As String
        Dim lPosition As Integer
        'Creo la stringa di appoggio
        lpReturnedString = New String(Chr(32), 255)
        lPosition = GetPrivateProfileString(Section, Key, lpDefault, lpReturnedString, lpReturnedString.Length, Filename)

        If lPosition = 0 AndAlso bRaiseError Then
            Dim msg As String
            ' The message separates a missing file from every other cause; section, key and access
            ' problems share one text.
            If Not IO.File.Exists(Filename) Then
                msg = "Impossibile trovare il file " & Filename
            Else
                msg = "Impossibile eseguire l'operazione: la sezione o la chiave sono errate oppure l'accesso al file non è consentito"
            End If
            Throw New Exception(msg)
        End If
        IniRead = lpReturnedString.Substring(0, lPosition)
    End Function

    Public Shared Function IniWrite(Filename As String, Section As String, Key As String, Value As String, Optional bRaiseError As Boolean = False) As Boolean
        Dim lPosition As Integer

        lPosition = WritePrivateProfileString(Section, Key, Value, Filename)

        ' With bRaiseError False, a failure is reported only through the False return value.
        If lPosition = 0 And bRaiseError Then
            Dim msg As String
            If Not IO.File.Exists(Filename) Then
                msg = "Impossibile trovare il file " & Filename
            Else
                msg = "Impossibile eseguire l'operazione: accesso al file non consentito"
            End If
            Throw New Exception(msg)
        End If

        Return lPosition <> 0
    End Function

    ''' <summary>
    ''' Empty strings are rejected for section, key and value alike. The INI file must already
    ''' exist, and a failed write throws.
    ''' </summary>
    Public Shared Sub UpdateLandaTiaIni(ByVal file As String, section As String, key As String, Value As String)
        ' Checked up front because the Windows write function would otherwise create a new INI
        ' file instead of failing.
        If (Not IO.File.Exists(file)) Then
            Throw New IO.FileNotFoundException()
        End If

        If String.IsNullOrEmpty(section) Then
            Throw New ArgumentNullException("section")
        End If

        If String.IsNullOrEmpty(key) Then
            Throw New ArgumentNullException("key")
        End If

        If String.IsNullOrEmpty(Value) Then
            Throw New ArgumentNullException("value")
        End If

        IniWrite(file, section, key, Value, True)
    End Sub

    ''' <summary>
    ''' Always writes the key VersioneApp in the Setup section. A failed write throws.
    ''' </summary>
    Public Shared Sub UpdateLandaTiaIniProgramVersion(ByVal file As String, version As String)
        If (Not IO.File.Exists(file)) Then
            Throw New IO.FileNotFoundException()
        End If

        If String.IsNullOrEmpty(version) Then
            Throw New ArgumentNullException("version")
        End If

        Try
            IniWrite(file, "Setup", "VersioneApp", version, True)
        Catch ex As Exception
            ' Rewrapped with the same message; the original exception stays reachable as
            ' InnerException.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    Public Shared Function ReadSetting(key As String) As String
        ' Reads the running application's own configuration, not a file passed in; a missing key
        ' yields Nothing.
        Return ConfigurationManager.AppSettings(key)
    End Function

    ''' <summary>
    ''' Writes a skeleton made of an XML declaration, a configuration root and one empty appSettings
    ''' element, which is what the other XML helpers need to find. An existing file at that path is
    ''' overwritten.
    ''' </summary>
    Public Shared Sub CreateConfigFile(ByVal file As String)
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Dim xmlDecl As XmlDeclaration
        Dim xmlElem As XmlElement
        Try
            xmlDecl = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
            xmlElem = xmlDoc.CreateElement("configuration")

            ' With no document element yet, the Nothing reference point puts the declaration
            ' first, ahead of the root appended next.
            xmlDoc.InsertBefore(xmlDecl, xmlDoc.DocumentElement)
            xmlDoc.AppendChild(xmlElem)

            Dim section As XmlElement
            section = xmlDoc.CreateElement("appSettings")
            xmlDoc.DocumentElement.PrependChild(section)


            xmlDoc.Save(file)
        Catch ex As FileNotFoundException
            Throw New Exception(ex.Message, ex)
        Catch ex As XmlException
            Throw New Exception(ex.Message, ex)
        Catch ex As NullReferenceException
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    Public Shared Sub WriteSetting(key As String, value As String, xdoc As XmlDocument, xdocPath As String)
        Dim appSettings As XmlNode = xdoc.SelectSingleNode("//appSettings")
        If (appSettings Is Nothing) Then
            Dim exp As InvalidOperationException = New InvalidOperationException("appSettings section not found in config file.")
            Throw New Exception(exp.Message, exp)
        End If

        Try
            ' The lookup starts from the document root with //, so a matching add element anywhere
            ' in the document is updated, while new ones go under appSettings. The key sits
            ' between single quotes, so a key containing an apostrophe makes the expression
            ' invalid and surfaces as the wrapped exception below.
            Dim element As XmlElement = DirectCast(appSettings.SelectSingleNode(String.Format("//add[@key='{0}']", key)), XmlElement)
            If (Not element Is Nothing) Then
                element.SetAttribute("value", value)
            Else
                element = xdoc.CreateElement("add")
                element.SetAttribute("key", key)
                element.SetAttribute("value", value)
                appSettings.AppendChild(element)
            End If
            ' The whole in-memory document is saved, so other pending edits to xdoc are written
            ' too.
            xdoc.Save(xdocPath)
        Catch ex As Exception
            Throw New Exception("Impossible to modify the config file.", ex)
        End Try
    End Sub

    Public Shared Sub WriteSetting(values As Dictionary(Of String, String), xdocPath As String)
        Dim xmlDoc As XmlDocument = Nothing

        If (Not File.Exists(xdocPath)) Then
            CreateConfigFile(xdocPath)
        End If

        xmlDoc = LoadConfigDocument(xdocPath)

        Dim appSettings As XmlNode = xmlDoc.SelectSingleNode("//appSettings")

        If (appSettings Is Nothing) Then
            Dim exp As InvalidOperationException = New InvalidOperationException("appSettings section not found in config file.")
            Throw New Exception(exp.Message, exp)
        End If

        Try
            ' Each key is upserted in memory and the file is saved once after the loop, so a
            ' failure partway leaves the file as it was.
            For Each key As String In values.Keys
                Dim element As XmlElement = DirectCast(appSettings.SelectSingleNode(String.Format("//add[@key='{0}']", key)), XmlElement)
                If (Not element Is Nothing) Then
                    element.SetAttribute("value", values(key))
                Else
                    element = xmlDoc.CreateElement("add")
                    element.SetAttribute("key", key)
                    element.SetAttribute("value", values(key))
                    appSettings.AppendChild(element)
                End If
            Next

            xmlDoc.Save(xdocPath)
        Catch ex As Exception
            Throw New Exception("Impossible to modify the config file.", ex)
        End Try
    End Sub

    Public Shared Sub RemoveSetting(key As String, xdoc As XmlDocument, xdocPath As String)
        Dim appSettings As XmlNode = xdoc.SelectSingleNode("//appSettings")

        Try
            If appSettings Is Nothing Then
                Throw New InvalidOperationException("appSettings section not found in config file.")
            End If

            ' Only NullReferenceException is turned into the missing-key message; the
            ' InvalidOperationException thrown for a missing section propagates unchanged.
            appSettings.RemoveChild(appSettings.SelectSingleNode(String.Format("//add[@key='{0}']", key)))
            xdoc.Save(xdocPath)
        Catch ex As NullReferenceException
            Throw New Exception(String.Format("The key {0} does not exist.", key), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only a missing file is rewrapped with a fixed message; malformed XML and other load errors
    ''' propagate as thrown.
    ''' </summary>
    Public Shared Function LoadConfigDocument(xdocPath As String) As XmlDocument
        Dim doc As XmlDocument = Nothing

        Try
            doc = New XmlDocument()
            doc.Load(xdocPath)

            Return doc
        Catch ex As FileNotFoundException
            Throw New Exception("No configuration file found.", ex)
        End Try
    End Function

    ''' <summary>
    ''' A missing file, malformed XML, or a missing appSettings, key or value attribute all end in
    ''' an exception carrying the original message.
    ''' </summary>
    Public Shared Function ReadConfigFormFile(xmldocument As String, attributevalue As String) As String
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Dim element As XmlElement
        Try
            xmlDoc.Load(xmldocument)
            Dim appSettings As XmlNode = xmlDoc.SelectSingleNode("//appSettings")

            element = DirectCast(appSettings.SelectSingleNode(String.Format("//add[@key='{0}']", attributevalue)), XmlElement)
            Return element.Attributes("value").Value

        Catch ex As FileNotFoundException
            Throw New Exception(ex.Message, ex)
        Catch ex As XmlException
            Throw New Exception(ex.Message, ex)
        Catch ex As NullReferenceException
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' A repeated name in attributes makes Dictionary.Add throw an ArgumentException, which is not
    ''' caught here.
    ''' </summary>
    Public Shared Function ReadConfigFormFile(xmldocument As String, attributes As List(Of String)) As Dictionary(Of String, String)
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Dim resultsDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim element As XmlElement = Nothing
        Dim index As Integer = 0
        Try
            xmlDoc.Load(xmldocument)
            Dim appSettings As XmlNode = xmlDoc.SelectSingleNode("//appSettings")

            For Each item As String In attributes
                element = DirectCast(appSettings.SelectSingleNode(String.Format("//add[@key='{0}']", item)), XmlElement)
                resultsDictionary.Add(item, element.Attributes("value").Value)
                ' index counts completed keys so the handler can name the one that failed.
                ' Example: with A and B requested and B absent, index is 1 and the message starts
                ' with B.
                index = index + 1
            Next

            Return resultsDictionary
        Catch ex As FileNotFoundException
            Throw New Exception(ex.Message, ex)
        Catch ex As XmlException
            Throw New Exception(ex.Message, ex)
        Catch ex As NullReferenceException
            Throw New Exception(attributes(index) & " " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the incoming dictionary only for its keys. Values are read into a fresh dictionary,
    ''' which replaces the caller's reference only after every key succeeded, so on error the caller
    ''' keeps its old dictionary.
    ''' </summary>
    Public Shared Sub ReadConfigFormFile(ByRef attributes As Dictionary(Of String, String), xmldocument As String)
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Dim element As XmlElement = Nothing
        Dim index As Integer = 0
        Dim resutlsDictionary = New Dictionary(Of String, String)
        Try
            xmlDoc.Load(xmldocument)
            Dim appSettings As XmlNode = xmlDoc.SelectSingleNode("//appSettings")

            For Each item As String In attributes.Keys
                element = DirectCast(appSettings.SelectSingleNode(String.Format("//add[@key='{0}']", item)), XmlElement)
                resutlsDictionary.Add(item, element.Attributes("value").Value)
                index = index + 1
            Next

            attributes = resutlsDictionary
        Catch ex As InvalidOperationException
            Throw New Exception(ex.Message, ex)
        Catch ex As FileNotFoundException
            Throw New Exception(ex.Message, ex)
        Catch ex As XmlException
            Throw New Exception(ex.Message, ex)
        Catch ex As NullReferenceException
            ' attributes still refers to the caller's original dictionary here, so
            ' ElementAt(index) names the failing key.
            Throw New Exception(attributes.Keys.ElementAt(index) & " " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike ReadConfigFormFile, a missing key returns "" instead of throwing. The first matching
    ''' add element anywhere in the document wins; add elements without a key are passed over.
    ''' </summary>
    Public Shared Function ReadConfigFromFile(xmldocument As String, attributevalue As String) As String
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Try
            xmlDoc.Load(xmldocument)
            Dim nodelist As XmlNodeList = xmlDoc.GetElementsByTagName("add")

            For Each node As XmlNode In nodelist
                If node.Attributes("key") IsNot Nothing AndAlso node.Attributes("key").Value = attributevalue Then
                    Return node.Attributes("value").Value
                End If
            Next

            Return ""
        Catch ex As Exception
            ' Only the message is kept; the original exception is not attached as InnerException.
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function GetAllDirectories(ByVal path As String, ByVal searchPattern As String) As DirectoryInfo()
        Return GetAllDirectories(New DirectoryInfo(path), searchPattern)
    End Function
    ''' <summary>
    ''' Returns every descendant directory whose name matches searchPattern, depth first; the
    ''' pattern filters each level, but recursion visits all subdirectories. Example with A*: root
    ''' holds A and B, and B holds A2; A is added, B is skipped but searched, giving A then A2.
    ''' </summary>
    Public Shared Function GetAllDirectories(ByVal dirInfo As DirectoryInfo, ByVal searchPattern As String) As DirectoryInfo()
        If searchPattern = "" Then
            searchPattern = "*.*"
        End If

        ' Full names of the matching children at this level, used below to pick which of all the
        ' children are kept.
        Dim dirInfoAL As New ArrayList()

        For Each di As DirectoryInfo In dirInfo.GetDirectories(searchPattern)
            dirInfoAL.Add(di.FullName)
        Next

        Dim diAl As New ArrayList()

        For Each di As DirectoryInfo In dirInfo.GetDirectories()

            If dirInfoAL.Contains(di.FullName) Then
                diAl.Add(di)
            End If

            diAl.AddRange(GetAllDirectories(di, searchPattern))
        Next

        Return DirectCast(diAl.ToArray(GetType(DirectoryInfo)), DirectoryInfo())
    End Function

    Public Shared Function ReadAssemblyVersion(name As String) As String
        ' Reads the assembly identity from the file without running it; a file that is not a
        ' managed assembly makes the call throw.
        Return AssemblyName.GetAssemblyName(name).Version.ToString()
    End Function

    Public Shared Function ReadFileVersion(name As String) As String
        Return FileVersionInfo.GetVersionInfo(name).FileVersion
    End Function

    Public Shared Function ReadFromGammaModuleFile(modulefile As String) As List(Of String)
        Dim listValues As List(Of String) = New List(Of String)
        ' Decoded as ISO-8859-1. Each line contributes its second semicolon-separated field, and a
        ' line without a semicolon makes the indexing throw.
        Using reader As StreamReader = New StreamReader(modulefile, System.Text.Encoding.GetEncoding("iso-8859-1"))
            While (Not reader.EndOfStream)
                listValues.Add(reader.ReadLine().Split(";"c)(1))
            End While
        End Using
        Return listValues
    End Function

    Public Shared Function ReadFromGammaModuleFile(modulefile As String, ByVal column As Integer) As List(Of String)
        Dim listValues As List(Of String) = New List(Of String)
        Using reader As StreamReader = New StreamReader(modulefile, System.Text.Encoding.GetEncoding("iso-8859-1"))
            While (Not reader.EndOfStream)
                ' column is zero-based, so 1 matches the one-argument overload.
                listValues.Add(reader.ReadLine().Split(";"c)(column))
            End While
        End Using
        Return listValues
    End Function

    Public Shared Sub WriteGammaModuleFile(modulefile As String, values As String())
        If (Not File.Exists(modulefile)) Then
            ' Close releases the handle from File.Create before the writer reopens the file to
            ' append one line of the values joined by semicolons.
            File.Create(modulefile).Close()
        End If

        Using writer As StreamWriter = New StreamWriter(modulefile, True)
            writer.WriteLine(String.Join(";", values))
        End Using
    End Sub


    Public Shared Function UpFileName(strLogFilePath As String) As String
        Dim fileLogName As String
        Dim i As Integer

        ' Builds Log_<date>_N_.txt directly after strLogFilePath, so that path must end with a
        ' separator. i starts at 0, so the first candidate is number 1.
        fileLogName = strLogFilePath & "Log_" & Now.Date.ToString("ddMMyyyy") & "_" & (i + 1) & "_.txt"
        While File.Exists(fileLogName)
            ' Field 2 of the name split on underscores is N, and the loop moves on to N + 1.
            ' Example: with 1 and 2 present it returns number 3.
            i = Integer.Parse(Path.GetFileName(fileLogName).Split("_"c)(2))
            fileLogName = strLogFilePath & "Log_" & Now.Date.ToString("ddMMyyyy") & "_" & (i + 1) & "_.txt"
        End While

        Return fileLogName
    End Function


    ''' <summary>
    ''' Returns the last existing name in the unbroken sequence from 1, or number 1 when number 2 is
    ''' absent. Example: 1 and 2 exist and 3 does not, so number 2 is returned; a gap stops the
    ''' scan.
    ''' </summary>
    Public Shared Function MaxFileName(strLogFilePath As String) As String
        Dim fileLogName As String
        Dim tmp As String
        Dim i As Integer
        i = 1
        fileLogName = strLogFilePath & "Log_" & Now.Date.ToString("ddMMyyyy") & "_" & i & "_.txt"
        tmp = strLogFilePath & "Log_" & Now.Date.ToString("ddMMyyyy") & "_" & (i + 1) & "_.txt"
        While File.Exists(tmp)
            i = i + 1
            fileLogName = strLogFilePath & "Log_" & Now.Date.ToString("ddMMyyyy") & "_" & i & "_.txt"
            tmp = strLogFilePath & "Log_" & Now.Date.ToString("ddMMyyyy") & "_" & (i + 1) & "_.txt"
        End While
        Return fileLogName
    End Function

    Public Shared Sub writeLog(strMessage As String, strLogFile As String)
        writeTxtFile(strMessage, strLogFile)
    End Sub

    Public Shared Sub writeErrorLog(ByVal strMessage As String, ex As String, strLogFile As String)
        writeTxtFile("Errore - " & strMessage & " Possibilil cause: " & vbCrLf & ex, strLogFile)
    End Sub
    Private Shared Sub writeTxtFile(strMessage As String, strLogFile As String)
        Dim fine As Boolean
        Dim i As Integer

        fine = False
        i = 0
        While Not fine
            Try
                ' FileShare.None locks the log during the write. A writer that cannot open it
                ' retries every 100 ms up to 20 times, about two seconds, and then drops the
                ' message without raising.
                Using fs As New IO.FileStream(strLogFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)

                    Using sw As New IO.StreamWriter(fs)
                        sw.WriteLine(Now.ToString("HH.mm.ss") & " - " & strMessage)

                    End Using
                End Using
                fine = True
            Catch
                i += 1
                fine = (i = 20)
                Threading.Thread.Sleep(100)
            End Try
        End While
    End Sub

    Public Shared Sub writeListTxtFile(ByVal strLogFile As String, ByVal array As List(Of String))
        Dim fine As Boolean
        Dim i As Integer

        fine = False
        i = 0
        While Not fine
            Try
                ' Follows the same locking and retry rule as writeTxtFile. The whole list is
                ' written under one open handle, so its lines stay together, tab-indented and
                ' without a time stamp.
                Using fs As New IO.FileStream(strLogFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)

                    Using sw As New IO.StreamWriter(fs)

                        For Each item As String In array
                            sw.WriteLine(vbTab + " - " + item)
                        Next

                    End Using
                End Using
                fine = True
            Catch
                i += 1
                fine = (i = 20)
                Threading.Thread.Sleep(100)
            End Try
        End While
    End Sub

End Class
