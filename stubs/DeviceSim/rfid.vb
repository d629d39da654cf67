' Stand-in for the RFID reader on COM4 (9600 8N1): silent until a tag is presented, then sends
' the 16-byte tag frame 02, 10 tag characters, 2 checksum characters, CR LF, 03.
Imports System.Text

Public Class classrfid

    Private port As classpty

    Public Sub New(ByVal port As classpty)
        Me.port = port
    End Sub

    Public Sub presenttag(ByVal tagid As String)
        Dim id As String = tagid.PadRight(10, "0"c).Substring(0, 10)
        Dim chk As Integer = 0
        For Each c As Char In id
            chk = chk Xor AscW(c)
        Next
        Dim frame As New List(Of Byte) From {2}
        frame.AddRange(Encoding.ASCII.GetBytes(id & chk.ToString("X2") & vbCrLf))
        frame.Add(3)
        port.writebytes(frame.ToArray)
    End Sub

End Class
