''' <summary>
''' Holds the settings for a modal message popup and shows it. showdialog copies its arguments into
''' the public fields and turns the comma-separated soft-key text into at least four captions. It
''' then opens frmOBDAREX_Msgpopup modally and returns whatever the result field holds once that
''' form closes. headercolour and result are not reset by showdialog, so their values carry over
''' between calls on the same instance.
''' </summary>
Public Class classmsgpopup


    Public title As String
    Public message As String
    Public softCaptions() As String
    Public icon As Byte
    Public result As Integer
    Public waitforkeyrelease As Boolean
    Public exitonrfid As Boolean
    Public exitontick As Boolean
    Public exitonftdiempty As Boolean
    Public exitonftdisingle As Boolean
    Public exitonUSBMemorystickConnected As Boolean
    Public exitonUSBMemorystickDisconnected As Boolean
    Public headercolour As Color = colourandconnect.COLOUR_HEADER_SUCCESS

    'Icons
    Public Const ICON_NONE As Byte = 0
    Public Const ICON_BSLOGO As Byte = 1
    Public Const ICON_INFO As Byte = 2
    Public Const ICON_WARNING As Byte = 3
    Public Const ICON_QUESTION As Byte = 4

    'different colours
    Public Const ICON_GREENINFO As Byte = 5
    Public Const ICON_GREENWARNING As Byte = 6
    Public Const ICON_GREENQUESTION As Byte = 7

    'Icons
    Public Const ICON_REDINFO As Byte = 8
    Public Const ICON_REDWARNING As Byte = 9
    Public Const ICON_REDQUESTION As Byte = 10

    Public Const ICON_USB As Byte = 11
    Public Const ICON_USBDISCONNECT As Byte = 12
    Public Const ICON_USBCONNECT As Byte = 13
    'result of the right-hand soft key
    Public Enum action_button_results
        right = 8
    End Enum

    Public Function showdialog(ByVal title As String, ByVal message As String, ByVal softkeys As String, Optional ByVal icon As Byte = ICON_INFO, Optional ByVal waitforkeyrelease As Boolean = False, Optional ByVal exitonrfid As Boolean = False, Optional ByVal exitontick As Boolean = False, Optional ByVal exitonftdiempty As Boolean = False, Optional ByVal exitonftdisingle As Boolean = False, Optional ByVal exitonusbmemorystickconnected As Boolean = False, Optional ByVal exitonusbmemorystickdisconnected As Boolean = False) As Integer
        Me.title = title
        Me.message = message
        Me.icon = icon
        ' Captions are not trimmed. For example, "OK,Cancel" gives {"OK","Cancel"}, and an empty
        ' softkeys string gives one empty caption.
        Me.softCaptions = softkeys.Split(",")
        ' Fewer than four captions are padded to exactly four. {"OK","Cancel"} becomes
        ' {"OK","Cancel","",""}, with the new slots set to empty strings rather than Nothing. Five
        ' or more captions are kept as given.
        If (softCaptions.Length < 4) Then
            ReDim Preserve softCaptions(3)
            For i As Integer = 0 To 3
                If softCaptions(i) Is Nothing Then
                    softCaptions(i) = ""
                End If
            Next
        End If
        Me.waitforkeyrelease = waitforkeyrelease
        Me.exitonrfid = exitonrfid
        Me.exitontick = exitontick
        Me.exitonftdiempty = exitonftdiempty
        Me.exitonftdisingle = exitonftdisingle
        Me.exitonUSBMemorystickConnected = exitonusbmemorystickconnected
        Me.exitonUSBMemorystickDisconnected = exitonusbmemorystickdisconnected
        ' The call blocks until the form closes, so result is read only after the dialog has
        ' ended.
        frmOBDAREX_Msgpopup.ShowDialog()
        Return result
    End Function

End Class
