Imports System.Windows.Forms

''' <summary>
''' Configurazione's start: the dialog on the settings file beside the program, saved on OK.
''' </summary>
Public Class ConfigurazioneTests
    Implements IDisposable

    Private ReadOnly file As String = Configurazione.Program.SettingsFile

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(file)
    End Sub

    Private Sub WriteSettings(ParamArray keys() As String)
        ' The file is created before it is loaded, because LoadConfigDocument throws "No
        ' configuration file found." on a missing file.
        ConfigHelper.CreateConfigFile(file)
        Dim doc As XmlDocument = ConfigHelper.LoadConfigDocument(file)
        For i As Integer = 0 To keys.Length - 1 Step 2
            ConfigHelper.WriteSetting(keys(i), keys(i + 1), doc, file)
        Next
    End Sub

    ''' <summary>
    ''' Shows the dialog, lets the test act on it and presses OK; message boxes are closed.
    ''' </summary>
    Private Function Run(act As Action(Of Form)) As Form
        Dim dialog As Form = Configurazione.Program.CreateDialog()
        ' Showing the dialog and pumping messages lets its load code fill the controls before act
        ' reads or changes them.
        dialog.Show()
        Application.DoEvents()
        act(dialog)
        ' PerformClick can open a message box, which runs its own modal loop and does not return
        ' until it is closed. This Windows Forms timer still ticks inside that loop, and every 200
        ' ms it closes every open form except the dialog, so the click returns.
        Dim closer As New Timer() With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    ' The open forms are copied with ToList first, because closing
                                    ' a form changes Application.OpenForms while it is being
                                    ' enumerated.
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        If f IsNot dialog Then f.Close()
                                    Next
                                End Sub
        closer.Start()
        CType(dialog.Controls.Find("btnOk", True)(0), Button).PerformClick()
        closer.Stop()
        ' Pumping messages once more lets the close that OK started complete, so the tests can
        ' assert dialog.IsDisposed.
        Application.DoEvents()
        Return dialog
    End Function

    Private Shared Function Control(Of T As Control)(dialog As Form, name As String) As T
        ' Searches all nested controls and takes the first match; a missing name gives an empty
        ' array, so (0) throws IndexOutOfRangeException.
        Return CType(dialog.Controls.Find(name, True)(0), T)
    End Function

    <Fact>
    Public Sub OkSavesTheForceRegistrationBox()
        ' LogFilePath ends in a backslash, so the test also checks that the value is saved back
        ' unchanged.
        WriteSettings("IpClient", "127.0.0.1", "PortClient", "8000", "RegisterAll", "0", "LogFilePath", "/var/log\")
        Dim dialog As Form = Run(Sub(d) Control(Of CheckBox)(d, "chkForceRegister").Checked = True)
        Assert.True(dialog.IsDisposed)
        Assert.Equal("1", ConfigHelper.ReadConfigFromFile(file, "RegisterAll"))
        Assert.Equal("/var/log\", ConfigHelper.ReadConfigFromFile(file, "LogFilePath"))
        Assert.Equal("8000", ConfigHelper.ReadConfigFromFile(file, "PortClient"))

        ' Reopening the dialog reads the saved file, so the box starts checked from RegisterAll
        ' "1"; unchecking it and pressing OK writes "0".
        Run(Sub(d) Assert.True(Control(Of CheckBox)(d, "chkForceRegister").Checked))
        Assert.Equal("1", ConfigHelper.ReadConfigFromFile(file, "RegisterAll"))
        Run(Sub(d) Control(Of CheckBox)(d, "chkForceRegister").Checked = False)
        Assert.Equal("0", ConfigHelper.ReadConfigFromFile(file, "RegisterAll"))
    End Sub

    <Fact>
    Public Sub AFileWithoutPortShowsTheDefaultAndSavesIt()
        WriteSettings("IpClient", "")
        Run(Sub(d)
                Assert.Equal("8000", Control(Of TextBox)(d, "txbPort").Text)
                Assert.Equal("127.0.0.1", Control(Of TextBox)(d, "txbIp").Text)
            End Sub)
        Assert.Equal("8000", ConfigHelper.ReadConfigFromFile(file, "PortClient"))
        Assert.Equal("127.0.0.1", ConfigHelper.ReadConfigFromFile(file, "IpClient"))
    End Sub

    <Fact>
    Public Sub WithoutAFileItSaysSoAndWritesNothing()
        ' With no settings file, Label5 reports the missing file, and OK writes nothing even after
        ' the box is checked.
        Run(Sub(d)
                Assert.Equal("File di configurazione mancate", Control(Of Label)(d, "Label5").Text)
                Control(Of CheckBox)(d, "chkForceRegister").Checked = True
            End Sub)
        Assert.False(IO.File.Exists(file))
    End Sub
End Class
