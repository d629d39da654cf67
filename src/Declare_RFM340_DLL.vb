Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Module Declare_RFM340_DLL
    ''' <summary>
    ''' Values for the ReadWrite argument of FPGA_Control.
    ''' </summary>
    Public Const FPGA_CONTROL_WRITE As Integer = 0
    Public Const FPGA_CONTROL_READ As Integer = 1
    ''' <summary>
    ''' Register numbers 0 to 7 for the Address argument of FPGA_Control.
    ''' </summary>
    Public Const FPGA_CONTROL_REG_VER As Integer = 0
    Public Const FPGA_CONTROL_REG_CTL As Integer = 1
    Public Const FPGA_CONTROL_REG_STS As Integer = 2
    Public Const FPGA_CONTROL_REG_DVR As Integer = 3
    Public Const FPGA_CONTROL_REG_CYC As Integer = 4
    Public Const FPGA_CONTROL_REG_DHR As Integer = 5
    Public Const FPGA_CONTROL_REG_SKP As Integer = 6
    Public Const FPGA_CONTROL_REG_DTA As Integer = 7
    ''' <summary>
    ''' The status and control values below are single bits, so they can be combined with Or and
    ''' tested with And. For example, FPGA_CONTROL_REG_CTL_START Or FPGA_CONTROL_REG_CTL_CLR = 9.
    ''' </summary>
    Public Const FPGA_CONTROL_REG_STS_START As Integer = 1
    Public Const FPGA_CONTROL_REG_STS_DATA_AVAIL As Integer = 2
    Public Const FPGA_CONTROL_REG_STS_FF_EMPTY As Integer = 4
    Public Const FPGA_CONTROL_REG_STS_FF_FULL As Integer = 8
    Public Const FPGA_CONTROL_REG_CTL_START As Integer = 1
    Public Const FPGA_CONTROL_REG_CTL_HB As Integer = 2
    Public Const FPGA_CONTROL_REG_CTL_RAMP As Integer = 4
    Public Const FPGA_CONTROL_REG_CTL_CLR As Integer = 8
    ''' <summary>
    ''' Values 0 to 2 for DTR and 0 to 3 for RTS, which are the line-control settings of the Win32
    ''' DCB structure.
    ''' </summary>
    Public Const DTR_CONTROL_DISABLE As Integer = 0
    Public Const DTR_CONTROL_ENABLE As Integer = 1
    Public Const DTR_CONTROL_HANDSHAKE As Integer = 2
    Public Const RTS_CONTROL_DISABLE As Integer = 0
    Public Const RTS_CONTROL_ENABLE As Integer = 1
    Public Const RTS_CONTROL_HANDSHAKE As Integer = 2
    Public Const RTS_CONTROL_TOGGLE As Integer = 3
    ''' <summary>
    ''' These are the button flag values that MouseClick passes to mouse_event.
    ''' </summary>
    Public Const MOUSEEVENTF_LEFTDOWN As Integer = 2
    Public Const MOUSEEVENTF_LEFTUP As Integer = 4
    ' Marks dx and dy as normalised absolute coordinates rather than relative movement.
    Private Const MOUSEEVENTF_ABSOLUTE As Integer = &H8000

    ''' <summary>
    ''' Both calls pass the SYSTEMTIME structure declared at the end of this module by reference, so
    ''' its layout must match the native one. The Win32 system time they read and set is UTC.
    ''' </summary>
    Public Declare Function GetSystemTime Lib "CoreDll.dll" (ByRef lpSystemTime As SYSTEMTIME) As UInteger
    Public Declare Function SetSystemTime Lib "CoreDll.dll" (ByRef lpSystemTime As SYSTEMTIME) As UInteger
    Public Declare Function CeRunAppAtEvent Lib "Coredll" (ByVal pwszAppName As String, ByVal lWhichEvent As Integer) As Boolean
    Public Declare Sub mouse_event Lib "CoreDll.dll" (ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)

    ''' <summary>
    ''' Values for the board detected by Initialise. unknown means the registry could not be read.
    ''' </summary>
    Public Enum SOMTypes
        unknown = 0
        tx25 = 1
        tx53 = 2
        txul = 3
    End Enum
    ''' <summary>
    ''' Holds unknown until Initialise runs. Each dispatch method below tests only for tx53 and
    ''' txul, so unknown is routed to the TX25 driver, the same as tx25.
    ''' </summary>
    Private SOMType As SOMTypes = SOMTypes.unknown

    '*************************************************************************************************
    'Sub: Initialise Function
    '
    'Parameters: None
    'Returns:
    'Description:
    '           Needs to be run at startup, it works out which OM is being used by querying a registry entry
    '*************************************************************************************************
    Public Sub Initialise()
        Dim regkey As RegistryKey = Nothing
        Dim ok As Boolean = True

        Try
            ' OpenSubKey returns Nothing when the Platform key is missing. The GetValue call on
            ' the next line then throws, and the Catch turns that into SOMTypes.unknown.
            regkey = Registry.LocalMachine.OpenSubKey("Platform")
            ' A missing Name value gives Nothing. The VB = operator compares Nothing as an empty
            ' string, so it matches neither name below and falls to tx25 rather than unknown.
            Dim deviceName As String = CType(regkey.GetValue("Name"), String)

            ' The whole registry string must equal one of these two names. Any other board name
            ' selects tx25, so a new board gets the TX25 driver unless a branch is added here.
            If deviceName = "MX53 Platform" Then
                SOMType = SOMTypes.tx53
            ElseIf deviceName = "i.mx6 Platform" Then
                SOMType = SOMTypes.txul
            Else
                SOMType = SOMTypes.tx25
            End If
        Catch ex As Exception
            ' Any failure while reading the registry ends here. The effect on later calls is the
            ' same as tx25, because unknown is not tested anywhere in this module.
            SOMType = SOMTypes.unknown
        Finally
            If regkey IsNot Nothing Then regkey.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Returns unknown if Initialise was never called or the registry read threw. Callers that need
    ''' to tell tx25 from a failed read must check this value, because the dispatch methods do not.
    ''' </summary>
    Public Function ReturnSOMType() As SOMTypes
        Return SOMType
    End Function
    '*************************************************************************************************
    'Sub: DllExists
    ' boolean over if the required dll for the platform exists

    '*************************************************************************************************
    Public Function DLLExists() As Boolean
        ' Only the file on the SD card is checked; nothing is loaded here. The unknown case checks
        ' for the tx25 DLL, which matches where the dispatch methods send unknown.
        If SOMType = SOMTypes.tx53 Then
            Return System.IO.File.Exists("\SDMemory\ADP400\tx53_rfm340-dll.dll")
        ElseIf SOMType = SOMTypes.txul Then
            Return System.IO.File.Exists("\SDMemory\ADP400\txul_rfm340-dll.dll")
        Else
            Return System.IO.File.Exists("\SDMemory\ADP400\tx25_rfm340-dll.dll")
        End If
    End Function

    '*************************************************************************************************

    Public Sub MouseClick(ByVal x As Integer, ByVal y As Integer)

        ' convert absolute screen pixels to mouse_event's absolute coordinates

        ' (65536 divided by primary screen dimension)

        Dim X1 As Long = x * (65535.0 / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width)

        ' Each axis is scaled by 65535 divided by the primary screen size in pixels. For example,
        ' on an 800-pixel-wide screen, x = 400 gives 400 * 81.92 = 32767.5, and the conversion to
        ' Long rounds that to 32768. x = 800 gives 65535. A screen size of zero would make the
        ' scale infinite, and the conversion to Long would then overflow.
        Dim Y1 As Long = y * (65535.0 / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height)

        ' Down must be sent before up, at the same point, so the two events form a single tap.
        ' Sending only the down event would leave the button held.
        mouse_event(MOUSEEVENTF_LEFTDOWN Or MOUSEEVENTF_ABSOLUTE, X1, Y1, 0, 0)

        mouse_event(MOUSEEVENTF_LEFTUP Or MOUSEEVENTF_ABSOLUTE, X1, Y1, 0, 0)

    End Sub

    '*************************************************************************************************
    'Functions in order that they appear in the k340 dll file
    '*************************************************************************************************

    '*************************************************************************************************
    'Hardware Module

    '*************************************************************************************************
    'Sub: Hardware_Open
    'Parameters:
    '               Write: Nothing, Read Int (FALSE = not open)
    '               Read: Nothing, Write Int (size)

    'Returns: Error code
    'Description:
    '           The initialize function must be called once before using other functions. 
    '           The initialize must be called even if RFID_Open() has only been called.
    '*************************************************************************************************
    Public Function Hardware_Open() As Integer
        ' All dispatch methods follow this pattern: tx53, then txul, and everything else goes to
        ' TX25. A new board type needs a branch added in every method, or its calls will reach the
        ' TX25 driver.
        If SOMType = SOMTypes.tx53 Then Return TX53_Hardware_Open()
        If SOMType = SOMTypes.txul Then Return TXUL_Hardware_Open()
        Return TX25_Hardware_Open()
    End Function

    '*************************************************************************************************
    'Sub: Hardware_Close
    'Parameters:
    '               Write: Nothing, Read Int (FALSE = not open)
    '               Read: Nothing, Write Int (size)

    'Returns: Error code
    'Description:
    '           The close function must be called before program exit.
    '*************************************************************************************************
    Public Function Hardware_Close() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Hardware_Close()
        If SOMType = SOMTypes.txul Then Return TXUL_Hardware_Close()
        Return TX25_Hardware_Close()
    End Function

    '*************************************************************************************************
    'Sub: Version
    'Parameters:
    '               Write: N/A
    '               Read: Three ints, Major, Minor and Release
    'Returns: Error code
    'Description:
    '           Returns the version of the K340 dll. A number is returned which indicates a version.
    '*************************************************************************************************
    Public Function Version(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Version(Major, Minor, Release)
        If SOMType = SOMTypes.txul Then Return TXUL_Version(Major, Minor, Release)
        Return TX25_Version(Major, Minor, Release)
    End Function


    '*************************************************************************************************
    'Sub: OSBuild
    'Parameters:
    '               Write: N/A
    '               Read: Three ints, Major, Minor and Release
    'Returns: Error code
    'Description:
    '           Returns the version of the OS image. A number is returned which indicates a version.
    '*************************************************************************************************
    Public Function OSBuild(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_OSBuild(Major, Minor, Release)
        If SOMType = SOMTypes.txul Then Return TXUL_OSBuild(Major, Minor, Release)
        Return TX25_OSBuild(Major, Minor, Release)
    End Function

    '*************************************************************************************************
    'Sub: KeyBuild
    'Parameters:
    '               Write: N/A
    '               Read: Three ints, Major, Minor and Release
    'Returns: Error code
    'Description:
    '           Returns an internal build number. A number is returned which indicates a version.
    '*************************************************************************************************
    Public Function KeyBuild(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_KeyBuild(Major, Minor, Release)
        If SOMType = SOMTypes.txul Then Return TXUL_KeyBuild(Major, Minor, Release)
        Return TX25_KeyBuild(Major, Minor, Release)
    End Function

    '*************************************************************************************************
    'RFID Module

    '*************************************************************************************************
    'Sub: RFID_Open
    'Parameters:
    '               Write: Nothing, Read Int (FALSE = not open)
    '               Read: Nothing, Write Int (size)

    'Returns: Error code
    'Description:
    '           This function must be called before using RFID_Read()
    '*************************************************************************************************
    Public Function RFID_Open() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_RFID_Open()
        If SOMType = SOMTypes.txul Then Return TXUL_RFID_Open()
        Return TX25_RFID_Open()
    End Function

    '*************************************************************************************************
    'Sub: RFID_Close
    'Parameters:
    '               Write: Nothing, Read Int (FALSE = not open)
    '               Read: Nothing, Write Int (size)

    'Returns: Error code
    'Description:
    '           Close the RFID module
    '*************************************************************************************************
    Public Function RFID_Close() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_RFID_Close()
        If SOMType = SOMTypes.txul Then Return TXUL_RFID_Close()
        Return TX25_RFID_Close()
    End Function

    '*************************************************************************************************
    'Sub: RFID_Read
    'Parameters:
    '               Write: buffer should be able to hold 36 bytes:
    '               byte buf[36] ;
    '                           Length indicates the required number of serial number characters. Should generally be 32 characters (+4 bytes).
    '               Read: Integer (status value) or string variable to hold data
    'Returns:   Error code
    'Description:
    '           This function copies the requested number of characters for the requested serial number.
    '*************************************************************************************************
    Public Function RFID_Read(ByVal Length As Integer, ByVal Data() As Byte) As Integer
        ' Unlike the other methods, this does not dispatch on SOMType and always goes through
        ' globals. Data is an array, so whatever is written into it is visible in the caller's
        ' array. Per the header above, it should hold 36 bytes.
        Return globals.RFID_Com_Read(Length, Data)
    End Function

    '*************************************************************************************************
    'Sub: RFID_Status
    'Parameters:
    'Returns:   Error code
    '               Write: Nothing
    '               Read: Integer (status value)
    'Description:
    '           Returns the number of bytes waiting in serial number buffer (between 0 and 32).
    '           100 indicates that the driver currently downloading the serial number.
    '           200 indicates an error reading the serial number.
    '*************************************************************************************************
    Public Function RFID_Status() As Integer
        ' Like RFID_Read, this goes through globals whatever board was detected.
        Return globals.RFID_Com_Status()
    End Function

    '*************************************************************************************************
    'LEDS Module

    '*************************************************************************************************
    'Sub: Power_LED
    'Parameters:
    '               Write: Nothing, Read Int (FALSE = not open)
    '               Read: Nothing, Write Int (State)
    'Returns:  Error code
    'Description
    '           This function is used to turn on (ON) or off (OFF) the power LED.
    '           To turn on the power LED, use Power_LED(ON).
    '           Use Power_LED(OFF) to turn off the power LED.
    '*************************************************************************************************
    Public Function Power_LED(ByVal State As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Power_LED(State)
        If SOMType = SOMTypes.txul Then Return TXUL_Power_LED(State)
        Return TX25_Power_LED(State)
    End Function

    '*************************************************************************************************
    'Sub: Presser_Status
    'Parameters:
    '               Write: Nothing
    '               Read: Integer (status value)
    'Returns: Error code
    '*************************************************************************************************
    Public Function Presser_Status() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Presser_Status()
        If SOMType = SOMTypes.txul Then Return TXUL_Presser_Status()
        Return TX25_Presser_Status()
    End Function

    '*************************************************************************************************
    'Sub: BackLight
    '*************************************************************************************************
    Public Function BackLight(ByVal Value As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_BackLight(Value)
        If SOMType = SOMTypes.txul Then Return TXUL_BackLight(Value)
        Return TX25_BackLight(Value)
    End Function

    '*************************************************************************************************
    'UART Module
    '*************************************************************************************************
    Public Function Uart1_232() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Uart1_232()
        If SOMType = SOMTypes.txul Then Return TXUL_Uart1_232()
        Return TX25_Uart1_232()
    End Function

    Public Function Uart1_485() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Uart1_485()
        If SOMType = SOMTypes.txul Then Return TXUL_Uart1_485()
        Return TX25_Uart1_485()
    End Function

    Public Function Uart1_Mode(ByVal Mode As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Uart1_Mode(Mode)
        If SOMType = SOMTypes.txul Then Return TXUL_Uart1_Mode(Mode)
        Return TX25_Uart1_Mode(Mode)
    End Function

    Public Function Uart2_232() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Uart2_232()
        If SOMType = SOMTypes.txul Then Return TXUL_Uart2_232()
        Return TX25_Uart2_232()
    End Function

    Public Function Uart2_485() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Uart2_485()
        If SOMType = SOMTypes.txul Then Return TXUL_Uart2_485()
        Return TX25_Uart2_485()
    End Function

    Public Function Uart2_Mode(ByVal Mode As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Uart2_Mode(Mode)
        If SOMType = SOMTypes.txul Then Return TXUL_Uart2_Mode(Mode)
        Return TX25_Uart2_Mode(Mode)
    End Function

    Public Function Uart12_Enable() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Uart12_Enable()
        If SOMType = SOMTypes.txul Then Return TXUL_Uart12_Enable()
        Return TX25_Uart12_Enable()
    End Function

    Public Function Uart12_Disable() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Uart12_Disable()
        If SOMType = SOMTypes.txul Then Return TXUL_Uart12_Disable()
        Return TX25_Uart12_Disable()
    End Function

    Public Function Uart12_Mode(ByVal Mode As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Uart12_Mode(Mode)
        If SOMType = SOMTypes.txul Then Return TXUL_Uart12_Mode(Mode)
        Return TX25_Uart12_Mode(Mode)
    End Function

    '*************************************************************************************************
    'FPGA Module
    '*************************************************************************************************
    Public Function FPGA_Load() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_FPGA_Load()
        If SOMType = SOMTypes.txul Then Return TXUL_FPGA_Load()
        Return TX25_FPGA_Load()
    End Function

    Public Function FPGA_Load_File(ByVal Length As Integer, ByVal File As String) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_FPGA_Load_File(Length, File)
        If SOMType = SOMTypes.txul Then Return TXUL_FPGA_Load_File(Length, File)
        Return TX25_FPGA_Load_File(Length, File)
    End Function

    Public Function FPGA_Status() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_FPGA_Status()
        If SOMType = SOMTypes.txul Then Return TXUL_FPGA_Status()
        Return TX25_FPGA_Status()
    End Function

    Public Function FPGA_IsLoaded() As Integer
        ' On tx53 no driver call is made and the FPGA is always reported as loaded, whatever
        ' FPGA_Load or FPGA_Load_File returned.
        If SOMType = SOMTypes.tx53 Then Return 1
        If SOMType = SOMTypes.txul Then Return TXUL_FPGA_IsLoaded()
        Return TX25_FPGA_IsLoaded()
    End Function

    ''' <summary>
    ''' Data is ByRef so that a read can return the register value to the caller. On a write, Data
    ''' carries the value to send.
    ''' </summary>
    Public Function FPGA_Control(ByVal ReadWrite As Integer, ByVal Address As Integer, ByRef Data As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_FPGA_Control(ReadWrite, Address, Data)
        If SOMType = SOMTypes.txul Then Return TXUL_FPGA_Control(ReadWrite, Address, Data)
        Return TX25_FPGA_Control(ReadWrite, Address, Data)
    End Function

    Public Function FPGA_CS(ByVal HighLow As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_FPGA_CS(HighLow)
        If SOMType = SOMTypes.txul Then Return TXUL_FPGA_CS(HighLow)
        Return TX25_FPGA_CS(HighLow)
    End Function

    '*************************************************************************************************
    'USB Printer Module

    '*************************************************************************************************
    'Sub: Printer_Print
    'Parameters:
    '               Write: Buffer to be printed, Buffer Length
    '               Read: Number of characters being printed or failure condition
    'Returns: Error code
    'Description
    '               This function places the constant strings, integers, floating-point numbers and characters 
    '               in the print buffer, and triggers the Linear Array thermal printer to print instructions. 
    '               Once all the data is placed in the printer buffer, the print function advances the paper 
    '               automatically to enable the Presser to tear off the printed paper. 
    '               This function should be called after data has been completely placed in the print buffer 
    '*************************************************************************************************
    Public Function USB_Printer_Print(ByVal Length As Integer, ByVal Buffer() As Byte) As Integer
        ' Length is passed separately from the array, so it must describe how many bytes of Buffer
        ' are to be printed.
        If SOMType = SOMTypes.tx53 Then Return TX53_USB_Printer_Print(Length, Buffer)
        If SOMType = SOMTypes.txul Then Return TXUL_USB_Printer_Print(Length, Buffer)
        Return TX25_USB_Printer_Print(Length, Buffer)
    End Function


    '*************************************************************************************************
    ' LPT Printer
    '*************************************************************************************************
    'Sub: Printer_Print
    'Parameters:
    '               Write: Buffer to be printed, Buffer Length
    '               Read: Number of characters being printed or failure condition
    'Returns: Error code
    'Description
    '               This function places the constant strings, integers, floating-point numbers and characters 
    '               in the print buffer, and triggers the Linear Array thermal printer to print instructions. 
    '               Once all the data is placed in the printer buffer, the print function advances the paper 
    '               automatically to enable the Presser to tear off the printed paper. 
    '               This function should be called after data has been completely placed in the print buffer 
    '*************************************************************************************************
    Public Function LPT_Print(ByVal Length As Integer, ByVal Buffer() As Byte) As Integer
        ' Takes the same Length and Buffer pairing as USB_Printer_Print, but is routed to the LPT
        ' driver.
        If SOMType = SOMTypes.tx53 Then Return TX53_LPT_Print(Length, Buffer)
        If SOMType = SOMTypes.txul Then Return TXUL_LPT_Print(Length, Buffer)
        Return TX25_LPT_Print(Length, Buffer)
    End Function

    '*************************************************************************************************
    'Sub: LPT_Status
    'Parameters:
    '               Write: Nothing
    '               Read: Integer (status value)
    'Returns: Error code
    'Description:
    '           This function is used to query the status of the printer.
    '*************************************************************************************************
    Public Function LPT_Status() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_LPT_Status()
        If SOMType = SOMTypes.txul Then Return TXUL_LPT_Status()
        Return TX25_LPT_Status()
    End Function

    '*************************************************************************************************
    'Sub: LPT_Reset
    'Parameters:
    '               Write: Nothing
    '               Read: Integer (status value)
    'Returns: Error code
    'Description:
    '           LPT_Reset() resets the printer.
    '*************************************************************************************************
    Public Function LPT_Reset() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_LPT_Reset()
        If SOMType = SOMTypes.txul Then Return TXUL_LPT_Reset()
        Return TX25_LPT_Reset()
    End Function

    '*************************************************************************************************
    'I2Cbus Module

    '*************************************************************************************************
    'Sub: I2C_Read
    'Parameters: 
    '               Write: Address of the I2C Slave device, Memory location on the slave device (0x00 to 0xFF), 
    '               Read: Data read out byte
    'Returns: Error code: I2C_NAK (0) is not acknowledged error, I2C_ACK (1) is acknowledged, I2C_ERR (2) is operation failure 
    'Description
    '           This function is used to read 8 bits from a memory location from a I2C device. 
    '           To read data from a slave I2C device, the address of the device and the location need to 
    '           be specified. The function returns I2C ERR if the I2C device is not acknowledged by the master.
    '*************************************************************************************************
    Public Function I2C_Read(ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByRef Data As Byte) As Integer
        ' Data is ByRef so that the byte read from the device can be returned. Check the result
        ' code before using it. Per the header, 1 means the device acknowledged.
        If SOMType = SOMTypes.tx53 Then Return TX53_I2C_Read(DeviceAddress, MemoryAddress, Data)
        If SOMType = SOMTypes.txul Then Return TXUL_I2C_Read(DeviceAddress, MemoryAddress, Data)
        Return TX25_I2C_Read(DeviceAddress, MemoryAddress, Data)
    End Function

    '*************************************************************************************************
    'Sub: I2C_Write
    'Parameters: 
    '               Write: Address of the I2C Slave device, Memory location on the slave device (0x00 to 0xFF), Data to write
    '               Read: Nothing
    'Returns: Error code: I2C_NAK (0) is not acknowledged error, I2C_ACK (1) is acknowledged, I2C_ERR (2) is operation failure
    'Description
    '           This function is used to write 8 bits to a memory location from an I2C device. 
    '           To write data to a slave I2C device, the address of the device and the location need to be 
    '           specified. The function returns I2C ERR if the I2C device is not acknowledged by the master. 
    '*************************************************************************************************
    Public Function I2C_Write(ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByVal Data As Byte) As Integer
        ' Data is passed by value here because a write only sends the byte.
        If SOMType = SOMTypes.tx53 Then Return TX53_I2C_Write(DeviceAddress, MemoryAddress, Data)
        If SOMType = SOMTypes.txul Then Return TXUL_I2C_Write(DeviceAddress, MemoryAddress, Data)
        Return TX25_I2C_Write(DeviceAddress, MemoryAddress, Data)
    End Function

    '*************************************************************************************************
    ' ModeType Module
    '*************************************************************************************************
    Public Enum ModeType As Short
        Read = -1
        Normal = 0
        Write = 1
    End Enum

    ''' <summary>
    ''' Type is Short, which is the width the drivers take. The header on Detector_Read applies to
    ''' the arrays that follow.
    ''' </summary>
    Public Function Detector_Type(ByVal Type As Short) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Detector_Type(Type)
        If SOMType = SOMTypes.txul Then Return TXUL_Detector_Type(Type)
        Return TX25_Detector_Type(Type)
    End Function


    Public Function Detector_Version() As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Detector_Version()
        If SOMType = SOMTypes.txul Then Return TXUL_Detector_Version()
        Return TX25_Detector_Version()
    End Function


    ' Detector_Read
    Public Function Detector_Read(ByVal Mode As ModeType, ByVal IdentSize As Short, ByVal Ident() As Short, ByVal Size As Short, ByVal Read1() As Short, ByVal Read2() As Short, ByVal Read3() As Short, ByVal Length As Short, ByVal FilePath() As Byte) As Integer
        ' The arrays are passed as references, so the caller allocates them and sees any values
        ' the driver writes into them. The Size and Length values go to the driver alongside the
        ' arrays.
        If SOMType = SOMTypes.tx53 Then Return TX53_Detector_Read(Mode, IdentSize, Ident, Size, Read1, Read2, Read3, Length, FilePath)
        If SOMType = SOMTypes.txul Then Return TXUL_Detector_Read(Mode, IdentSize, Ident, Size, Read1, Read2, Read3, Length, FilePath)
        Return TX25_Detector_Read(Mode, IdentSize, Ident, Size, Read1, Read2, Read3, Length, FilePath)
    End Function

    ' Detector_DtoA_Write
    Public Function Detector_DtoA_Write(ByVal Address As Integer, ByVal Data As Integer) As Integer
        If SOMType = SOMTypes.tx53 Then Return TX53_Detector_DtoA_Write(Address, Data)
        If SOMType = SOMTypes.txul Then Return TXUL_Detector_DtoA_Write(Address, Data)
        Return TX25_Detector_DtoA_Write(Address, Data)
    End Function

    ' Detector_DtoA_Read
    Public Function Detector_DtoA_Read(ByVal Address As Integer, ByRef Data As Integer) As Integer
        ' Data is ByRef so that the value read at Address can be returned to the caller.
        If SOMType = SOMTypes.tx53 Then Return TX53_Detector_DtoA_Read(Address, Data)
        If SOMType = SOMTypes.txul Then Return TXUL_Detector_DtoA_Read(Address, Data)
        Return TX25_Detector_DtoA_Read(Address, Data)
    End Function

    ''' <summary>
    ''' Returns Boolean, unlike the Integer error codes of the other hardware calls. st is filled in
    ''' through the ByRef parameter.
    ''' </summary>
    Public Function RTC_Read(ByRef st As SYSTEMTIME) As Boolean
        If SOMType = SOMTypes.tx53 Then Return TX53_RTC_Read(st)
        If SOMType = SOMTypes.txul Then Return TXUL_RTC_Read(st)
        Return TX25_RTC_Read(st)
    End Function

    ''' <summary>
    ''' st is ByRef to match the driver declarations. The caller's structure supplies the time to
    ''' write.
    ''' </summary>
    Public Function RTC_Write(ByRef st As SYSTEMTIME) As Boolean
        If SOMType = SOMTypes.tx53 Then Return TX53_RTC_Write(st)
        If SOMType = SOMTypes.txul Then Return TXUL_RTC_Write(st)
        Return TX25_RTC_Write(st)
    End Function

    ''' <summary>
    ''' The order of these fields and their 16-bit width must match the Win32 SYSTEMTIME, which is
    ''' eight WORD fields making 16 bytes. Reordering or widening any field would corrupt the values
    ''' passed to GetSystemTime, SetSystemTime and the RTC drivers. Month runs from 1 to 12, and
    ''' DayOfWeek uses 0 for Sunday.
    ''' </summary>
    Public Structure SYSTEMTIME
        Public Year As UShort
        Public Month As UShort
        Public DayOfWeek As UShort
        Public Day As UShort
        Public Hour As UShort
        Public Minute As UShort
        Public Second As UShort
        Public Milliseconds As UShort
    End Structure

End Module
