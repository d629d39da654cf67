' Binds managed code to a native hardware library loaded from a fixed SD-card path, and to a few
' Windows CE core system calls in coredll.dll. Each native export appears as a module-level
' function with a TX53_ prefix, while its Alias keeps the real export name. Calls go straight to
' native code with no managed wrapper, so the types here define the binary contract: Integer is
' 32-bit, Short 16-bit and Long 64-bit, which matches the performance counter's 64-bit value, and
' arrays reach native code as pointers to their first element. Paired calls such as
' Hardware_Open/Close, Com_Open/Close, RFID_Open/Close and MessageQueue_Start/Stop are separate
' entry points that callers must pair themselves. Public fields and constant groups give the rest
' of the program shared state and code values.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
''' <summary>
''' Members of a Module are shared and reachable without qualification, so any file can call these
''' declarations directly by name.
''' </summary>
Module Declare_TX53_RFM340_DLL


    ' ###############################
    '     File is Located
    ' ###############################

    Public FPGAFilename As String
    ''' <summary>
    ''' A Declare statement's Lib clause takes a string literal, so every declaration below repeats
    ''' this path instead of using HAL. Moving the library means editing each of those lines as well
    ''' as this constant.
    ''' </summary>
    Public Const HAL = "\SDMemory\ADP400\TX53_RFM340-DLL.DLL"

    '###########################################################
    '   Notification Event 
    '###########################################################
    Public Const NOTIFICATION_EVENT_NONE As Long = 0
    ''' <summary>
    ''' The event codes run consecutively from 0 for none up to 15. They are declared Long, which is
    ''' 64-bit in VB, so comparing one with a 32-bit Integer widens the Integer before the test.
    ''' </summary>
    Public Const NOTIFICATION_EVENT_TIME_CHANGE As Long = 1
    Public Const NOTIFICATION_EVENT_SYNC_END As Long = 2
    Public Const NOTIFICATION_EVENT_ON_AC_POWER As Long = 3
    Public Const NOTIFICATION_EVENT_OFF_AC_POWER As Long = 4
    Public Const NOTIFICATION_EVENT_NET_CONNECT As Long = 5
    Public Const NOTIFICATION_EVENT_NET_DISCONNECT As Long = 6
    Public Const NOTIFICATION_EVENT_DEVICE_CHANGE As Long = 7
    Public Const NOTIFICATION_EVENT_IR_DISCOVERED As Long = 8
    Public Const NOTIFICATION_EVENT_RS232_DETECTED As Long = 9
    Public Const NOTIFICATION_EVENT_RESTORE_END As Long = 10
    Public Const NOTIFICATION_EVENT_WAKEUP As Long = 11
    Public Const NOTIFICATION_EVENT_TZ_CHANGE As Long = 12
    Public Const NOTIFICATION_EVENT_MACHINE_NAME_CHANGE As Long = 13
    Public Const NOTIFICATION_EVENT_RNDIS_FN_DETECTED As Long = 14
    Public Const NOTIFICATION_EVENT_INTERNET_PROXY_CHANGE As Long = 15

    '-----------------------------------------------
    '   Version Section
    '-----------------------------------------------
    Public Declare Unicode Function TX53_Version Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Version" (ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
    ''' <summary>
    ''' Each build or version query receives pointers to its three ByRef Integers and writes the
    ''' major, minor and release parts into them. The Integer it returns is a status, not a version
    ''' number.
    ''' </summary>
    Public Declare Unicode Function TX53_OSBuild Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "OSBuild" (ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
    Public Declare Unicode Function TX53_RFMBuild Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "RFMBuild" (ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
    Public Declare Unicode Function TX53_KeyBuild Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "KeyBuild" (ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
    ''' <summary>
    ''' Takes no arguments and returns an error code kept inside the library, so it can only
    ''' describe a native call that has already run.
    ''' </summary>
    Public Declare Unicode Function TX53_Last_Error Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Last_Error" () As Integer

    '-----------------------------------------------
    '   Hardware
    '-----------------------------------------------
    Public Declare Unicode Function TX53_Hardware_Open Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Hardware_Open" () As Integer
    ''' <summary>
    ''' Takes no handle, so any state the library keeps from Hardware_Open is closed as a whole
    ''' rather than per caller.
    ''' </summary>
    Public Declare Unicode Function TX53_Hardware_Close Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Hardware_Close" () As Integer
    Public Declare Unicode Function TX53_Hardware_Debug Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Hardware_Debug" () As Integer

    '-----------------------------------------------
    '   COM 
    '-----------------------------------------------
    Public Declare Unicode Function TX53_Com_Open Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Com_Open" (ByVal ComPort As Integer, ByVal BaudRate As Integer, ByVal DTR As Integer, ByVal RTS As Integer) As Integer
    ''' <summary>
    ''' A port is identified only by the same ComPort number that was passed to Com_Open.
    ''' </summary>
    Public Declare Unicode Function TX53_Com_Close Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Com_Close" (ByVal ComPort As Integer) As Integer
    ''' <summary>
    ''' ThreadCount and MessageLength are ByRef outputs. A caller can read MessageLength first to
    ''' size the buffer before calling Com_Read.
    ''' </summary>
    Public Declare Unicode Function TX53_Com_Status Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Com_Status" (ByVal ComPort As Integer, ByRef ThreadCount As Integer, ByRef MessageLength As Integer) As Integer
    ''' <summary>
    ''' The array is passed as a pointer and native code trusts Length. Length must not exceed
    ''' buff.Length; for example, Length 64 needs an array of at least 64 bytes.
    ''' </summary>
    Public Declare Unicode Function TX53_Com_Write Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Com_Write" (ByVal ComPort As Integer, ByVal Length As Integer, ByVal buff As Byte()) As Integer
    ''' <summary>
    ''' Length is ByRef, so the library can write a count back into the caller's variable. buff must
    ''' be allocated by the caller before the call, because native code fills it in place.
    ''' </summary>
    Public Declare Unicode Function TX53_Com_Read Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Com_Read" (ByVal ComPort As Integer, ByRef Length As Integer, ByVal buff As Byte()) As Integer

    '-----------------------------------------------
    '   Detector (Kontron Manager Dll)
    '-----------------------------------------------
    Public Declare Unicode Function TX53_Detector_Type Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_Type" (ByVal Type As Short) As Integer
    ''' <summary>
    ''' Type is a 16-bit Short, so values outside -32768 to 32767 cannot be passed.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_Version Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_Version" () As Integer
    ''' <summary>
    ''' IdentSize, Size and Length are Short counts for the Ident, Read1 to Read3 and FilePath
    ''' arrays. Each array must hold at least its count, and no count can exceed 32767. FilePath is
    ''' bytes, not a String, so Unicode marshaling does not apply and the caller encodes the path.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_Read Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_Read" (ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Short, ByVal Ident() As Short, ByVal Size As Short, ByVal Read1() As Short, ByVal Read2() As Short, ByVal Read3() As Short, ByVal Length As Short, ByVal FilePath() As Byte) As Integer

    '-----------------------------------------------
    '   Detector (LMS - CRI)
    '-----------------------------------------------
    Public Declare Unicode Function TX53_Detector_Scan_Setup Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_Scan_Setup" (ByVal AveragingCount As Integer) As Integer
    ''' <summary>
    ''' Takes no arguments; the Integer it returns comes from the scan state set up by
    ''' Detector_Scan_Setup.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_Scan_Count Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_Scan_Count" () As Integer
    ''' <summary>
    ''' Dark and Meas are caller-allocated Short arrays filled in place. No length is passed, so
    ''' each array must be at least as large as the library writes.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_Scan_Read Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_Scan_Read" (ByVal Dark() As Short, ByVal Meas() As Short) As Integer
    ''' <summary>
    ''' The managed name ends in Read_Config but the export is Detector_Scan_Config; search the
    ''' library for the alias, not the VB name.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_Scan_Read_Config Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_Scan_Config" (ByVal Dark() As Short, ByVal Meas() As Short) As Integer

    ''' <summary>
    ''' The path travels as a byte array with an explicit Short Length. The caller must encode it
    ''' and keep Length within the array's size.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_FileName Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_FileName" (ByVal Length As Short, ByVal FilePath() As Byte) As Integer
    ''' <summary>
    ''' Has exactly the same parameter list as TX53_Detector_Read, so the same buffer sizing rules
    ''' apply to its arrays.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_ReadV Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_ReadV" (ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Short, ByVal Ident() As Short, ByVal Size As Short, ByVal Read1() As Short, ByVal Read2() As Short, ByVal Read3() As Short, ByVal Length As Short, ByVal FilePath() As Byte) As Integer

    ''' <summary>
    ''' Status, Busy and Finish are all ByRef, so one call returns three values for a caller to
    ''' poll.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_Status Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_Status" (ByRef Status As Integer, ByRef Busy As Integer, ByRef Finish As Integer) As Integer
    ''' <summary>
    ''' Address and Data are declared Integer, though the export names a byte. Only the low eight
    ''' bits are meaningful if the library stores a byte.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_Eprom_Read_Byte Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_Eprom_Read_Byte" (ByVal Address As Integer, ByRef Data As Integer) As Integer
    ''' <summary>
    ''' Data is passed by value here, while the matching read passes it ByRef to receive it.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_Eprom_Write_Byte Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_Eprom_Write_Byte" (ByVal Address As Integer, ByVal Data As Integer) As Integer
    ''' <summary>
    ''' Write and read of a D-to-A channel follow the same Address/Data pattern as the EEPROM calls
    ''' above.
    ''' </summary>
    Public Declare Unicode Function TX53_Detector_DtoA_Write Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_DtoA_Write" (ByVal Address As Integer, ByVal Data As Integer) As Integer
    Public Declare Unicode Function TX53_Detector_DtoA_Read Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Detector_DtoA_Read" (ByVal Address As Integer, ByRef Data As Integer) As Integer

    '-----------------------------------------------
    '   RFID
    '-----------------------------------------------
    Public Declare Unicode Function TX53_RFID_Open Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "RFID_Open" () As Integer
    ''' <summary>
    ''' Closing takes no handle, so any RFID state opened with RFID_Open is closed as a whole.
    ''' </summary>
    Public Declare Unicode Function TX53_RFID_Close Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "RFID_Close" () As Integer
    ''' <summary>
    ''' Data is filled in place and must be at least Length bytes long.
    ''' </summary>
    Public Declare Unicode Function TX53_RFID_Read Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "RFID_Read" (ByVal Length As Integer, ByVal Data As Byte()) As Integer
    ''' <summary>
    ''' Returns an Integer status directly rather than through ByRef outputs.
    ''' </summary>
    Public Declare Unicode Function TX53_RFID_Status Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "RFID_Status" () As Integer

    '-----------------------------------------------
    '   FPGA Section
    '-----------------------------------------------
    Public Declare Unicode Function TX53_FPGA_Load Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "FPGA_Load" () As Integer
    ''' <summary>
    ''' Because of the Unicode modifier, File is marshaled as a UTF-16 string, and Length is passed
    ''' alongside it as a separate Integer.
    ''' </summary>
    Public Declare Unicode Function TX53_FPGA_Load_File Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "FPGA_Load_File" (ByVal Length As Integer, ByVal File As String) As Integer
    ''' <summary>
    ''' FPGA_Load takes no file argument, unlike FPGA_Load_File.
    ''' </summary>
    Public Declare Unicode Function TX53_FPGA_Status Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "FPGA_Status" () As Integer

    '-----------------------------------------------
    '   IO Section
    '-----------------------------------------------
    Public Declare Unicode Function TX53_Power_LED Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Power_LED" (ByVal State As Integer) As Integer
    ''' <summary>
    ''' Presser_Status and Power_Fail both report through their return value alone.
    ''' </summary>
    Public Declare Unicode Function TX53_Presser_Status Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Presser_Status" () As Integer
    Public Declare Unicode Function TX53_Power_Fail Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Power_Fail" () As Integer
    ''' <summary>
    ''' Aux1 to Aux3 set three outputs in one call, so changing one output still requires passing
    ''' values for the other two.
    ''' </summary>
    Public Declare Unicode Function TX53_Aux_Output Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Aux_Output" (ByVal Aux1 As Integer, ByVal Aux2 As Integer, ByVal Aux3 As Integer) As Integer
    ''' <summary>
    ''' Status is passed by value as an Integer.
    ''' </summary>
    Public Declare Unicode Function TX53_Peltier_Output Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Peltier_Output" (ByVal Status As Integer) As Integer

    ''' <summary>
    ''' UART1 has separate entry points for RS-232 and RS-485, plus a Mode call that takes a numeric
    ''' selector.
    ''' </summary>
    Public Declare Unicode Function TX53_Uart1_232 Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Uart1_232" () As Integer
    Public Declare Unicode Function TX53_Uart1_485 Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Uart1_485" () As Integer
    Public Declare Unicode Function TX53_Uart1_Mode Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Uart1_Mode" (ByVal Mode As Integer) As Integer

    ''' <summary>
    ''' Mirrors the UART1 trio for UART2.
    ''' </summary>
    Public Declare Unicode Function TX53_Uart2_232 Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Uart2_232" () As Integer
    Public Declare Unicode Function TX53_Uart2_485 Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Uart2_485" () As Integer
    Public Declare Unicode Function TX53_Uart2_Mode Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Uart2_Mode" (ByVal Mode As Integer) As Integer

    ''' <summary>
    ''' Enable and Disable act on UART1 and UART2 together, with Uart12_Mode setting a combined
    ''' mode.
    ''' </summary>
    Public Declare Unicode Function TX53_Uart12_Enable Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Uart12_Enable" () As Integer
    Public Declare Unicode Function TX53_Uart12_Disable Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Uart12_Disable" () As Integer
    Public Declare Unicode Function TX53_Uart12_Mode Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Uart12_Mode" (ByVal Mode As Integer) As Integer

    ''' <summary>
    ''' Mode and Value are plain Integers.
    ''' </summary>
    Public Declare Unicode Function TX53_Power_LCD Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Power_LCD" (ByVal Mode As Integer) As Integer
    Public Declare Unicode Function TX53_BackLight Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "BackLight" (ByVal Value As Integer) As Integer

    '-----------------------------------------------
    '   USB & LPT Printer
    '-----------------------------------------------
    Public Declare Unicode Function TX53_USB_Printer_Print Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "USB_Printer_Print" (ByVal Length As Integer, ByVal Buffer As Byte()) As Integer
    ''' <summary>
    ''' As with the USB printer, Buffer must hold at least Length bytes, because only a pointer
    ''' reaches native code.
    ''' </summary>
    Public Declare Unicode Function TX53_LPT_Print Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "LPT_Print" (ByVal Length As Integer, ByVal Buffer As Byte()) As Integer
    Public Declare Unicode Function TX53_LPT_Status Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "LPT_Status" () As Integer
    ''' <summary>
    ''' LPT_Status and LPT_Reset take no port argument, so they act on a single parallel device.
    ''' </summary>
    Public Declare Unicode Function TX53_LPT_Reset Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "LPT_Reset" () As Integer

    '-----------------------------------------------
    '   Real Time Clock 
    '-----------------------------------------------
    Public Declare Unicode Function TX53_RTC_Write Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "RTC_Write" (ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean
    ''' <summary>
    ''' st is a ByRef structure, so native code reads or fills the caller's variable directly. The
    ''' Boolean result is marshaled as a 4-byte Win32 BOOL by default.
    ''' </summary>
    Public Declare Unicode Function TX53_RTC_Read Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "RTC_Read" (ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean

    '----------------------------------------------- 
    '   I2C Bus PCF8583P
    '-----------------------------------------------
    Public Declare Unicode Function TX53_I2C_Read Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "I2C_Read" (ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByRef Data As Byte) As Integer
    ''' <summary>
    ''' Device and memory addresses are Byte, limiting each to 0–255. Reads return the value through
    ''' the ByRef Data byte.
    ''' </summary>
    Public Declare Unicode Function TX53_I2C_Write Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "I2C_Write" (ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByVal Data As Byte) As Integer

    '-------------------------------------------------
    '   TX53 TEC Section
    '-------------------------------------------------
    Public Declare Unicode Function TX53_TEC_Status Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "TEC_Status" (ByRef OpenStatus As Short, ByRef TecCommand As Short, ByRef TECAck As Short, ByRef TECHandles As Short) As Integer
    ''' <summary>
    ''' LengthOfCommand and LengthofRXBuffer are Short sizes for TECCommand and RXBuffer. RXBuffer
    ''' and Reply are caller-allocated arrays that native code writes into.
    ''' </summary>
    Public Declare Unicode Function TX53_TEC_Send_Command Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "TEC_Send_Command" (ByVal LengthOfCommand As Short, ByVal TECCommand() As Byte, ByVal LengthofRXBuffer As Short, ByVal RXBuffer() As Byte, ByVal Reply() As Byte) As Integer
    Public Declare Unicode Function TX53_TEC_Reset Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "TEC_Reset" () As Integer

    '-------------------------------------------------
    '   TX53 Polarizer Section
    '-------------------------------------------------
    Public Declare Unicode Function TX53_POL_Send_Command Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "POL_Send_Command" (ByVal LengthOfCommand As Short, ByVal TECCommand() As Byte, ByVal LengthofRXBuffer As Short, ByVal RXBuffer() As Byte) As Integer
    ''' <summary>
    ''' Returns four Short values through ByRef parameters, in the same shape as TX53_TEC_Status.
    ''' </summary>
    Public Declare Unicode Function TX53_POL_Status Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "POL_Status" (ByRef OpenStatus As Short, ByRef POLCommand As Short, ByRef POLAck As Short, ByRef POLHandles As Short) As Integer
    ''' <summary>
    ''' Config is a single Short: read back through ByRef and written by value.
    ''' </summary>
    Public Declare Unicode Function TX53_POL_Config_Read Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "POL_Config_Read" (ByRef Config As Short) As Integer
    Public Declare Unicode Function TX53_POL_Config_Write Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "POL_Config_Write" (ByVal Config As Short) As Integer

    '-------------------------------------------------
    '   TX53 MODEM Section
    '-------------------------------------------------
    Public Declare Unicode Function TX53_Modem_X_Setup Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Modem_X_Setup" () As Integer
    ''' <summary>
    ''' ComPOrt and Baudrate select the serial link used for the transfer. TX53_Modem_X_Status then
    ''' reports Status, Block and Count through ByRef Integers for polling until Modem_X_Stop.
    ''' </summary>
    Public Declare Unicode Function TX53_Modem_X_Start Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Modem_X_Start" (ByVal ComPOrt As Integer, ByVal Baudrate As Integer) As Integer
    Public Declare Unicode Function TX53_Modem_X_Status Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Modem_X_Status" (ByRef Status As Integer, ByRef Block As Integer, ByRef Count As Integer) As Integer
    Public Declare Unicode Function TX53_Modem_X_Stop Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Modem_X_Stop" () As Integer

    '-------------------------------------------------
    '   Mouse Hide/Show
    '-------------------------------------------------
    Public Declare Unicode Sub TX53_Mouse_Hide Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Mouse_Hide" ()
    ''' <summary>
    ''' Declared as a Sub, so any value the export returns is discarded.
    ''' </summary>
    Public Declare Unicode Sub TX53_Mouse_Show Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Mouse_Show" ()
    ''' <summary>
    ''' SW_HIDE and SW_SHOW are the visible argument for TX53_ShowWindow.
    ''' </summary>
    Public Const SW_HIDE = 0
    Public Const SW_SHOW = 1
    ''' <summary>
    ''' Value 5 is the Win32 GetWindow relation code for the first child window.
    ''' </summary>
    Public Const GW_CHILD = 5

    '-------------------------------------------------
    '   FPGA Register 
    '-------------------------------------------------
    Public Declare Unicode Function TX53_FPGA_Control Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "FPGA_Control" (ByVal ReadWrite As Integer, ByVal Address As Integer, ByRef Data As Integer) As Integer
    ''' <summary>
    ''' HighLow is an Integer level for the chip-select line.
    ''' </summary>
    Public Declare Unicode Function TX53_FPGA_CS Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "FPGA_CS" (ByVal HighLow As Integer) As Integer

    '-------------------------------------------------
    '   QueryPerformanceCounter
    '-------------------------------------------------- 
    <DllImport("CoreDll.dll", EntryPoint:="QueryPerformanceCounter")> Public Function TX53_QueryPerformanceCounter(ByRef lpPerformanceCount As Long) As Integer
    End Function

    ''' <summary>
    ''' Returns the found window's handle as an IntPtr.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="FindWindow")> Public Function TX53_FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' The parent and child handle parameters are Integer, matching the public hWndTmp and
    ''' hWndChild fields. An IntPtr from TX53_FindWindow must be converted to Integer before it can
    ''' be passed here.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="FindWindowEx")> Public Function TX53_FindWindowEx(ByVal hWnd1 As Integer, ByVal hWnd2 As Integer, ByVal lpsz1 As String, ByVal lpsz2 As String) As IntPtr
    End Function

    ''' <summary>
    ''' Takes the handle as an IntPtr, so an Integer handle from the fields must be converted back
    ''' before the call.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="ShowWindow")> Public Function TX53_ShowWindow(ByVal hWnd As IntPtr, ByVal visible As Integer) As IntPtr
    End Function


    '-------------------------------------------------
    '   Mouse Enable/Disable
    '-------------------------------------------------
    Public hWndTmp, hWndChild As Integer

    '###########################################################
    ' Keyboard Section
    '###########################################################
    Public Declare Unicode Function TX53_MessageQueue_Start Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "MessageQueue_Start" (ByRef Status As Integer) As Integer
    ''' <summary>
    ''' TX53_MessageQueue_Start reports through a ByRef Status as well as its return value. Stop and
    ''' Status take no arguments.
    ''' </summary>
    Public Declare Unicode Function TX53_MessageQueue_Stop Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "MessageQueue_Stop" () As Integer
    Public Declare Unicode Function TX53_MessageQueue_Status Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "MessageQueue_Status" () As Integer

    ' -----------------------------------------------
    ' Get Device
    ' -----------------------------------------------
    Public Declare Unicode Function TX53_Get_Device_LPT1 Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Get_Device_LPT1" () As Integer
    ''' <summary>
    ''' Each Get_Device call takes no arguments and reports one device through its Integer return
    ''' value.
    ''' </summary>
    Public Declare Unicode Function TX53_Get_Device_DSK1 Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Get_Device_DSK1" () As Integer

    Public Declare Unicode Function TX53_Get_Device_SD_CARD Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Get_Device_SD_CARD" () As Integer
    Public Declare Unicode Function TX53_Get_Device_USB_DISK Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Get_Device_USB_DISK" () As Integer
    Public Declare Unicode Function TX53_Get_Device_FTDI Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Get_Device_FTDI" () As Integer
    ''' <summary>
    ''' Follows the same no-argument pattern as the other device queries.
    ''' </summary>
    Public Declare Unicode Function TX53_Get_Device_Keyboard Lib "\SDMemory\ADP400\TX53_RFM340-DLL.DLL" Alias "Get_Device_Keyboard" () As Integer

End Module
