' Runs when the form loads: opens a TCP connection to port 8000 on the local machine, sends the
' single ASCII byte "B" and reads the reply. A reply beginning with "OK" starts GammaUpdater.exe
' and closes the form. Any other reply or exception is shown in a message box numbered by where it
' happened.
Imports System.Net.Sockets
Imports System.Text
Public Class AutoUpdater

    Dim basePath As String = AppDomain.CurrentDomain.BaseDirectory
    Dim clientPath As String
    Dim clientTcp As TcpClient
    Dim netStream As NetworkStream
    Dim updating As Boolean = False
    Dim portserv As Integer
    Dim ipserv As String
    Dim widthVal As Integer
    Dim heightVal As Integer
    Dim err As Boolean
    Dim allModule As List(Of String)
    Dim intr As Boolean = False
    Dim modulesNotFound As Boolean = False
    Dim lastFileUpddate As String = ""
    Dim clickPoint As Boolean = False
    Dim first As Point
    Dim strlogfile As String

    Sub ConnectAutoUpdate()
        Dim data As Byte()
        Try
            err = False
            ' Upper bound 512 gives 513 bytes. Only the bytes a read returns are decoded, so a reply
            ' shorter than two characters makes Substring(0, 2) throw, shown as error 3.
            data = New Byte(512) {}

            Dim responseData As String
            responseData = ""

            ' Finally always resets clientTcp to Nothing, so this branch runs on every call and
            ' each attempt uses a fresh connection.
            If (clientTcp Is Nothing) Then
                clientTcp = New Sockets.TcpClient()
                clientTcp.Connect("127.0.0.1", 8000)
                netStream = clientTcp.GetStream()
            End If

            If (netStream.CanWrite And netStream.CanRead) Then
                Dim sendBytes As Byte() = Encoding.ASCII.GetBytes("B")
                Dim bytesRead As Int32
                updating = True
                netStream.Write(sendBytes, 0, sendBytes.Length)

                Try
                    ' This read's bytes and count are overwritten by the next Read; only the
                    ' second read is decoded. An exception here shows error 1, and the second read
                    ' still runs.
                    bytesRead = netStream.Read(data, 0, data.Length)

                Catch ex As Exception
                    MsgBox("Errore AutoUpdater 1: " & ex.Message, MsgBoxStyle.Critical, "Gamma Updater")
                End Try

                Try
                    bytesRead = netStream.Read(data, 0, data.Length)
                    responseData = System.Text.Encoding.ASCII.GetString(data, 0, bytesRead)

                    If responseData.Substring(0, 2) = "OK" Then
                        Process.Start("GammaUpdater.exe")
                        ' Finally still runs after Exit Sub, so the socket is closed before the
                        ' handler returns.
                        Me.Close()
                        Exit Sub
                    Else
                        MsgBox("Errore AutoUpdater 2: " & responseData, MsgBoxStyle.Critical, "Gamma Updater")
                    End If
                Catch ex As Exception
                    MsgBox("Errore AutoUpdate 3: " & ex.Message, MsgBoxStyle.Critical, "Gamma Updater")
                End Try

            End If
        Catch ex As Exception
            ' err is set only for exceptions outside the two inner Try blocks, such as a failed
            ' Connect.
            err = True
            MsgBox("Errore AutoUpdater 4: " & ex.Message, MsgBoxStyle.Critical, "Gamma Updater")
        Finally
            ' clientTcp was assigned before Connect, so it is not Nothing here even when Connect
            ' threw.
            clientTcp.Close()
            clientTcp = Nothing
            updating = False
        End Try

    End Sub

    Private Sub AutoUpdater_Load(sender As Object, e As EventArgs) Handles Me.Load
        ConnectAutoUpdate()
    End Sub


End Class
