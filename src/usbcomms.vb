' Wraps three native USB libraries behind one set of WUSB_ calls and builds a simple ASCII text
' channel on top of them. Each wrapper asks Declare_RFM340_DLL.ReturnSOMType() which board is
' present and forwards to the matching import. The module-level deviceData handle and the
' readbuffer/readbuffercount pair are shared by every comms routine. USBCommsOpen must succeed
' before the read and write helpers do anything useful. The data-available check can pull one byte
' into readbuffer early, and the read routines drain that buffer before touching the device again.
Option Explicit On 
Option Strict Off


Module usbcomms
    ''' <summary>
    ''' The TX25 imports go to the same native entry names as the TX53 and TXUL sets, renamed
    ''' through Alias so that all three libraries can be declared in one module.
    ''' </summary>
    Declare Function WUSB_TX25_OpenPort Lib "TX25WinCEUSBDLL.dll" Alias "WUSB_OpenPort" (ByRef DeviceData As STRUCTDEVICEDATA) As Boolean
    Declare Function WUSB_TX25_Init Lib "TX25WinCEUSBDLL.dll" Alias "WUSB_Init" (ByRef DeviceData As STRUCTDEVICEDATA) As Boolean
    Declare Function WUSB_TX25_ReadData Lib "TX25WinCEUSBDLL.dll" Alias "WUSB_ReadData" (ByRef DeviceData As STRUCTDEVICEDATA, ByRef ReadBuffer As Byte, ByVal BufferLength As UInteger, ByRef NumOfBytesRead As UInteger) As Boolean
    Declare Function WUSB_TX25_WriteData Lib "TX25WinCEUSBDLL.dll" Alias "WUSB_WriteData" (ByRef DeviceData As STRUCTDEVICEDATA, ByRef WriteBuffer As Byte, ByVal BufferLength As UInteger, ByRef NumOfBytesWrote As UInteger) As Boolean
    Declare Function WUSB_TX25_GetTimeOuts Lib "TX25WinCEUSBDLL.dll" Alias "WUSB_GetTimeOuts" (ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean
    Declare Function WUSB_TX25_SetTimeOuts Lib "TX25WinCEUSBDLL.dll" Alias "WUSB_SetTimeOuts" (ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean
    Declare Sub WUSB_TX25_ClosePort Lib "TX25WinCEUSBDLL.dll" Alias "WUSB_ClosePort" (ByRef DeviceData As STRUCTDEVICEDATA)

    Declare Function WUSB_TX53_OpenPort Lib "TX53WinCEUSBDLL.dll" Alias "WUSB_OpenPort" (ByRef DeviceData As STRUCTDEVICEDATA) As Boolean
    Declare Function WUSB_TX53_Init Lib "TX53WinCEUSBDLL.dll" Alias "WUSB_Init" (ByRef DeviceData As STRUCTDEVICEDATA) As Boolean
    Declare Function WUSB_TX53_ReadData Lib "TX53WinCEUSBDLL.dll" Alias "WUSB_ReadData" (ByRef DeviceData As STRUCTDEVICEDATA, ByRef ReadBuffer As Byte, ByVal BufferLength As UInteger, ByRef NumOfBytesRead As UInteger) As Boolean
    Declare Function WUSB_TX53_WriteData Lib "TX53WinCEUSBDLL.dll" Alias "WUSB_WriteData" (ByRef DeviceData As STRUCTDEVICEDATA, ByRef WriteBuffer As Byte, ByVal BufferLength As UInteger, ByRef NumOfBytesWrote As UInteger) As Boolean
    Declare Function WUSB_TX53_GetTimeOuts Lib "TX53WinCEUSBDLL.dll" Alias "WUSB_GetTimeOuts" (ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean
    Declare Function WUSB_TX53_SetTimeOuts Lib "TX53WinCEUSBDLL.dll" Alias "WUSB_SetTimeOuts" (ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean
    Declare Sub WUSB_TX53_ClosePort Lib "TX53WinCEUSBDLL.dll" Alias "WUSB_ClosePort" (ByRef DeviceData As STRUCTDEVICEDATA)

    Declare Function WUSB_TXUL_OpenPort Lib "TXWINCEUSBDLL.dll" Alias "WUSB_OpenPort" (ByRef DeviceData As STRUCTDEVICEDATA) As Boolean
    Declare Function WUSB_TXUL_Init Lib "TXWINCEUSBDLL.dll" Alias "WUSB_Init" (ByRef DeviceData As STRUCTDEVICEDATA) As Boolean
    Declare Function WUSB_TXUL_ReadData Lib "TXWINCEUSBDLL.dll" Alias "WUSB_ReadData" (ByRef DeviceData As STRUCTDEVICEDATA, ByRef ReadBuffer As Byte, ByVal BufferLength As UInteger, ByRef NumOfBytesRead As UInteger) As Boolean
    Declare Function WUSB_TXUL_WriteData Lib "TXWINCEUSBDLL.dll" Alias "WUSB_WriteData" (ByRef DeviceData As STRUCTDEVICEDATA, ByRef WriteBuffer As Byte, ByVal BufferLength As UInteger, ByRef NumOfBytesWrote As UInteger) As Boolean
    Declare Function WUSB_TXUL_GetTimeOuts Lib "TXWINCEUSBDLL.dll" Alias "WUSB_GetTimeOuts" (ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean
    Declare Function WUSB_TXUL_SetTimeOuts Lib "TXWINCEUSBDLL.dll" Alias "WUSB_SetTimeOuts" (ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean
    Declare Sub WUSB_TXUL_ClosePort Lib "TXWINCEUSBDLL.dll" Alias "WUSB_ClosePort" (ByRef DeviceData As STRUCTDEVICEDATA)

    ''' <summary>
    ''' Shared handle used by every USBComms routine. Nothing in this module assigns HandlesOpen; it
    ''' is only read here after being passed by reference to the native calls.
    ''' </summary>
    Public deviceData As STRUCTDEVICEDATA = New STRUCTDEVICEDATA
    Public deviceInfo As STRUCTUSBDEVICEINFO = New STRUCTUSBDEVICEINFO
    ''' <summary>
    ''' Holds bytes peeked by USBCommsDataAvailable. The bound 512 gives 513 elements, indexes 0
    ''' through 512.
    ''' </summary>
    Private readbuffer(512) As Byte
    ''' <summary>
    ''' Number of valid bytes at the front of readbuffer. Zero means the next availability check
    ''' will query the device.
    ''' </summary>
    Private readbuffercount As Integer

    ''' <summary>
    ''' Passed by reference to the native functions, so field order and types are the layout they
    ''' read and write. Reordering the fields changes what they see.
    ''' </summary>
    Public Structure STRUCTDEVICEDATA
        Dim USBHandle As Integer
        Dim HandlesOpen As Boolean
    End Structure
    Public Structure STRUCTUSBDEVICEINFO
        Dim VendorID As Short
        Dim ProductID As Short
        Dim DeviceSpeed As Byte
        Dim PipeInId As Byte
        Dim PipeOutId As Byte
        Dim ReadPacketSize As Short
        Dim WritePacketSize As Short
    End Structure
    ''' <summary>
    ''' Timeout values handed to the native Get/SetTimeOuts calls. USBCommsOpen sets both to 1.
    ''' </summary>
    Public Structure STRUCTURECOMMTIMEOUTS
        Dim ReadIntervalTimeout As Integer
        Dim WriteIntervalTimeout As Integer
    End Structure


    Public Function WUSB_OpenPort(ByRef DeviceData As STRUCTDEVICEDATA) As Boolean
        ' Any SOM type other than tx53 or txul falls through to the TX25 library. Every wrapper
        ' below uses the same three-way choice, calling ReturnSOMType up to twice per call.
        If Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.tx53 Then
            Return WUSB_TX53_OpenPort(DeviceData)
        ElseIf Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.txul Then
            Return WUSB_TXUL_OpenPort(DeviceData)
        Else
            Return WUSB_TX25_OpenPort(DeviceData)
        End If
    End Function
    Public Function WUSB_Init(ByRef DeviceData As STRUCTDEVICEDATA) As Boolean
        If Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.tx53 Then
            Return WUSB_TX53_Init(DeviceData)
        ElseIf Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.txul Then
            Return WUSB_TXUL_Init(DeviceData)
        Else
            Return WUSB_TX25_Init(DeviceData)
        End If
    End Function
    Public Function WUSB_ReadData(ByRef DeviceData As STRUCTDEVICEDATA, ByRef ReadBuffer As Byte, ByVal BufferLength As UInteger, ByRef NumOfBytesRead As UInteger) As Boolean
        If Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.tx53 Then
            Return WUSB_TX53_ReadData(DeviceData, ReadBuffer, BufferLength, NumOfBytesRead)
        ElseIf Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.txul Then
            Return WUSB_TXUL_ReadData(DeviceData, ReadBuffer, BufferLength, NumOfBytesRead)
        Else
            Return WUSB_TX25_ReadData(DeviceData, ReadBuffer, BufferLength, NumOfBytesRead)
        End If
    End Function
    Public Function WUSB_WriteData(ByRef DeviceData As STRUCTDEVICEDATA, ByRef WriteBuffer As Byte, ByVal BufferLength As UInteger, ByRef NumOfBytesWrote As UInteger) As Boolean
        If Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.tx53 Then
            Return WUSB_TX53_WriteData(DeviceData, WriteBuffer, BufferLength, NumOfBytesWrote)
        ElseIf Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.txul Then
            Return WUSB_TXUL_WriteData(DeviceData, WriteBuffer, BufferLength, NumOfBytesWrote)
        Else
            Return WUSB_TX25_WriteData(DeviceData, WriteBuffer, BufferLength, NumOfBytesWrote)
        End If
    End Function
    Public Function WUSB_GetTimeOuts(ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean
        If Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.tx53 Then
            Return WUSB_TX53_GetTimeOuts(deviceData, commTime)
        ElseIf Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.txul Then
            Return WUSB_TXUL_GetTimeOuts(deviceData, commTime)
        Else
            Return WUSB_TX25_GetTimeOuts(deviceData, commTime)
        End If
    End Function
    Public Function WUSB_SetTimeOuts(ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean
        If Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.tx53 Then
            Return WUSB_TX53_SetTimeOuts(deviceData, commTime)
        ElseIf Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.txul Then
            Return WUSB_TXUL_SetTimeOuts(deviceData, commTime)
        Else
            Return WUSB_TX25_SetTimeOuts(deviceData, commTime)
        End If
    End Function
    Public Sub WUSB_ClosePort(ByRef DeviceData As STRUCTDEVICEDATA)
        If Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.tx53 Then
            WUSB_TX53_ClosePort(DeviceData)
        ElseIf Declare_RFM340_DLL.ReturnSOMType() = Declare_RFM340_DLL.SOMTypes.txul Then
            WUSB_TXUL_ClosePort(DeviceData)
        Else
            WUSB_TX25_ClosePort(DeviceData)
        End If
    End Sub

    ''' <summary>
    ''' Calling this again while HandlesOpen is set returns True without reopening. On Init failure
    ''' the port is closed again, so a failed open leaves no port half-initialised.
    ''' </summary>
    Public Function USBCommsOpen() As Boolean
        If deviceData.HandlesOpen Then Return True
        Dim tstat As Boolean = True
        Dim timeoutD As STRUCTURECOMMTIMEOUTS
        Dim bret As Boolean = False
        tstat = WUSB_OpenPort(deviceData)
        If tstat = False Then
            Return False
        End If
        tstat = WUSB_Init(deviceData)
        If tstat = False Then
            WUSB_ClosePort(deviceData)
            Return False
        End If
        timeoutD.ReadIntervalTimeout = 1
        timeoutD.WriteIntervalTimeout = 1
        ' The result of SetTimeOuts is not checked, so an open still reports success if setting
        ' the timeouts fails.
        WUSB_SetTimeOuts(deviceData, timeoutD)

        Return True
    End Function
    ''' <summary>
    ''' Always returns True whatever the close does. readbuffercount is not cleared, so buffered
    ''' bytes survive a close and reopen.
    ''' </summary>
    Public Function USBCommsClose() As Boolean
        WUSB_ClosePort(deviceData)
        Return True
    End Function
    ''' <summary>
    ''' Returns False whenever the handle is not open. Otherwise it answers from the buffer if bytes
    ''' are waiting, and only asks the device for a single byte when the buffer is empty.
    ''' </summary>
    Public Function USBCommsDataAvailable() As Boolean
        Dim lpNumberOfBytesRead As Byte
        Dim RxdReadCheck As Boolean = False

        If deviceData.HandlesOpen = True Then
            Dim rdbffer1 As Byte
            If readbuffercount = 0 Then
                ' The one byte read here is kept in readbuffer rather than discarded, so checking
                ' for data does not consume it. Because this runs only on an empty buffer, this
                ' path stores at most one byte at a time.
                WUSB_ReadData(deviceData, rdbffer1, 1, lpNumberOfBytesRead)
                If lpNumberOfBytesRead <> 0 Then
                    readbuffer(readbuffercount) = rdbffer1
                    readbuffercount += 1
                    RxdReadCheck = True
                End If
            Else
                RxdReadCheck = True
            End If
        End If
        Return RxdReadCheck
    End Function
    ''' <summary>
    ''' A byte already in readbuffer is returned at once. Otherwise the routine polls for up to 10
    ''' seconds for new data.
    ''' </summary>
    Public Function USBCommsReadByte() As Byte
        Dim Reading As String = ""
        Dim i As Integer
        Dim returnbyte As Byte
        Dim stpwtch As Stopwatch = New Stopwatch
        If readbuffercount > 0 Then
            returnbyte = readbuffer(0)
            ' Shifts the whole 513-byte array left by one position, not just the valid bytes.
            ' readbuffer.Count - 2 is 511, so element 512 is copied into 511.
            For i = 0 To readbuffer.Count - 2
                readbuffer(i) = readbuffer(i + 1)
            Next
            readbuffercount -= 1
        Else
            stpwtch.Reset()
            stpwtch.Start()

            ' Busy-waits without sleeping. Each pass may issue a one-byte device read through
            ' USBCommsDataAvailable.
            While USBCommsDataAvailable() = False And stpwtch.Elapsed.Seconds < 10
            End While
            If stpwtch.Elapsed.Seconds < 10 Then
                ' By now the availability check has placed a byte in readbuffer, so this recursive
                ' call takes the first branch and returns that byte.
                returnbyte = USBCommsReadByte()
            Else
                ' On timeout the result is 0, which the caller cannot tell apart from a received
                ' zero byte.
                returnbyte = 0
            End If
        End If
        Return returnbyte
    End Function
    ''' <summary>
    ''' Returns "" when no data is available. Otherwise it returns any buffered bytes followed by
    ''' whatever one device read of up to 512 bytes delivers.
    ''' </summary>
    Public Function USBCommsReadData() As String

        Dim fullbuff(2048) As Byte
        Dim stotal As Integer
        Dim bytesread As Integer
        Dim tempbytes(512) As Byte
        Dim i As Integer
        Dim Reading As String = ""

        ' This check may itself read one byte into readbuffer. That byte must be copied out first
        ' so it appears ahead of the bulk read.
        If USBCommsDataAvailable() Then
            For i = 0 To readbuffercount - 1
                fullbuff(i) = readbuffer(i)
            Next
            stotal = readbuffercount
            ' The buffer is emptied here, before the bulk read, so the peeked byte is not returned
            ' a second time.
            readbuffercount = 0
            ' Example: a peeked "O" followed by a read of the three bytes "K", CR, LF gives stotal
            ' 1 + 3 = 4 and the string "OK" followed by CR LF.
            WUSB_ReadData(deviceData, tempbytes(0), 512, bytesread)
            For i = 0 To bytesread - 1
                fullbuff(stotal + i) = tempbytes(i)
            Next
            stotal += bytesread
            ' With Option Strict Off, any non-zero count counts as True, so decoding is skipped
            ' only when zero bytes were gathered.
            If stotal Then
                ' ASCII decoding turns any byte above 127 into "?".
                Reading = System.Text.Encoding.ASCII.GetString(fullbuff, 0, stotal)
            End If
        End If
        Return Reading

    End Function

    Public Function USBCommsWrite(ByVal outstring As String) As Boolean
        ' ASCII encoding replaces each non-ASCII character with a single "?", so the byte count
        ' matches the string's character count.
        Dim piler As Byte() = System.Text.Encoding.ASCII.GetBytes(outstring)
        Dim lpNumberOfBytesRead As UInteger
        Dim stpwtch As Stopwatch = New Stopwatch
        stpwtch.Start()
        WUSB_WriteData(deviceData, piler(0), piler.Length, lpNumberOfBytesRead)
        stpwtch.Stop()


        ' Success means the native call reported writing exactly as many bytes as the string has
        ' characters. A partial write returns False and nothing is retried.
        If lpNumberOfBytesRead = outstring.Length Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Appends CR LF before sending, so "PING" goes out as 6 bytes and succeeds only if all 6 are
    ''' written.
    ''' </summary>
    Public Function USBCommsWriteLine(ByVal outstring As String) As Boolean
        Return USBCommsWrite(outstring & vbCrLf)
    End Function
End Module
''' <summary>
''' Stored as a Byte with default numbering, so quit is 0, enter is 1 and change is 2.
''' </summary>
Public Enum passwordentryresult As Byte
    quit
    enter
    change
End Enum
