''' <summary>
''' Launches programs on a Windows CE device, either through the coredll CreateProcess call or the
''' VB Shell function, and runs start-up programs listed in a configuration file on the storage
''' card. RunStartup reads the file line by line, skips comments and paths that do not exist, splits
''' each path at its last backslash and hands directory and file name to RunProgram. RunProgram
''' makes that directory current, starts the program and ends the application on success, or returns
''' the Win32 error code on failure. Process details are kept in one module-level field shared by
''' every call.
''' </summary>
Module RunAndShell
    Private Processinf As ProcessInfo

    <System.Runtime.InteropServices.DllImport("coredll.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> Public Function CreateProcess(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef imageName As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef cmdLine As String, ByVal lpProcessAttributes As IntPtr, ByVal lpThreadAttributes As IntPtr, ByVal boolInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As IntPtr, ByVal lpszCurrentDir As IntPtr, ByVal si As Byte(), ByRef pi As ProcessInfo) As Integer

    End Function


    Public Structure ProcessInfo
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public Processid As Integer
        Public ThreadID As Integer
    End Structure
    <System.Runtime.InteropServices.DllImport("coredll.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> Public Function GetLastError() As Integer
    End Function
    Public Function RunProgram(ByVal OurDir As String, ByVal src As String) As Integer
        Dim dwCreationFlags As Integer = 0
        Dim iRet As Integer

        ' Dim SI(128) gives a zeroed 129-byte buffer passed as the start-up information argument.
        Dim SI(128) As Byte

        If System.IO.File.Exists(OurDir & src) Then
            System.IO.Directory.SetCurrentDirectory(OurDir)
            ' dwCreationFlags is passed for both the inherit-handles flag and the creation flags,
            ' so both are zero.
            iRet = CreateProcess(OurDir & src, "", IntPtr.Zero, IntPtr.Zero, dwCreationFlags, dwCreationFlags, IntPtr.Zero, IntPtr.Zero, SI, Processinf)
            If iRet Then
                Application.Exit()
                ' Mono's Exit ends only the innermost dialog's loop; the ones below it would wait on
                ' with every window gone, so the program ends here.
                End
                Return 0
            Else
                ' SetLastError on the import makes the failure code available here, and it becomes
                ' the return value.
                iRet = GetLastError()
                Return iRet
            End If
        Else
            MsgBox("App does not exist " & src)
            ' 2 tells the caller the program file was not found.
            Return 2
        End If

    End Function
    Public Function ShellProgram(ByVal OurDir As String, ByVal src As String) As Integer

        If System.IO.File.Exists(OurDir & src) Then
            System.IO.Directory.SetCurrentDirectory(OurDir)
            ' With Wait set to True, Shell blocks until the started program ends before 0 is
            ' returned.
            Shell(OurDir & src, AppWinStyle.MaximizedFocus, True)
            Return 0
        Else
            MsgBox("App does not exist " & src)
            Return 2
        End If

    End Function
    Public Function RunStartup() As Integer
        Dim Str As IO.StreamReader
        Dim Readstr As String
        Dim OurStr As String
        Dim Pos As Integer
        Dim Path As String
        Dim App As String

        ' An absent configuration file makes the StreamReader constructor throw.
        Str = New IO.StreamReader("\sdmemory\autostart.cfg")
        OurStr = ""
        Readstr = Str.ReadLine()

        While Not (Readstr Is Nothing)
            Readstr = Trim(Readstr)
            ' Lines starting with a semicolon are comments; blank lines fail File.Exists and are
            ' skipped as well.
            If Not (Left(Readstr, 1) = ";") Then

                If IO.File.Exists(Readstr) Then
                    OurStr = Readstr
                    ' For \sdmemory\app\run.exe, Pos is 14, Path is \sdmemory\app\ with its
                    ' trailing backslash and App is run.exe; a path without a backslash gives 0
                    ' and is skipped.
                    Pos = InStrRev(Readstr, "\")
                    If Pos Then
                        Path = Left(Readstr, Pos)
                        App = Mid(Readstr, Pos + 1)
                        RunProgram(Path, App)
                    End If
                End If
            End If
            Readstr = Str.ReadLine()
        End While
        Str.Close()
        ' Reaching here means no entry ended the program, and 2 is returned regardless of what the
        ' launches returned.
        Return 2
    End Function

End Module
