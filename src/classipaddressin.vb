' Public fields hold a dialog's title, caption, last address, chosen action and note, while
' showdialog just shows frmOBDAREX_IPEntry and returns its result.
Imports System.Net

Public Class classipaddressin

    ' inputs
    Public title, caption As String
    ' last entry
    Public address As IPAddress
    ' outputs
    Public action As ipaddressinaction
    ' note
    Public note As String

    Public Function showdialog() As DialogResult
        Return frmOBDAREX_IPEntry.ShowDialog()
    End Function

#Region "Constants"

    ''' <summary>
    ''' Since quit is 0, an action field that was never assigned reads as quit.
    ''' </summary>
    Public Enum ipaddressinaction As Byte
        quit = 0
        enter = 1
    End Enum

#End Region

End Class
