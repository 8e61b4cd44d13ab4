''' <summary>
''' Module files: written by WriteGammaModuleFile, read back by ReadFromGammaModuleFile.
''' </summary>
Public Class ModuleFileTests
    <Fact>
    Public Sub WrittenRowsAreReadBackByColumn()
        Dim file As String = Path.Combine(Path.GetTempPath(), "gu_moduli_" & Guid.NewGuid().ToString("N") & ".csv")
        Try
            ' Each call appends one row whose fields are joined by ";".
            ConfigHelper.WriteGammaModuleFile(file, {"Contabilita", "CONTAB"})
            ConfigHelper.WriteGammaModuleFile(file, {"Magazzino", "MAGAZ"})
            ' With no column given the folder column, 1, is read; column 0 gives the names.
            Assert.Equal({"CONTAB", "MAGAZ"}, ConfigHelper.ReadFromGammaModuleFile(file))
            Assert.Equal({"Contabilita", "Magazzino"}, ConfigHelper.ReadFromGammaModuleFile(file, 0))

            IO.File.AppendAllText(file, "SenzaSeparatore" & vbCrLf)
            ' A row with no ";" has no column 1, so reading it throws IndexOutOfRangeException.
            Assert.Throws(Of IndexOutOfRangeException)(Function() ConfigHelper.ReadFromGammaModuleFile(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
