' Stand-in for the FTDI D2XX driver module (D2XX_mod and classFTD2XX).
' No FTDI device is ever present here: listing finds none and every call on a handle
' answers "not found", so the program's FTDI printer, COM and RFID paths see "not connected".

Public Module D2XX_mod

    Public Enum FT_STATUS
        FT_OK = 0
        FT_INVALID_HANDLE = 1
        FT_DEVICE_NOT_FOUND = 2
        FT_OTHER_ERROR = 18
    End Enum

    Public Enum FT_BITS
        FT_BITS_7 = 7
        FT_BITS_8 = 8
    End Enum

    Public Enum FT_STOP
        FT_STOP_BITS_1 = 0
    End Enum

    Public Enum FT_PARITY
        FT_PARITY_NONE = 0
        FT_PARITY_EVEN = 2
    End Enum

    Public Enum FT_FLOW
        FT_FLOW_NONE = &H0
        FT_FLOW_DTR_DSR = &H200
    End Enum

    Public Enum FT_PURGE_
        FT_PURGE_RX = 1
        FT_PURGE_TX = 2
    End Enum

    ''' <summary>
    ''' Never opens a device, whatever the index: the handle comes back as 0 with
    ''' FT_DEVICE_NOT_FOUND, where the D2XX driver opens an attached device at that index.
    ''' </summary>
    Public Function FT_Open(ByVal index As Integer, ByRef handle As Integer) As FT_STATUS
        handle = 0
        Return FT_STATUS.FT_DEVICE_NOT_FOUND
    End Function

    Public Function FT_Close(ByVal handle As Integer) As FT_STATUS
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_ListDevices(ByVal arg As Integer, ByVal buffer() As Byte, ByVal flags As Integer) As FT_STATUS
        Return FT_STATUS.FT_DEVICE_NOT_FOUND
    End Function

    ''' <summary>
    ''' Each FT_ function from here ignores its handle and settings and returns FT_INVALID_HANDLE,
    ''' with any ByRef count set to 0 and no byte read or written, where the driver applies them to
    ''' the opened device.
    ''' </summary>
    Public Function FT_SetBaudRate(ByVal handle As Integer, ByVal baud As Integer) As FT_STATUS
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_SetDataCharacteristics(ByVal handle As Integer, ByVal bits As FT_BITS, ByVal stopbits As FT_STOP, ByVal parity As FT_PARITY) As FT_STATUS
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_SetFlowControl(ByVal handle As Integer, ByVal flow As FT_FLOW, ByVal xon As Byte, ByVal xoff As Byte) As FT_STATUS
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_SetDtr(ByVal handle As Integer) As FT_STATUS
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_SetRts(ByVal handle As Integer) As FT_STATUS
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_Purge(ByVal handle As Integer, ByVal mask As FT_PURGE_) As FT_STATUS
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_SetTimeouts(ByVal handle As Integer, ByVal readms As Integer, ByVal writems As Integer) As FT_STATUS
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_GetStatus(ByVal handle As Integer, ByRef rx As Integer, ByRef tx As Integer, ByRef eventstatus As Integer) As FT_STATUS
        rx = 0 : tx = 0 : eventstatus = 0
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_Read(ByVal handle As Integer, ByVal buffer() As Byte, ByVal count As Integer, ByRef read As Integer) As FT_STATUS
        read = 0
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_Write(ByVal handle As Integer, ByVal data As String, ByVal count As Integer, ByRef written As Integer) As FT_STATUS
        written = 0
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Function FT_WriteStream(ByVal handle As Integer, ByVal data() As Byte, ByVal count As Integer, ByRef written As Integer) As FT_STATUS
        written = 0
        Return FT_STATUS.FT_INVALID_HANDLE
    End Function

    Public Class classFTD2XX

        Public Function noofdevices(ByVal serial As String) As Integer
            Return 0
        End Function

        Public Function finddevices(ByVal descriptions() As String) As Integer()
            Return New Integer() {}
        End Function

        Public Function alreadyassigned(ByVal serial As String) As Boolean
            Return False
        End Function

        Public Function alreadyassignedto(ByVal serial As String) As String
            Return ""
        End Function

        Public Sub clearassignment(ByVal serial As String)
        End Sub

        Public Function commwrite(ByVal handle As Integer, ByVal text As String) As FT_STATUS
            Return FT_STATUS.FT_INVALID_HANDLE
        End Function

        Public Function commreadbyte(ByVal handle As Integer, ByRef buffer() As Byte) As FT_STATUS
            Return FT_STATUS.FT_INVALID_HANDLE
        End Function

        Public Sub commdatatoread(ByVal handle As Integer, ByRef count As Integer)
            count = 0
        End Sub

        Public Function commsDataAvailable(ByVal handle As Integer) As Boolean
            Return False
        End Function

        Public Sub commsPurge(ByVal handle As Integer)
        End Sub

    End Class

End Module
