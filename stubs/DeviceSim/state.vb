' Stand-in for the non-volatile memory of the sensor and the Peltier controller: name=value
' lines in a small state file, so that what the program stores survives a restart.
Imports System.Globalization

Public Class classstate

    Private values As New Dictionary(Of String, String)
    Private filename As String

    Public Sub New(ByVal filename As String)
        Me.filename = filename
        If IO.File.Exists(filename) Then
            For Each line As String In IO.File.ReadAllLines(filename)
                Dim eq As Integer = line.IndexOf("="c)
                If eq > 0 Then values(line.Substring(0, eq)) = line.Substring(eq + 1)
            Next
        End If
    End Sub

    Public Function text(ByVal name As String, ByVal defaultvalue As String) As String
        SyncLock values
            If values.ContainsKey(name) Then Return values(name)
        End SyncLock
        Return defaultvalue
    End Function

    Public Function number(ByVal name As String, ByVal defaultvalue As Double) As Double
        Return Double.Parse(text(name, defaultvalue.ToString("R", CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture)
    End Function

    Public Sub settext(ByVal name As String, ByVal value As String)
        SyncLock values
            values(name) = value
        End SyncLock
    End Sub

    Public Sub setnumber(ByVal name As String, ByVal value As Double)
        settext(name, value.ToString("R", CultureInfo.InvariantCulture))
    End Sub

    Public Sub save()
        Dim lines As New List(Of String)
        SyncLock values
            For Each kv In values
                lines.Add(kv.Key & "=" & kv.Value)
            Next
        End SyncLock
        IO.File.WriteAllLines(filename, lines.ToArray)
    End Sub

End Class
