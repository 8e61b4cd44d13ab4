' Settings keeps a string dictionary that mirrors an XML config file. Through BindingManager, it
' uses reflection to copy values between that dictionary and the public properties of the
' instantiated subclass. Reading fills the dictionary with every property name, lets ConfigHelper
' replace it with the file's values, then pushes those into the properties. Writing fills the
' dictionary, saves it, and pushes it back. Booleans travel as CStr text and return through CBool.
Imports System.Reflection

Public Class Settings
    Implements ISettings

    Private fileSettings As String
    Public Property FileSettingsXml As String
        Get
            Return fileSettings
        End Get
        Set(value As String)
            fileSettings = value
        End Set
    End Property

    Private internalDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Declared after internalDictionary so that field already exists when this initializer runs;
    ''' BindingManager inspects the runtime type of Me, so subclass properties are bound.
    ''' </summary>
    Private binding As BindingManager = New BindingManager(Me)

    Public Sub WriteConfig()
        binding.Write()
    End Sub

    Public Sub ReadConfig()
        binding.Read()
    End Sub

    Protected Sub Read() Implements ISettings.Read
        ConfigHelper.ReadConfigFormFile(internalDictionary, fileSettings)
    End Sub

    Protected Sub Save() Implements ISettings.Save
        ConfigHelper.WriteSetting(internalDictionary, fileSettings)
    End Sub

    Protected Function GetDictionary() As Dictionary(Of String, String) Implements ISettings.GetDictionary
        Return internalDictionary
    End Function

    Public Sub StampDictionary(dic As Dictionary(Of String, String)) Implements ISettings.StampDictionary
        For Each key As String In dic.Keys
            Debug.WriteLine(key & " :" & dic(key))
        Next
    End Sub

    Public Sub StampDictionary() Implements ISettings.StampDictionary
        For Each key As String In internalDictionary.Keys
            Debug.WriteLine(key & " :" & internalDictionary(key))
        Next
    End Sub

End Class

Friend Class BindingManager
    Private settingsClass As Object
    Private dictionaryClass As Dictionary(Of String, String)
    Private properties As PropertyInfo()
    Private boundSettings As ISettings


    Sub New(obj As Object)
        initFields(obj)
    End Sub

    Public Sub Read()
        ' The dictionary is filled first because ConfigHelper reads only the keys it already
        ' holds.
        InitDictionary()
        boundSettings.Read()
        InitClass()
    End Sub

    Public Sub Write()
        InitDictionary()
        boundSettings.Save()
        InitClass()
    End Sub

    Private Sub InitDictionary()
        dictionaryClass = boundSettings.GetDictionary
        For Each p As PropertyInfo In properties
            ' An empty dictionary gets each property added; otherwise entries are set by name, and
            ' the indexer also adds any that are missing.
            If dictionaryClass.Count = 0 Then
                dictionaryClass.Add(p.Name, CStr(p.GetValue(boundSettings, Nothing)))
            Else
                dictionaryClass(p.Name) = CStr(p.GetValue(boundSettings, Nothing))
            End If
        Next

    End Sub

    Public Sub InitClass()
        For Each p As PropertyInfo In properties
            If p.PropertyType.Name = "Boolean" Then
                ' GetDictionary is fetched for each property because Read swaps in a new
                ' dictionary instance, so the one cached by InitDictionary would be stale.
                p.SetValue(boundSettings, CBool(boundSettings.GetDictionary()(p.Name)), Nothing)
            Else
                p.SetValue(boundSettings, boundSettings.GetDictionary()(p.Name), Nothing)
            End If
        Next

    End Sub

    Private Sub initFields(obj As Object)
        settingsClass = obj
        boundSettings = settingsClass
        properties = settingsClass.GetType.GetProperties
        dictionaryClass = boundSettings.GetDictionary
    End Sub
End Class
