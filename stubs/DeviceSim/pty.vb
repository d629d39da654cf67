' Stand-in for a serial port of the instrument: a pseudo-terminal whose other end (linked as
' COMn in the program's working directory) the program opens with System.IO.Ports.SerialPort.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class classpty

    <DllImport("libc", SetLastError:=True)> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function open(ByVal path As String, ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function read(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function write(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function tcgetattr(ByVal fd As Integer, ByVal termios() As Byte) As Integer
    End Function
    <DllImport("libc")> Private Shared Sub cfmakeraw(ByVal termios() As Byte)
    End Sub
    <DllImport("libc", SetLastError:=True)> Private Shared Function tcsetattr(ByVal fd As Integer, ByVal actions As Integer, ByVal termios() As Byte) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function symlink(ByVal target As String, ByVal linkpath As String) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function unlink(ByVal path As String) As Integer
    End Function

    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100

    Private master As Integer
    Private slave As Integer
    Private inbuf(255) As Byte
    Private incount As Integer = 0
    Private inpos As Integer = 0
    Private writelock As New Object
    Public linkpath As String
    Public slavename As String

    ''' <summary>
    ''' Opens a pty, keeps its slave end open (so the master lives on when the program closes and
    ''' reopens the port), sets it raw, and links linkpath to the slave device.
    ''' </summary>
    Public Sub New(ByVal linkpath As String)
        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then Throw New IO.IOException("pty: " & Marshal.GetLastWin32Error())
        slavename = Marshal.PtrToStringAnsi(ptsname(master))
        slave = open(slavename, O_RDWR Or O_NOCTTY)
        Dim termios(255) As Byte
        tcgetattr(slave, termios)
        cfmakeraw(termios)
        tcsetattr(slave, 0, termios)
        Me.linkpath = linkpath
        unlink(linkpath)
        If symlink(slavename, linkpath) <> 0 Then Throw New IO.IOException("symlink " & linkpath & ": " & Marshal.GetLastWin32Error())
    End Sub

    Public Sub removelink()
        unlink(linkpath)
    End Sub

    ''' <summary>Waits for and returns the next byte the program sent.</summary>
    Public Function readbyte() As Byte
        While inpos >= incount
            Dim n As Integer = read(master, inbuf, New IntPtr(inbuf.Length)).ToInt32
            If n <= 0 Then Threading.Thread.Sleep(20) : n = 0
            incount = n
            inpos = 0
        End While
        inpos += 1
        Return inbuf(inpos - 1)
    End Function

    ''' <summary>Reads up to (not including) the terminator; a CR before an LF is dropped.</summary>
    Public Function readuntil(ByVal terminator As Byte) As String
        Dim s As New StringBuilder
        Do
            Dim b As Byte = readbyte()
            If b = terminator Then Exit Do
            s.Append(ChrW(b))
        Loop
        Return s.ToString.TrimEnd(ChrW(13))
    End Function

    Public Function readchars(ByVal count As Integer) As String
        Dim s As New StringBuilder
        For i As Integer = 1 To count
            s.Append(ChrW(readbyte()))
        Next
        Return s.ToString
    End Function

    Public Sub writebytes(ByVal data() As Byte)
        SyncLock writelock
            write(master, data, New IntPtr(data.Length))
        End SyncLock
    End Sub

    Public Sub writetext(ByVal text As String)
        writebytes(Encoding.ASCII.GetBytes(text))
    End Sub

    ''' <summary>Sends one reply line, ended by CR LF.</summary>
    Public Sub writeline(ByVal text As String)
        writetext(text & vbCrLf)
    End Sub

End Class
