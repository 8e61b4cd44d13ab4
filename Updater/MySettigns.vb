''' <summary>
''' Settings subclass whose public properties are the keys bound to the XML settings file. These
''' properties are paths, a client address and port, and two flags. BindingManager reads every
''' public property of the runtime type, so each one here, plus the inherited FileSettingsXml,
''' becomes an add element named after the property. The private fields only back those properties,
''' and the Boolean ones are stored as the strings True or False.
''' </summary>
Public Class MySettigns
    Inherits Settings

    Private logFile As String
    Private serverPath As String
    Private clientPath As String
    Private clientIp As String
    Private clientPort As String
    Private crystalServerPath As String
    Private crystalClientPath As String
    Private updaterPath As String
    Private iniFile As String
    Private serverIp As String
    Private config As Boolean
    Private diff As Boolean
    Private settingDictionary As Dictionary(Of String, String)

    Public Sub New(file As String)
        ' FileSettingsXml must be set before ReadConfig or WriteConfig, since both hand it to
        ' ConfigHelper as the file path.
        FileSettingsXml = file
    End Sub

    Public Sub New(file As String, read As Boolean)
        FileSettingsXml = file
        ' Me.Read calls the protected Settings.Read, which refreshes only keys already in the
        ' internal dictionary and leaves the properties untouched; ReadConfig is the call that
        ' also assigns them.
        If read Then Me.Read()
    End Sub

    Public Property IsConfigured As Boolean
        Get
            Return config
        End Get
        Set(value As Boolean)
            config = value
        End Set
    End Property

    Public Property DiffUpdate As Boolean
        Get
            Return diff
        End Get
        Set(value As Boolean)
            diff = value
        End Set
    End Property

    Public Property LandaTiaFileIniPath As String
        Get
            Return iniFile
        End Get
        Set(value As String)
            iniFile = value
        End Set
    End Property

    Public Property UpdtaterUpdatePath As String
        Get
            Return updaterPath
        End Get
        Set(value As String)
            updaterPath = value
        End Set
    End Property

    Public Property CrystalPathClient As String
        Get
            Return crystalClientPath
        End Get
        Set(value As String)
            crystalClientPath = value
        End Set
    End Property

    Public Property CrystalPathServer As String
        Get
            Return crystalServerPath
        End Get
        Set(value As String)
            crystalServerPath = value
        End Set
    End Property

    Public Property LogFilePath As String
        Get
            Return logFile
        End Get
        Set(value As String)
            logFile = value
        End Set
    End Property

    Public Property GammaServerPath As String
        Get
            Return serverPath
        End Get
        Set(value As String)
            serverPath = value
        End Set
    End Property

    Public Property IpClient As String
        Get
            Return clientIp
        End Get
        Set(value As String)
            clientIp = value
        End Set
    End Property

    Public Property PortClient As String
        Get
            Return clientPort
        End Get
        Set(value As String)
            clientPort = value
        End Set
    End Property

    Public Property GammaClientPath As String
        Get
            Return clientPath
        End Get
        Set(value As String)
            clientPath = value
        End Set
    End Property
End Class
