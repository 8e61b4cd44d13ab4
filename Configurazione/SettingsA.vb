' Form that shows a client port, IP and register-all flag read from a settings file and returns
' the edited values through the ev event. FileSettings must be set before the form loads, because
' the Load handler reads that path once to fill the text boxes and check box. Pressing OK copies
' the controls into the fields, raises ev and closes the form. Text comparison mode makes string
' comparisons here case-insensitive.
Option Compare Text

Public Class SettingsA

    Dim serverPort As String
    Dim serverIp As String
    Dim registerAll As Boolean
    Dim settingsFile As String
    ''' <summary>
    ''' Raised only from the OK handler, so subscribers must attach before the user confirms.
    ''' </summary>
    Public Event ev As evEventHandler
    Public Delegate Sub evEventHandler(e As EventOfAdvancedSettingsArgs)
    Public Class EventOfAdvancedSettingsArgs
        Inherits EventArgs
        Dim ipServer As String
        Dim portServer As String
        Dim assemblyUpdaterPath As String
        Dim regAll As Boolean
        Sub New(ip As String, port As String, rAll As Boolean)
            ipServer = ip
            portServer = port
            regAll = rAll
        End Sub

        Public Property Ip As String
            Get
                Return ipServer
            End Get
            Set(value As String)
                ipServer = value
            End Set
        End Property
        Public Property Port As String
            Get
                Return portServer
            End Get
            Set(value As String)
                portServer = value
            End Set
        End Property
        Public Property RegisterAll As Boolean
            Get
                Return regAll
            End Get
            Set(value As Boolean)
                regAll = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Read only by the Load handler; setting it after the form has loaded has no effect on the
    ''' shown values.
    ''' </summary>
    Public WriteOnly Property FileSettings As String
        Set(value As String)
            settingsFile = value
        End Set
    End Property
    ''' <summary>
    ''' Handlers of ev run synchronously with the edited values before Close is called.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        serverIp = txbIp.Text
        serverPort = txbPort.Text
        registerAll = chkForceRegister.Checked
        RaiseEvent ev(New EventOfAdvancedSettingsArgs(serverIp, serverPort, registerAll))
        Me.Close()
    End Sub

    ''' <summary>
    ''' Appends a backslash to each non-empty TextBox that is a direct child of the group box, so
    ''' "C:\data" becomes "C:\data\"; nested controls are not visited.
    ''' </summary>
    Private Sub CheckIfLastCharIsSlash(g As GroupBox)
        For Each tx As Control In g.Controls
            If tx.GetType Is GetType(TextBox) Then
                If Not String.IsNullOrEmpty(tx.Text) Then
                    If Not tx.Text(tx.Text.Length - 1) = "\" Then tx.Text &= "\"
                End If
            End If
        Next
    End Sub

    Private Sub SettingsA_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If System.IO.File.Exists(settingsFile) Then
            Try
                Try
                    serverPort = ConfigHelper.ReadConfigFromFile(settingsFile, "PortClient")
                Catch ex As Exception
                    serverPort = "8000"
                End Try
            Finally
                ' Covers both a failed read and an empty result, so the port box always gets a
                ' value, "8000" by default.
                If String.IsNullOrEmpty(serverPort) Then serverPort = "8000"
                txbPort.Text = serverPort
            End Try

            Try
                Try
                    serverIp = ConfigHelper.ReadConfigFromFile(settingsFile, "IpClient")
                Catch ex As Exception
                    serverIp = "127.0.0.1"
                End Try
            Finally
                If String.IsNullOrEmpty(serverIp) Then serverIp = "127.0.0.1"
                txbIp.Text = serverIp
            End Try

            ' Any stored value other than "1", or a failed read, leaves the flag False.
            registerAll = False
            Try
                Try
                    registerAll = ConfigHelper.ReadConfigFromFile(settingsFile, "RegisterAll") = "1"
                Catch ex As Exception

                End Try
            Finally
                chkForceRegister.Checked = registerAll
            End Try

        Else
            ' The controls keep their designer values in this case.
            Label5.Text = "File di configurazione mancate"
        End If
    End Sub
End Class
