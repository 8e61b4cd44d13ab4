''' <summary>
''' ConfigHelper's numbered daily logs and folder search.
''' </summary>
Public Class LogTests
    Inherits TempFolderTest

    Private Function LogName(n As Integer) As String
        ' Builds "Log_", today's date as ddMMyyyy, "_", n and "_.txt"; for example, n = 3 gives a
        ' name ending in "_3_.txt".
        Return Path.Combine(folder, "Log_" & Now.Date.ToString("ddMMyyyy") & "_" & n & "_.txt")
    End Function

    <Fact>
    Public Sub LogNamesAreNumberedPerDay()
        ' Both ConfigHelper calls take the folder with a trailing separator.
        Dim logFolder As String = folder & Path.DirectorySeparatorChar
        ' In an empty folder both the next name and the last name are number 1.
        Assert.Equal(LogName(1), ConfigHelper.UpFileName(logFolder))
        Assert.Equal(LogName(1), ConfigHelper.MaxFileName(logFolder))
        ConfigHelper.writeLog("primo", LogName(1))
        ConfigHelper.writeLog("secondo", LogName(2))
        ConfigHelper.writeLog("quarto", LogName(4))
        ' With logs 1, 2 and 4, UpFileName gives 3, the first unused number, and MaxFileName gives
        ' 2, the last number before the gap, so log 4 is passed over.
        Assert.Equal(LogName(3), ConfigHelper.UpFileName(logFolder))
        Assert.Equal(LogName(2), ConfigHelper.MaxFileName(logFolder))
    End Sub

    <Fact>
    Public Sub LogLinesAreAppended()
        ConfigHelper.writeLog("avvio", LogName(1))
        ConfigHelper.writeErrorLog("copia", "disco pieno", LogName(1))
        ' Each line of the list is written as a tab followed by " - " and the text.
        ConfigHelper.writeListTxtFile(LogName(1), New List(Of String) From {"Copiato a.dll", "Registrato a.dll"})
        Dim lines As String() = IO.File.ReadAllLines(LogName(1))
        Assert.EndsWith(" - avvio", lines(0))
        Assert.EndsWith(" - Errore - copia Possibilil cause: ", lines(1))
        ' writeErrorLog writes a header line and puts the cause, "disco pieno", on the next line.
        Assert.Equal({"disco pieno", vbTab & " - Copiato a.dll", vbTab & " - Registrato a.dll"}, lines.Skip(2))
    End Sub

    <Fact>
    Public Sub GetAllDirectoriesFindsMatchesAtEveryDepth()
        For Each d As String In {"a/bin", "a/x/bin", "b/y", "bin"}
            Directory.CreateDirectory(Path.Combine(folder, d))
        Next
        ' Removing the folder and its separator turns each FullName into a path relative to the
        ' folder.
        Dim found = ConfigHelper.GetAllDirectories(folder, "bin").Select(Function(d) d.FullName.Substring(folder.Length + 1))
        Assert.Equal({"a/bin", "a/x/bin", "bin"}, found.OrderBy(Function(d) d))
        ' An empty pattern matches every directory at every depth: a, a/bin, a/x, a/x/bin, b, b/y
        ' and bin, seven in all.
        Assert.Equal(7, ConfigHelper.GetAllDirectories(folder, "").Length)
    End Sub
End Class
