' Declares managed entry points into a native hardware library at a fixed path on the device. It
' also imports a few coredll window and timer functions, so the rest of the program can drive the
' detector, RFID, FPGA, serial, display, printer, clock, I2C, TEC, polarimeter and modem hardware
' through ordinary module calls. Each TXUL_ function forwards straight to the native export named
' in its Alias, with no checks, wrapping or retries here. Results come back as Int32 or Boolean
' return values, or through ByRef parameters and caller-allocated arrays that the native code
' fills in. The library loads on the first call, so a missing file or export shows up then as an
' exception, not at startup. Module-level fields hold window handles and a filename that callers
' share.
#Region "Using directives"
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
#End Region

Module Declare_TXUL_RFM340_DLL

    ''' <summary>
    ''' Same path as every Lib clause below, but those clauses spell the path out themselves, so
    ''' moving the DLL means editing each declaration as well as this constant.
    ''' </summary>
    Public Const HAL As String = "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL"
    ''' <summary>
    ''' Public shared field that any caller can set or read. TXUL_FPGA_Load_File, by contrast,
    ''' receives its path as an argument together with an explicit length.
    ''' </summary>
    Public FPGAFilename As String

#Region "Keyboard HAL declares"

    ''' <summary>
    ''' Standard Win32 show-command values for the visible argument of TXUL_ShowWindow: 0 hides the
    ''' window and 1 shows it.
    ''' </summary>
    Public Const SW_HIDE As Int32 = 0
    Public Const SW_SHOW As Int32 = 1
    ''' <summary>
    ''' Standard Win32 GetWindow relation value that selects a window's first child.
    ''' </summary>
    Public Const GW_CHILD As Int32 = 5

    ''' <summary>
    ''' Window handles are stored as Int32 so they can be passed straight into TXUL_FindWindowEx.
    ''' TXUL_ShowWindow takes an IntPtr, so a stored value must be wrapped, e.g. New
    ''' IntPtr(hWndTmp), before hiding or showing that window.
    ''' </summary>
    Public hWndTmp As Int32
    Public hWndChild As Int32

#End Region

#Region "Notification Events"

    ''' <summary>
    ''' Sequential Int64 codes from 0 to 15, with NONE as 0. Any code comparing event values against
    ''' these must use this same numbering.
    ''' </summary>
    Public Const NOTIFICATION_EVENT_NONE As Int64 = 0
    Public Const NOTIFICATION_EVENT_TIME_CHANGE As Int64 = 1
    Public Const NOTIFICATION_EVENT_SYNC_END As Int64 = 2
    Public Const NOTIFICATION_EVENT_ON_AC_POWER As Int64 = 3
    Public Const NOTIFICATION_EVENT_OFF_AC_POWER As Int64 = 4
    Public Const NOTIFICATION_EVENT_NET_CONNECT As Int64 = 5
    Public Const NOTIFICATION_EVENT_NET_DISCONNECT As Int64 = 6
    Public Const NOTIFICATION_EVENT_DEVICE_CHANGE As Int64 = 7
    Public Const NOTIFICATION_EVENT_IR_DISCOVERED As Int64 = 8
    Public Const NOTIFICATION_EVENT_RS232_DETECTED As Int64 = 9
    Public Const NOTIFICATION_EVENT_RESTORE_END As Int64 = 10
    Public Const NOTIFICATION_EVENT_WAKEUP As Int64 = 11
    Public Const NOTIFICATION_EVENT_TZ_CHANGE As Int64 = 12
    Public Const NOTIFICATION_EVENT_MACHINE_NAME_CHANGE As Int64 = 13
    Public Const NOTIFICATION_EVENT_RNDIS_FN_DETECTED As Int64 = 14
    Public Const NOTIFICATION_EVENT_INTERNET_PROXY_CHANGE As Int64 = 15

#End Region

    ''' <summary>
    ''' Each of the four build queries writes three numbers into caller-supplied Int32 variables
    ''' through ByRef. The version parts are only valid after the call returns; the function's own
    ''' return value is separate from them.
    ''' </summary>
    Public Declare Unicode Function TXUL_Version Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Version" (ByRef Major As Int32, ByRef Minor As Int32, ByRef Release As Int32) As Int32

    Public Declare Unicode Function TXUL_OSBuild Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "OSBuild" (ByRef Major As Int32, ByRef Minor As Int32, ByRef Release As Int32) As Int32

    Public Declare Unicode Function TXUL_RFMBuild Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "RFMBuild" (ByRef Major As Int32, ByRef Minor As Int32, ByRef Release As Int32) As Int32

    Public Declare Unicode Function TXUL_KeyBuild Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "KeyBuild" (ByRef Major As Int32, ByRef Minor As Int32, ByRef Release As Int32) As Int32

    ''' <summary>
    ''' Takes no arguments, so any error code it returns comes from state kept inside the native
    ''' library between calls.
    ''' </summary>
    Public Declare Unicode Function TXUL_Last_Error Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Last_Error" () As Int32

    ''' <summary>
    ''' Open, Close and Debug pass no handle in either direction except the Int32 result, so the
    ''' caller holds no hardware handle.
    ''' </summary>
    Public Declare Unicode Function TXUL_Hardware_Open Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Hardware_Open" () As Int32

    Public Declare Unicode Function TXUL_Hardware_Close Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Hardware_Close" () As Int32

    Public Declare Unicode Function TXUL_Hardware_Debug Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Hardware_Debug" () As Int32

    ''' <summary>
    ''' Every setting is sent by value as an Int32, including the DTR and RTS line states, and
    ''' ComPort is the key the other Com_ calls use for the same port.
    ''' </summary>
    Public Declare Unicode Function TXUL_Com_Open Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Com_Open" (ByVal ComPort As Int32, ByVal BaudRate As Int32, ByVal DTR As Int32, ByVal RTS As Int32) As Int32

    Public Declare Unicode Function TXUL_Com_Close Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Com_Close" (ByVal ComPort As Int32) As Int32

    ''' <summary>
    ''' ThreadCount and MessageLength are ByRef, so the native side writes both into the caller's
    ''' variables while the Int32 result comes back separately.
    ''' </summary>
    Public Declare Unicode Function TXUL_Com_Status Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Com_Status" (ByVal ComPort As Int32, ByRef ThreadCount As Int32, ByRef MessageLength As Int32) As Int32

    ''' <summary>
    ''' The native side receives only a pointer to the first element of buff, so Length is its only
    ''' bound. Length must not exceed buff.Length; sending 10 bytes from a 64-byte array means
    ''' passing 10.
    ''' </summary>
    Public Declare Unicode Function TXUL_Com_Write Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Com_Write" (ByVal ComPort As Int32, ByVal Length As Int32, ByVal buff() As Byte) As Int32

    ''' <summary>
    ''' Unlike Com_Write, Length here is ByRef, so the native code can write a value back into the
    ''' caller's variable. buff must already be allocated before the call, because the native code
    ''' writes into it in place.
    ''' </summary>
    Public Declare Unicode Function TXUL_Com_Read Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Com_Read" (ByVal ComPort As Int32, ByRef Length As Int32, ByVal buff() As Byte) As Int32

    ''''''''''''''''''''''''
    ' Detector
    ''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_Detector_Type Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_Type" (ByVal [Type] As Short) As Int32

    Public Declare Unicode Function TXUL_Detector_Version Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_Version" () As Int32

    ''' <summary>
    ''' Ident, Read1, Read2, Read3 and FilePath go across as pointers to their first elements, so
    ''' the Short counts passed beside them are the native side's only bounds. Read1(255) declares
    ''' 256 elements, which fits a Size of 256. The Short parameters cap each count at 32767. The
    ''' Mode enum is passed as its underlying integer value.
    ''' </summary>
    Public Declare Unicode Function TXUL_Detector_Read Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_Read" (ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Short, ByVal Ident() As Short, ByVal Size As Short, ByVal Read1() As Short, ByVal Read2() As Short, ByVal Read3() As Short, ByVal Length As Short, ByVal FilePath() As Byte) As Int32

    ''' <summary>
    ''' The averaging count is sent by value; the other Scan_ calls take no setup arguments of their
    ''' own.
    ''' </summary>
    Public Declare Unicode Function TXUL_Detector_Scan_Setup Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_Scan_Setup" (ByVal AveragingCount As Int32) As Int32

    Public Declare Unicode Function TXUL_Detector_Scan_Count Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_Scan_Count" () As Int32

    ''' <summary>
    ''' No element counts are passed with Dark and Meas. The native code therefore cannot learn
    ''' their lengths from this call, and both arrays must already be large enough for whatever it
    ''' writes.
    ''' </summary>
    Public Declare Unicode Function TXUL_Detector_Scan_Read Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_Scan_Read" (ByVal Dark() As Short, ByVal Meas() As Short) As Int32

    ''' <summary>
    ''' The managed name ends in Read_Config, but the Alias binds it to the native export
    ''' Detector_Scan_Config, so searching the library for the managed name will not find it.
    ''' </summary>
    Public Declare Unicode Function TXUL_Detector_Scan_Read_Config Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_Scan_Config" (ByVal Dark() As Short, ByVal Meas() As Short) As Int32

    ''' <summary>
    ''' FilePath is a Byte array rather than a String, so the Unicode modifier does not convert it.
    ''' The caller must encode the path into bytes and pass the byte count as Length.
    ''' </summary>
    Public Declare Unicode Function TXUL_Detector_FileName Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_FileName" (ByVal Length As Short, ByVal FilePath() As Byte) As Int32


    ''' <summary>
    ''' The signature is identical to TXUL_Detector_Read, so the same array sizing rules apply; only
    ''' the native export it calls differs.
    ''' </summary>
    Public Declare Unicode Function TXUL_Detector_ReadV Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_ReadV" (ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Short, ByVal Ident() As Short, ByVal Size As Short, ByVal Read1() As Short, ByVal Read2() As Short, ByVal Read3() As Short, ByVal Length As Short, ByVal FilePath() As Byte) As Int32

    ''' <summary>
    ''' Status, Busy and Finish are ByRef outputs, so all three flags come back in a single call
    ''' into caller-supplied variables.
    ''' </summary>
    Public Declare Unicode Function TXUL_Detector_Status Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_Status" (ByRef Status As Int32, ByRef Busy As Int32, ByRef Finish As Int32) As Int32

    Public Declare Unicode Function TXUL_Detector_Eprom_Read_Byte Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_Eprom_Read_Byte" (ByVal Address As Int32, ByRef Data As Int32) As Int32

    ''' <summary>
    ''' The address and data for the EPROM and D-to-A writes are plain Int32 values passed by value.
    ''' The matching reads return their data through a ByRef Int32 instead.
    ''' </summary>
    Public Declare Unicode Function TXUL_Detector_Eprom_Write_Byte Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_Eprom_Write_Byte" (ByVal Address As Int32, ByVal Data As Int32) As Int32

    Public Declare Unicode Function TXUL_Detector_DtoA_Write Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_DtoA_Write" (ByVal Address As Int32, ByVal Data As Int32) As Int32

    Public Declare Unicode Function TXUL_Detector_DtoA_Read Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Detector_DtoA_Read" (ByVal Address As Int32, ByRef Data As Int32) As Int32


    ''''''''''''''''''''''''
    ' RFID
    ''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_RFID_Open Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "RFID_Open" () As Int32

    Public Declare Unicode Function TXUL_RFID_Close Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "RFID_Close" () As Int32

    ''' <summary>
    ''' Length is sent by value beside the Data array, so the native code sees only that count and a
    ''' pointer to Data's first element.
    ''' </summary>
    Public Declare Unicode Function TXUL_RFID_Read Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "RFID_Read" (ByVal Length As Int32, ByVal Data() As Byte) As Int32

    Public Declare Unicode Function TXUL_RFID_Status Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "RFID_Status" () As Int32

    ''''''''''''''''''''''''''
    ' FPGA
    ''''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_FPGA_Load Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "FPGA_Load" () As Int32

    ''' <summary>
    ''' Because of the Unicode modifier, File is marshaled as a UTF-16 string. Length is sent
    ''' separately, and File.Length counts UTF-16 characters, not bytes.
    ''' </summary>
    Public Declare Unicode Function TXUL_FPGA_Load_File Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "FPGA_Load_File" (ByVal Length As Int32, ByVal File As String) As Int32

    Public Declare Unicode Function TXUL_FPGA_Status Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "FPGA_Status" () As Int32

    Public Declare Unicode Function TXUL_FPGA_IsLoaded Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "FPGA_IsLoaded" () As Int32

    ''''''''''''''''''''''''''''''''''''''''''
    'Keyboard
    ''''''''''''''''''''''''''''''''''''''''''

    Public Declare Unicode Function TXUL_Power_LED Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Power_LED" (ByVal State As Int32) As Int32

    Public Declare Unicode Function TXUL_Presser_Status Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Presser_Status" () As Int32

    Public Declare Unicode Function TXUL_Power_Fail Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Power_Fail" () As Int32

    ''' <summary>
    ''' All three auxiliary outputs are set in one call, so changing one of them means passing the
    ''' intended values for the other two as well.
    ''' </summary>
    Public Declare Unicode Function TXUL_Aux_Output Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Aux_Output" (ByVal Aux1 As Int32, ByVal Aux2 As Int32, ByVal Aux3 As Int32) As Int32

    Public Declare Unicode Function TXUL_Peltier_Output Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Peltier_Output" (ByVal Status As Int32) As Int32

    ''''''''''''''''''''''''''''''''''''''''''
    'Uarts
    ''''''''''''''''''''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_Uart1_232 Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Uart1_232" () As Int32

    Public Declare Unicode Function TXUL_Uart1_485 Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Uart1_485" () As Int32

    ''' <summary>
    ''' Each UART has its own 232 and 485 selectors plus a Mode call taking an Int32, and Uart2
    ''' mirrors Uart1's set.
    ''' </summary>
    Public Declare Unicode Function TXUL_Uart1_Mode Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Uart1_Mode" (ByVal Mode As Int32) As Int32


    Public Declare Unicode Function TXUL_Uart2_232 Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Uart2_232" () As Int32

    Public Declare Unicode Function TXUL_Uart2_485 Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Uart2_485" () As Int32

    Public Declare Unicode Function TXUL_Uart2_Mode Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Uart2_Mode" (ByVal Mode As Int32) As Int32

    Public Declare Unicode Function TXUL_Uart12_Enable Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Uart12_Enable" () As Int32

    Public Declare Unicode Function TXUL_Uart12_Disable Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Uart12_Disable" () As Int32

    Public Declare Unicode Function TXUL_Uart12_Mode Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Uart12_Mode" (ByVal Mode As Int32) As Int32

    ''''''''''''''''''''''''''''''''''''''''
    'Display
    ''''''''''''''''''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_Power_LCD Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Power_LCD" (ByVal Mode As Int32) As Int32

    ''' <summary>
    ''' The brightness value is sent as a plain Int32 with no range checking on the managed side.
    ''' </summary>
    Public Declare Unicode Function TXUL_BackLight Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "BackLight" (ByVal Value As Int32) As Int32

    ''''''''''''''''''''''''''''''''''''''''
    'LPT & USB Printer
    ''''''''''''''''''''''''''''''''''''''''

    Public Declare Unicode Function TXUL_USB_Printer_Print Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "USB_Printer_Print" (ByVal Length As Int32, ByVal Buffer() As Byte) As Int32


    ''' <summary>
    ''' The LPT and USB print calls both take raw bytes plus a count. Text must be encoded by the
    ''' caller, and Length limits how much of Buffer is sent.
    ''' </summary>
    Public Declare Unicode Function TXUL_LPT_Print Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "LPT_Print" (ByVal Length As Int32, ByVal Buffer() As Byte) As Int32

    Public Declare Unicode Function TXUL_LPT_Status Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "LPT_Status" () As Int32

    Public Declare Unicode Function TXUL_LPT_Reset Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "LPT_Reset" () As Int32

    ''''''''''''''''''''''''''''''''''''''''
    'RTC
    ''''''''''''''''''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_RTC_Write Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "RTC_Write" (ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean

    ''' <summary>
    ''' Both RTC calls pass the SYSTEMTIME structure ByRef, so the native side can fill it on a
    ''' read. The Boolean result is marshaled from a 4-byte native value, where any nonzero value
    ''' becomes True.
    ''' </summary>
    Public Declare Unicode Function TXUL_RTC_Read Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "RTC_Read" (ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean

    ''''''''''''''''''''''''''''''''''''''''''
    'I2C
    ''''''''''''''''''''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_I2C_Read Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "I2C_Read" (ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByRef Data As Byte) As Int32

    ''' <summary>
    ''' The device and memory addresses are Byte, limiting both to 0 through 255. The read returns
    ''' its data through a ByRef Byte.
    ''' </summary>
    Public Declare Unicode Function TXUL_I2C_Write Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "I2C_Write" (ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByVal Data As Byte) As Int32

    ''''''''''''''''''''''''''''''''''''''''''
    'tec
    ''''''''''''''''''''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_TEC_Status Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "TEC_Status" (ByRef OpenStatus As Short, ByRef TecCommand As Short, ByRef TECAck As Short, ByRef TECHandles As Short) As Int32

    ''' <summary>
    ''' TECCommand and RXBuffer come with explicit lengths, but Reply does not. Reply must therefore
    ''' already be large enough for anything the native side writes into it.
    ''' </summary>
    Public Declare Unicode Function TXUL_TEC_Send_Command Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "TEC_Send_Command" (ByVal LengthOfCommand As Short, ByVal TECCommand() As Byte, ByVal LengthofRXBuffer As Short, ByVal RXBuffer() As Byte, ByVal Reply() As Byte) As Int32

    Public Declare Unicode Function TXUL_TEC_Reset Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "TEC_Reset" () As Int32

    ''''''''''''''''''''''''''''''''''''''''''
    'Polarimeter
    ''''''''''''''''''''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_POL_Send_Command Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "POL_Send_Command" (ByVal LengthOfCommand As Short, ByVal TECCommand() As Byte, ByVal LengthofRXBuffer As Short, ByVal RXBuffer() As Byte) As Int32

    ''' <summary>
    ''' The four status fields are ByRef Short outputs, the same layout as TXUL_TEC_Status.
    ''' </summary>
    Public Declare Unicode Function TXUL_POL_Status Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "POL_Status" (ByRef OpenStatus As Short, ByRef POLCommand As Short, ByRef POLAck As Short, ByRef POLHandles As Short) As Int32

    ''' <summary>
    ''' The configuration is a single Short: it is read back through ByRef and written by value.
    ''' </summary>
    Public Declare Unicode Function TXUL_POL_Config_Read Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "POL_Config_Read" (ByRef Config As Short) As Int32

    Public Declare Unicode Function TXUL_POL_Config_Write Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "POL_Config_Write" (ByVal Config As Short) As Int32

    ''''''''''''''''''''''''''''''''''''''''''
    'Modem_X
    ''''''''''''''''''''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_Modem_X_Setup Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Modem_X_Setup" () As Int32

    ''' <summary>
    ''' Takes a port number and baud rate by value, like TXUL_Com_Open. Progress is then polled
    ''' through TXUL_Modem_X_Status.
    ''' </summary>
    Public Declare Unicode Function TXUL_Modem_X_Start Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Modem_X_Start" (ByVal ComPOrt As Int32, ByVal Baudrate As Int32) As Int32

    ''' <summary>
    ''' Status, Block and Count are all ByRef outputs, so one call returns a full progress snapshot.
    ''' </summary>
    Public Declare Unicode Function TXUL_Modem_X_Status Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Modem_X_Status" (ByRef Status As Int32, ByRef Block As Int32, ByRef Count As Int32) As Int32

    Public Declare Unicode Function TXUL_Modem_X_Stop Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Modem_X_Stop" () As Int32

    ''''''''''''''''''''''''''''''''''''''''''
    'Miscellaneous
    ''''''''''''''''''''''''''''''''''''''''''
    Public Declare Unicode Sub TXUL_Mouse_Hide Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Mouse_Hide" ()

    ''' <summary>
    ''' Both mouse calls are Subs, so no status or error value comes back from them.
    ''' </summary>
    Public Declare Unicode Sub TXUL_Mouse_Show Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Mouse_Show" ()

    ''''''''''''''''''''''''''''''''''''''''''
    'hidden Functions
    ''''''''''''''''''''''''''''''''''''''''''
    Public Declare Unicode Function TXUL_FPGA_Control Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "FPGA_Control" (ByVal ReadWrite As Int32, ByVal Address As Int32, ByRef Data As Int32) As Int32

    Public Declare Unicode Function TXUL_FPGA_CS Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "FPGA_CS" (ByVal HighLow As Int32) As Int32     '0 = low; 1 = high

    ''''''''''''''''''''''''''''''''''''''''
    'Windows
    ''''''''''''''''''''''''''''''''''''''''
    <DllImport("CoreDll.dll", EntryPoint:="QueryPerformanceCounter")> _
    Public Function TXUL_QueryPerformanceCounter(ByRef lpPerformanceCount As Int64) As Int32
    End Function

    ''' <summary>
    ''' These coredll imports use DllImport on an empty Function body; the body never runs, because
    ''' the attribute routes each call to the named export. FindWindow returns IntPtr.Zero when no
    ''' window matches, and passing Nothing for either string leaves that criterion unconstrained.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="FindWindow")> _
    Public Function TXUL_FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' The parent and child-after handles are taken as Int32, matching hWndTmp and hWndChild. The
    ''' result still comes back as IntPtr, so it must be narrowed before it can be stored in those
    ''' fields.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="FindWindowEx")> _
    Public Function TXUL_FindWindowEx(ByVal hWnd1 As Int32, ByVal hWnd2 As Int32, ByVal lpsz1 As String, ByVal lpsz2 As String) As IntPtr
    End Function

    ''' <summary>
    ''' Pass SW_HIDE or SW_SHOW as visible. A nonzero result means the window was visible before the
    ''' call, not that the call failed.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="ShowWindow")> _
    Public Function TXUL_ShowWindow(ByVal hWnd As IntPtr, ByVal visible As Int32) As IntPtr
    End Function


    ''''''''''''''''''''''''''''''''''''''''''
    'Messagequeue
    ''''''''''''''''''''''''''''''''''''''''''

    Public Declare Unicode Function TXUL_MessageQueue_Start Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "MessageQueue_Start" (ByRef Status As Int32) As Int32

    Public Declare Unicode Function TXUL_MessageQueue_Stop Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "MessageQueue_Stop" () As Int32

    Public Declare Unicode Function TXUL_MessageQueue_Status Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "MessageQueue_Status" () As Int32


    ''''''''''''''''''''''''''''''''''''''''''
    'Get Device Name
    ''''''''''''''''''''''''''''''''''''''''''

    Public Declare Unicode Function TXUL_Get_Device_LPT1 Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Get_Device_LPT1" () As Int32

    ''' <summary>
    ''' Like TXUL_Get_Device_LPT1 above, each Get_Device_ call takes no arguments and returns a
    ''' single Int32.
    ''' </summary>
    Public Declare Unicode Function TXUL_Get_Device_DSK1 Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Get_Device_DSK1" () As Int32


    Public Declare Unicode Function TXUL_Get_Device_SD_CARD Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Get_Device_SD_CARD" () As Int32

    Public Declare Unicode Function TXUL_Get_Device_USB_DISK Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Get_Device_USB_DISK" () As Int32


    Public Declare Unicode Function TXUL_Get_Device_FTDI Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Get_Device_FTDI" () As Int32

    Public Declare Unicode Function TXUL_Get_Device_Keyboard Lib "\SDMemory\ADP400\TXUL_RFM340-DLL.DLL" Alias "Get_Device_Keyboard" () As Int32

End Module
