' Runs a COM library's own registration or unregistration export inside this process, and
' separately runs command lines as child processes. RegisterComDLL and UnRegisterComDLL choose the
' route by file name. One particular control goes to RegisterUnRegisterActiveXComponent, which
' preloads a helper library and runs the export on a native thread with a 20-second limit. Every
' other file goes to CallPointerMethod, which calls the export on the caller's thread. Only hLib
' persists between calls, and Dispose frees it.
Imports System
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports System.threading

#Region " Register/UnRegister ActiveX DLL/Controls COM without the use of regsvr32 / regsvr64 "

''' <summary>
''' Registers a COM library by calling its own DllRegisterServer or DllUnregisterServer export
''' in this process, instead of starting regsvr32. A library loaded by CallPointerMethod stays
''' loaded until the next call or Dispose.
''' </summary>
Public Class RegSvr
    Implements IDisposable
    ' --------------------------------------------------------------------------
    ' PinvoKe-ing the Process creation methods for executing commands
    ' --------------------------------------------------------------------------

    Friend Declare Function CreateProcess Lib "kernel32" Alias "CreateProcessA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpAppName As String, ByVal lpCommandLine As String, ByVal lpProcessAttributes As Integer, ByVal lpThreadAttributes As Integer, ByVal bInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As Integer, ByVal lpCurrentDirectory As Integer, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer
    Friend Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Friend Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Friend Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Friend Declare Function GetExitCodeThread Lib "kernel32" (ByVal hThread As Integer, ByRef lpExitCode As Integer) As Integer
    ''' <summary>
    ''' The export's address becomes the thread's start routine, and zeros for the other arguments
    ''' give a thread that starts at once with default settings.
    ''' </summary>
    Friend Declare Function CreateThread Lib "kernel32" (ByRef lpThreadAttributes As Object, ByVal dwStackSize As Integer, ByVal lpStartAddress As Integer, ByVal lParameter As Integer, ByVal dwCreationFlags As Integer, ByRef lpThreadId As Integer) As Integer
    Friend Declare Sub ExitThread Lib "kernel32" (ByVal dwExitCode As Integer)
    Friend Declare Function TerminateThread Lib "kernel32" (ByVal hThread As Integer, ByVal dwExitCode As Integer) As Integer
    ' --------------------------------------------------------------------------
    ' PinvoKe-ing the Library functions
    ' --------------------------------------------------------------------------

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function FreeLibrary(ByVal hModule As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' GetProcAddress exists in kernel32 only under this exact name and takes an ANSI name, so
    ''' ExactSpelling stops the marshaller from searching for an A-suffixed variant.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Friend Shared Function GetProcAddress(ByVal hModule As IntPtr, ByVal procName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function LoadLibrary(ByVal lpFileName As String) As IntPtr
    End Function

    ' --------------------------------------------------------------------------
    ' Private Constants and Methods, some standard constants, defined in API
    ' --------------------------------------------------------------------------

    Friend Const PROC_REG As String = "DllRegisterServer"
    Friend Const PROC_UNREG As String = "DllUnregisterServer"
    Friend Const WH_SHELL As Short = 10
    Friend Const NORMAL_PRIORITY_CLASS As Integer = &H20
    ''' <summary>
    ''' &amp;HFFFFS is the Short value -1, and passed to WaitForSingleObject's Integer parameter it
    ''' widens to -1, whose bit pattern 0xFFFFFFFF is the wait-forever timeout.
    ''' </summary>
    Friend Const INFINITE As Short = &HFFFFS

    ' --------------------------------------------------------------------------

    Friend Delegate Function PointerToMethodInvoker() As Integer

    ''' <summary>
    ''' Holds the module loaded by CallPointerMethod so the export's code stays mapped after the
    ''' call. The next call or Dispose frees it.
    ''' </summary>
    Private hLib As IntPtr

    Public Const WAIT_FAILED As Integer = -1

    ' --------------------------------------------------------------------------

    Friend Structure PROCESS_INFORMATION
        Dim hProcess As Integer
        Dim hThread As Integer
        Dim dwProcessID As Integer
        Dim dwThreadID As Integer
    End Structure

    ' --------------------------------------------------------------------------

    Friend Structure STARTUPINFO
        ''' <summary>
        ''' CreateProcess reads cb to learn the structure's size, and ExecCmd sets it with Len while
        ''' leaving every other field empty.
        ''' </summary>
        Dim cb As Integer
        Dim lpReserved As String
        Dim lpDesktop As String
        Dim lpTitle As String
        Dim dwX As Integer
        Dim dwY As Integer
        Dim dwXSize As Integer
        Dim dwYSize As Integer
        Dim dwXCountChars As Integer
        Dim dwYCountChars As Integer
        Dim dwFillAttribute As Integer
        Dim dwFlags As Integer
        Dim wShowWindow As Short
        Dim cbReserved2 As Short
        Dim lpReserved2 As Integer
        Dim hStdInput As Integer
        Dim hStdOutput As Integer
        Dim hStdError As Integer
    End Structure


    ' --------------------------------------------------------------------------

    Private Sub CallPointerMethod(ByVal methodName As String, ByVal filePath As String)
        Dim p As IntPtr
        Dim m As PointerToMethodInvoker

        ' Only one module is held at a time: a library left from a previous call is freed before
        ' the next is loaded, and hLib keeps the new one mapped.
        If IntPtr.Zero <> hLib Then FreeLibrary(hLib)
        hLib = LoadLibrary(filePath)
        If IntPtr.Zero = hLib Then
            Dim errorCode As Integer = Marshal.GetLastWin32Error()
            Throw New ComponentModel.Win32Exception(errorCode, "Failed to load library.")
        End If

        p = GetProcAddress(hLib, methodName)
        ' A file without the requested export raises here, but hLib stays loaded until the next
        ' call or Dispose.
        If IntPtr.Zero = p Then
            Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If

        ' The delegate mirrors the export's shape of no arguments and an Integer result, and that
        ' result is discarded, so only load or lookup failures raise.
        m = CType(Marshal.GetDelegateForFunctionPointer(p, GetType(PointerToMethodInvoker)), PointerToMethodInvoker)

        m.Invoke()
    End Sub


    ' --------------------------------------------------------------------------
    ' A more user friendly name for the method. Not that it matters anyway!
    ' --------------------------------------------------------------------------
    Public Sub RegisterComDLL(ByVal filePath As String)
        ' The check is a case-sensitive substring search on the trimmed file name, so only names
        ' with this exact spelling take the threaded route.
        If System.IO.Path.GetFileName(filePath).Trim.IndexOf("zHexUniControls42.ocx") > -1 Then
            RegisterUnRegisterActiveXComponent(filePath, PROC_REG)
        Else
            CallPointerMethod(PROC_REG, filePath)
        End If
    End Sub

    ' --------------------------------------------------------------------------
    ' A more user friendly name for the method. Not that it matters anyway!
    ' --------------------------------------------------------------------------
    Public Sub UnRegisterComDLL(ByVal filePath As String)
        If System.IO.Path.GetFileName(filePath).Trim.IndexOf("zHexUniControls42.ocx") > -1 Then
            RegisterUnRegisterActiveXComponent(filePath, PROC_UNREG)
        Else
            CallPointerMethod(PROC_UNREG, filePath)
        End If
    End Sub
    ' --------------------------------------------------------------------------
    ' A pure .Net way of registering/unregistering ActiveX dll/controls
    ' --------------------------------------------------------------------------
    Public Sub RegisterUnRegisterActiveXComponent(ByVal ActiveXFileName As String, ByVal ProcedureName As String)

        ' Handles and the export address are kept as Integer, so each IntPtr result is narrowed
        ' with CInt and 0 stands for failure.
        Dim LibHandleUniCOWS As Integer
        Dim LibHandle As Integer
        Dim ProcHandle As Integer

        Dim ThreadId As Integer

        Dim ThreadHandle As Integer
        Dim returnCode As Integer

        Dim ExitCodeCreate As Boolean

        Dim errorCode As Integer
        LibHandleUniCOWS = 0
        LibHandle = 0

        If System.IO.Path.GetFileName(ActiveXFileName).Trim.IndexOf("zHexUniControls42.ocx") > -1 Then
            ' The helper is loaded from the control's own folder before the control, so it is
            ' already mapped when the control loads, and a failed helper load leaves the handle at
            ' 0.
            LibHandleUniCOWS = CInt(LoadLibrary(System.IO.Path.GetDirectoryName(ActiveXFileName) & "\unicows.dll"))
        End If

        LibHandle = CInt(LoadLibrary(ActiveXFileName))
        ' A control that fails to load ends the method silently, with no exception, unlike
        ' CallPointerMethod.
        If LibHandle = 0 Then
            Exit Sub
        End If

        ProcHandle = CInt(GetProcAddress(LibHandle, ProcedureName))
        ' Both 0 and 1 count as no export, so the libraries are freed and the method returns
        ' without raising.
        If ProcHandle = 0 Or ProcHandle = 1 Then
            Call FreeLibrary(LibHandle)
            If LibHandleUniCOWS <> 0 Then
                Call FreeLibrary(LibHandleUniCOWS)
            End If
        Else
            ThreadHandle = CreateThread(0, 0, ProcHandle, 0, 0, ThreadId)
            If ThreadHandle = 0 Then
                Call FreeLibrary(LibHandle)
                If LibHandleUniCOWS <> 0 Then
                    Call FreeLibrary(LibHandleUniCOWS)
                End If
            Else
                ExitCodeCreate = False
                ' Every branch inside either sets ExitCodeCreate or throws, so the body runs once
                ' and the flag only marks that the single wait was handled.
                While ExitCodeCreate = False
                    ' The wait lasts up to 20000 ms, which is 20 seconds. 0 means the thread
                    ' finished, WAIT_FAILED means the wait itself failed, and anything else is
                    ' treated as time running out.
                    returnCode = WaitForSingleObject(ThreadHandle, 20000)
                    If returnCode = WAIT_FAILED Then
                        ' Declare functions record the last error, so the code is captured before
                        ' CloseHandle can replace it.
                        errorCode = Marshal.GetLastWin32Error()
                        CloseHandle(ThreadHandle)
                        If ProcedureName = PROC_REG Then
                            Throw New ComponentModel.Win32Exception(errorCode, ActiveXFileName + " non registrato.")
                        Else
                            Throw New ComponentModel.Win32Exception(errorCode, ActiveXFileName + " non deregistrato.")
                        End If
                    ElseIf returnCode = 0 Then 'OK
                        ' Success means only that the thread ended, because the export's own
                        ' return code is not read.
                        CloseHandle(ThreadHandle)
                        FreeLibrary(LibHandle)
                        If LibHandleUniCOWS <> 0 Then
                            Call FreeLibrary(LibHandleUniCOWS)
                        End If
                        ExitCodeCreate = True
                    Else 'must be timeout...
                        ' The worker is ended before the libraries its code runs in are freed.
                        GetExitCodeThread(ThreadHandle, returnCode)
                        TerminateThread(ThreadHandle, returnCode)
                        CloseHandle(ThreadHandle)
                        FreeLibrary(LibHandle)
                        If LibHandleUniCOWS <> 0 Then
                            Call FreeLibrary(LibHandleUniCOWS)
                        End If
                        ExitCodeCreate = True
                    End If
                End While
            End If
        End If

    End Sub


    Public Sub ExecCmd(CommandLineToExecute As String)
        Dim threadInfo As New PROCESS_INFORMATION
        Dim startInfo As New STARTUPINFO
        startInfo.cb = Len(startInfo)
        Dim l As Integer
        ' A null application name makes CreateProcess take the program from the command line's
        ' first token. Handles are inherited, and vbNullString converts to 0, so the child starts
        ' in this process's current directory.
        l = CreateProcess(Nothing, CommandLineToExecute, 0, 0, 1, NORMAL_PRIORITY_CLASS, 0, vbNullString, startInfo, threadInfo)
        If l = 0 Then
            Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If
        ' The wait has no time limit, so ExecCmd blocks until the child exits, and the wait result
        ' in l is then overwritten with the exit code.
        l = WaitForSingleObject(threadInfo.hProcess, INFINITE)
        GetExitCodeProcess(threadInfo.hProcess, l)
        CloseHandle(threadInfo.hThread)
        CloseHandle(threadInfo.hProcess)
        ' A nonzero exit code is only shown to the user and ExecCmd returns normally, whereas a
        ' failed start raises a Win32Exception.
        If l <> 0 Then
            MsgBox("Exit code from " & CommandLineToExecute & " : " & l, MsgBoxStyle.Exclamation)
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' This flag guards Dispose so hLib is freed once, and because the class declares no finalizer,
    ''' only an explicit Dispose releases it.
    ''' </summary>
    Private disposedValue As Boolean = False ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
            If IntPtr.Zero <> hLib Then
                FreeLibrary(hLib)
                hLib = IntPtr.Zero
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region

End Class
#End Region
