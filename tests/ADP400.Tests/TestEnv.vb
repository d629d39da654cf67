' Test helpers: the app folder and its databases, laid from src/Databases/*.sql as the `run` script does.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestEnv
    Public Const AppFolder As String = "/SDMemory/ADP400"

    Public Function RepoRoot() As String
        Dim dir As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until IO.File.Exists(IO.Path.Combine(dir.FullName, "src", "ADP400.vbproj"))
            dir = dir.Parent
        Loop
        Return dir.FullName
    End Function

    ' Lays every database afresh (or only the one named) and makes the app folder the working directory.
    Public Sub LayDatabases(Optional ByVal only As String = "")
        SQL.DB_Open(False)
        Dim psi As New ProcessStartInfo("bash", """" & IO.Path.Combine(RepoRoot(), "run") & """ reset " & only)
        psi.UseShellExecute = False
        Using p As Process = Process.Start(psi)
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("laying the databases failed")
        End Using
        Environment.CurrentDirectory = AppFolder
    End Sub

    ' Screens a test drives without showing them never reach their own quit, the only thing that stops their
    ' idle-exit timers (plain Timer fields, which Dispose leaves running); one left running ends a later test's
    ' dialog 30 s on. With keep-logged-in 0 they don't start: this sets it and returns the time before.
    Public Function IdleExitOff() As Integer
        IdleExitOff = users.keeploggedin
        users.keeploggedin = 0
    End Function

    ' Ends the controller's thread (a test's own, or one an earlier start left) and closes its port.
    Public Sub StopTec()
        tec.teccontrol.finish = True
        Do While tec.teccontrol.running
            Threading.Thread.Sleep(50)
        Loop
        tec.ComPortTEC.Close()
    End Sub
End Module

' Which shown screens a driver may answer: Mono loads a form on its first message, after it is visible, so a
' screen is answered once it has stayed shown for a tick, and each showing once (a re-shown form has a new window).
Public Class Showings
    Private ReadOnly seen As New HashSet(Of IntPtr), answered As New HashSet(Of IntPtr)

    Public Function Ready(ByVal f As Form) As Boolean
        If Not f.Visible OrElse answered.Contains(f.Handle) OrElse seen.Add(f.Handle) Then Return False
        Return answered.Add(f.Handle)
    End Function
End Class

' The serial device simulator (stubs/DeviceSim) on the app folder's COM links, stopped on Dispose.
Public Class DeviceSim
    Implements IDisposable
    Public ReadOnly Proc As Process

    Public Sub New()
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(RepoRoot(), "stubs/DeviceSim/bin/Debug/net48/DeviceSim.exe") & """ " & AppFolder)
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        Proc = Process.Start(psi)
        Dim line As String
        Do
            line = Proc.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line = "DeviceSim: ready"
    End Sub

    ' Sends a command (rotation, tag) and waits till the simulator has taken it.
    Public Sub Send(ByVal command As String)
        Proc.StandardInput.WriteLine(command)
        Dim line As String
        Do
            line = Proc.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line = "DeviceSim: " & command
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Proc.StandardInput.WriteLine("quit")
        If Not Proc.WaitForExit(5000) Then Proc.Kill()
    End Sub
End Class
