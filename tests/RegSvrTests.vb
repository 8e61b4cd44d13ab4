''' <summary>
''' RegSvr through the kernel32 stand-in, on a native library built here from C source.
''' </summary>
Public Class RegSvrTests
    Inherits TempFolderTest

    Private Function Run(command As String) As Integer
        ' The command is wrapped in double quotes for sh -c, so it must not contain double quotes
        ' itself; the result is the shell's exit code.
        Using p As Process = Process.Start(New ProcessStartInfo("/bin/sh", "-c """ & command & """") With {.UseShellExecute = False})
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub RegisterAndUnregisterCallTheLibrarysOwnExports()
        Dim mark As String = Path.Combine(folder, "mark")
        ' The C source appends "reg;" and "unreg;" to the mark file from its two exports, with the
        ' mark path written into the source.
        IO.File.WriteAllText(Path.Combine(folder, "com.c"),
            "#include <stdio.h>" & vbLf &
            "static int put(const char *s) { FILE *f = fopen(""" & mark & """, ""a""); fputs(s, f); fclose(f); return 0; }" & vbLf &
            "int DllRegisterServer(void) { return put(""reg;""); }" & vbLf &
            "int DllUnregisterServer(void) { return put(""unreg;""); }" & vbLf)
        ' gcc must exit with 0; -shared -fPIC builds a shared library under the .ocx name.
        Assert.Equal(0, Run("gcc -shared -fPIC -o " & folder & "/com.ocx " & folder & "/com.c"))

        Using rr As New RegSvr()
            rr.RegisterComDLL(folder & "\com.ocx")
        End Using
        Using rr As New RegSvr()
            rr.UnRegisterComDLL(folder & "\com.ocx")
        End Using
        ' "reg;unreg;" shows that each export was called once, in order.
        Assert.Equal("reg;unreg;", IO.File.ReadAllText(mark))
    End Sub

    <Fact>
    Public Sub AFileThatIsNotALibraryThrows()
        Dim notALibrary As String = Path.Combine(folder, "testo.dll")
        IO.File.WriteAllText(notALibrary, "non una libreria")
        Using rr As New RegSvr()
            ' A file that is not a library makes registration throw Win32Exception.
            Assert.Throws(Of ComponentModel.Win32Exception)(Sub() rr.RegisterComDLL(notALibrary))
        End Using
    End Sub

    <Fact>
    Public Sub ExecCmdRunsACommandAndWaitsForIt()
        Using rr As New RegSvr()
            ' The command sleeps 1 s before touching the file, so the file existing right after
            ' ExecCmd shows that ExecCmd waited for the command.
            rr.ExecCmd("sh -c 'sleep 1; touch " & folder & "\fatto'")
        End Using
        Assert.True(IO.File.Exists(Path.Combine(folder, "fatto")))
    End Sub
End Class
