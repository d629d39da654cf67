' Exposes a native hardware-access library and a few functions from the Windows CE core library,
' coredll.dll, as module-level functions, so any code in the project can call them without
' qualification. Each Declare binds a TX25_-prefixed managed name to a native export through
' Alias, so the name called here and the exported name differ. Results come back as an Integer or
' Boolean return value, through ByRef arguments the native side writes into, or in arrays the
' caller allocates and the native code fills. The module also holds a few shared public fields
' (FPGAFilename, hWndTmp, hWndChild) and window and notification constants for other code. Nothing
' here enforces an order of calls; any sequencing, such as opening hardware before using it, is
' left to the callers.
Imports System.Runtime.InteropServices
#Region "Includes Info TX25 RFM340"

Module Declare_TX25_RFM340_DLL

#Region "TX25_RFM340 DLL functions"

    ''' <summary>
    ''' HAL holds the same path as every Lib clause below, but a VB Declare needs a string literal
    ''' there, so moving the library means editing this constant and each Lib string.
    ''' </summary>
    Public Const HAL As String = "\SDMemory\ADP400\TX25_RFM340-DLL.DLL"

    ''' <summary>
    ''' Version, OSBuild and KeyBuild share one shape: the three Integers are ByRef, so the native
    ''' side writes major, minor and release into the caller's variables, and the Integer result is
    ''' returned separately from them.
    ''' </summary>
    Public Declare Unicode Function TX25_Version Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Version" (ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
    Public Declare Unicode Function TX25_OSBuild Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "OSBuild" (ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
    Public Declare Unicode Function TX25_KeyBuild Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "KeyBuild" (ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer

    Public Declare Unicode Function TX25_Last_Error Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Last_Error" () As Integer

    ' General hardware control
    Public Declare Unicode Function TX25_Hardware_Open Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Hardware_Open" () As Integer
    Public Declare Unicode Function TX25_Hardware_Close Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Hardware_Close" () As Integer
    Public Declare Unicode Function TX25_Hardware_Debug Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Hardware_Debug" () As Integer

    ' Communication
    Public Declare Unicode Function TX25_Com_Open Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Com_Open" (ByVal ComPort As Integer, ByVal BaudRate As Integer, ByVal DTR As Integer, ByVal RTS As Integer) As Integer
    Public Declare Unicode Function TX25_Com_Close Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Com_Close" (ByVal ComPort As Integer) As Integer
    ''' <summary>
    ''' ThreadCount and MessageLength are ByRef outputs filled by the native side for the given
    ''' port; the Integer result is separate from both.
    ''' </summary>
    Public Declare Unicode Function TX25_Com_Status Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Com_Status" (ByVal ComPort As Integer, ByRef ThreadCount As Integer, ByRef MessageLength As Integer) As Integer
    ''' <summary>
    ''' A ByVal Byte array reaches native code as a pointer to its data, so the native side cannot
    ''' see the array's size; Length is the only bound it gets and should not exceed buff.Length.
    ''' </summary>
    Public Declare Unicode Function TX25_Com_Write Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Com_Write" (ByVal ComPort As Integer, ByVal Length As Integer, ByVal buff As Byte()) As Integer
    ''' <summary>
    ''' Length is ByRef here, unlike Com_Write, so the caller passes a value in and the native code
    ''' can write a different one back; buff must already be allocated, since only a pointer to its
    ''' data crosses.
    ''' </summary>
    Public Declare Unicode Function TX25_Com_Read Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Com_Read" (ByVal ComPort As Integer, ByRef Length As Integer, ByVal buff As Byte()) As Integer

    ' RFM Peripheral

    Public Declare Unicode Function TX25_Detector_Type Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_Type" (ByVal Type As Short) As Integer
    Public Declare Unicode Function TX25_Detector_Version Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_Version" () As Integer
    ''' <summary>
    ''' Mode comes from an enum in another module and is passed as its underlying integer value.
    ''' Ident and the three Read arrays are caller-allocated Short arrays sized by IdentSize and
    ''' Size. FilePath is a Byte array with its own Length rather than a String, so the path crosses
    ''' exactly as the caller encoded it, untouched by this Declare's Unicode string marshalling.
    ''' </summary>
    Public Declare Unicode Function TX25_Detector_Read Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_Read" (ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Short, ByVal Ident As Short(), ByVal Size As Short, ByVal Read1 As Short(), ByVal Read2 As Short(), ByVal Read3 As Short(), ByVal Length As Short, ByVal FilePath As Byte()) As Integer
    Public Declare Unicode Function TX25_Detector_Scan_Setup Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_Scan_Setup" (ByVal AveragingCount As Integer) As Integer
    Public Declare Unicode Function TX25_Detector_Scan_Count Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_Scan_Count" () As Integer
    Public Declare Unicode Function TX25_Detector_Scan_Read Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_Scan_Read" (ByVal Dark As Short(), ByVal Meas As Short()) As Integer
    ''' <summary>
    ''' The managed name ends in Read_Config but the Alias binds the export Detector_Scan_Config, so
    ''' searching the library's exports for the managed name will not find it.
    ''' </summary>
    Public Declare Unicode Function TX25_Detector_Scan_Read_Config Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_Scan_Config" (ByVal Dark As Short(), ByVal Meas As Short()) As Integer
    Public Declare Unicode Function TX25_Detector_FileName Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_FileName" (ByVal Length As Short, ByVal FilePath As Byte()) As Integer
    ''' <summary>
    ''' Same parameter list as TX25_Detector_Read but bound to a different export, so a call site
    ''' can switch between the two without changing its arguments.
    ''' </summary>
    Public Declare Unicode Function TX25_Detector_ReadV Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_ReadV" (ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Short, ByVal Ident As Short(), ByVal Size As Short, ByVal Read1 As Short(), ByVal Read2 As Short(), ByVal Read3 As Short(), ByVal Length As Short, ByVal FilePath As Byte()) As Integer
    ''' <summary>
    ''' Status, Busy and Finish are all ByRef outputs written in one call.
    ''' </summary>
    Public Declare Unicode Function TX25_Detector_Status Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_Status" (ByRef Status As Integer, ByRef Busy As Integer, ByRef Finish As Integer) As Integer
    ''' <summary>
    ''' Read returns Data through ByRef while the write below passes it ByVal; both carry the
    ''' address and value as Integer.
    ''' </summary>
    Public Declare Unicode Function TX25_Detector_Eprom_Read_Byte Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_Eprom_Read_Byte" (ByVal Address As Integer, ByRef Data As Integer) As Integer
    Public Declare Unicode Function TX25_Detector_Eprom_Write_Byte Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_Eprom_Write_Byte" (ByVal Address As Integer, ByVal Data As Integer) As Integer

    ''' <summary>
    ''' Same read/write split as the Eprom pair: the write passes Data by value, the read receives
    ''' it ByRef.
    ''' </summary>
    Public Declare Unicode Function TX25_Detector_DtoA_Write Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_DtoA_Write" (ByVal Address As Integer, ByVal Data As Integer) As Integer
    Public Declare Unicode Function TX25_Detector_DtoA_Read Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Detector_DtoA_Read" (ByVal Address As Integer, ByRef Data As Integer) As Integer

    'RFID
    Public Declare Unicode Function TX25_RFID_Open Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "RFID_Open" () As Integer
    Public Declare Unicode Function TX25_RFID_Close Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "RFID_Close" () As Integer
    ''' <summary>
    ''' Data must be allocated by the caller before the call; Length is passed by value and is the
    ''' native side's only information about the buffer size.
    ''' </summary>
    Public Declare Unicode Function TX25_RFID_Read Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "RFID_Read" (ByVal Length As Integer, ByVal Data As Byte()) As Integer
    Public Declare Unicode Function TX25_RFID_Status Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "RFID_Status" () As Integer

    ' FPGA
    Public Declare Unicode Function TX25_FPGA_Load Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "FPGA_Load" () As Integer
    ''' <summary>
    ''' Unlike the Byte-array paths elsewhere, File is a String; under Declare Unicode it is passed
    ''' as a UTF-16 string pointer, alongside an explicit Length.
    ''' </summary>
    Public Declare Unicode Function TX25_FPGA_Load_File Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "FPGA_Load_File" (ByVal Length As Integer, ByVal File As String) As Integer
    Public Declare Unicode Function TX25_FPGA_Status Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "FPGA_Status" () As Integer
    Public Declare Unicode Function TX25_FPGA_IsLoaded Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "FPGA_IsLoaded" () As Integer

    ' Power Supply
    Public Declare Unicode Function TX25_Power_LED Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Power_LED" (ByVal State As Integer) As Integer
    Public Declare Unicode Function TX25_Presser_Status Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Presser_Status" () As Integer
    Public Declare Unicode Function TX25_Power_Fail Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Power_Fail" () As Integer

    ' IO's Port
    Public Declare Unicode Function TX25_Aux_Output Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Aux_Output" (ByVal Aux1 As Integer, ByVal Aux2 As Integer, ByVal Aux3 As Integer) As Integer
    Public Declare Unicode Function TX25_Peltier_Output Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Peltier_Output" (ByVal Status As Integer) As Integer

    ' UART
    Public Declare Unicode Function TX25_Uart1_232 Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Uart1_232" () As Integer
    Public Declare Unicode Function TX25_Uart1_485 Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Uart1_485" () As Integer
    Public Declare Unicode Function TX25_Uart1_Mode Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Uart1_Mode" (ByVal Mode As Integer) As Integer

    ''' <summary>
    ''' UART 2 mirrors the UART 1 trio: two parameterless selectors and a Mode setter taking an
    ''' Integer.
    ''' </summary>
    Public Declare Unicode Function TX25_Uart2_232 Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Uart2_232" () As Integer
    Public Declare Unicode Function TX25_Uart2_485 Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Uart2_485" () As Integer
    Public Declare Unicode Function TX25_Uart2_Mode Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Uart2_Mode" (ByVal Mode As Integer) As Integer

    ' UART 1 and 2
    Public Declare Unicode Function TX25_Uart12_Enable Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Uart12_Enable" () As Integer
    Public Declare Unicode Function TX25_Uart12_Disable Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Uart12_Disable" () As Integer
    Public Declare Unicode Function TX25_Uart12_Mode Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Uart12_Mode" (ByVal Mode As Integer) As Integer

    ' LCD
    Public Declare Unicode Function TX25_Power_LCD Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Power_LCD" (ByVal Mode As Integer) As Integer
    Public Declare Unicode Function TX25_BackLight Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "BackLight" (ByVal Value As Integer) As Integer

    ' USB Printer
    Public Declare Unicode Function TX25_USB_Printer_Print Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "USB_Printer_Print" (ByVal Length As Integer, ByVal Buffer As Byte()) As Integer

    ' LPT Port
    Public Declare Unicode Function TX25_LPT_Print Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "LPT_Print" (ByVal Length As Integer, ByVal Buffer As Byte()) As Integer
    ''' <summary>
    ''' Status and Reset take no port argument.
    ''' </summary>
    Public Declare Unicode Function TX25_LPT_Status Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "LPT_Status" () As Integer
    Public Declare Unicode Function TX25_LPT_Reset Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "LPT_Reset" () As Integer

    ' RTC
    Public Declare Unicode Function TX25_RTC_Write Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "RTC_Write" (ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean
    ''' <summary>
    ''' Both RTC functions return Boolean, which P/Invoke marshals by default as a 4-byte Win32
    ''' BOOL. The SYSTEMTIME structure, defined in another module, is passed ByRef so the native
    ''' code reads or writes its fields in place.
    ''' </summary>
    Public Declare Unicode Function TX25_RTC_Read Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "RTC_Read" (ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean

    ''' <summary>
    ''' Addresses and data are single bytes here; Data is ByRef for the read and ByVal for the
    ''' write.
    ''' </summary>
    Public Declare Unicode Function TX25_I2C_Read Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "I2C_Read" (ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByRef Data As Byte) As Integer
    Public Declare Unicode Function TX25_I2C_Write Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "I2C_Write" (ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByVal Data As Byte) As Integer

    ' TEC
    Public Declare Unicode Function TX25_TEC_Status Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "TEC_Status" (ByRef OpenStatus As Short, ByRef TecCommand As Short, ByRef TECAck As Short, ByRef TECHandles As Short) As Integer
    ''' <summary>
    ''' TECCommand and RXBuffer each travel with a Short length, but Reply has none, so its required
    ''' size has to be agreed with the native side outside this signature.
    ''' </summary>
    Public Declare Unicode Function TX25_TEC_Send_Command Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "TEC_Send_Command" (ByVal LengthOfCommand As Short, ByVal TECCommand As Byte(), ByVal LengthofRXBuffer As Short, ByVal RXBuffer As Byte(), ByVal Reply As Byte()) As Integer
    Public Declare Unicode Function TX25_TEC_Reset Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "TEC_Reset" () As Integer

    'POL
    Public Declare Unicode Function TX25_POL_Send_Command Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "POL_Send_Command" (ByVal LengthOfCommand As Short, ByVal TECCommand As Byte(), ByVal LengthofRXBuffer As Short, ByVal RXBuffer As Byte()) As Integer
    ''' <summary>
    ''' Mirrors TEC_Status with four ByRef Short outputs; POL_Send_Command differs from the TEC
    ''' version in having no Reply array.
    ''' </summary>
    Public Declare Unicode Function TX25_POL_Status Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "POL_Status" (ByRef OpenStatus As Short, ByRef POLCommand As Short, ByRef POLAck As Short, ByRef POLHandles As Short) As Integer
    ''' <summary>
    ''' Config is ByRef for the read and ByVal for the write, both as Short.
    ''' </summary>
    Public Declare Unicode Function TX25_POL_Config_Read Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "POL_Config_Read" (ByRef Config As Short) As Integer
    Public Declare Unicode Function TX25_POL_Config_Write Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "POL_Config_Write" (ByVal Config As Short) As Integer

    'Modem
    Public Declare Unicode Function TX25_Modem_X_Setup Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Modem_X_Setup" () As Integer
    ''' <summary>
    ''' Takes the port and baud rate; Modem_X_Status then reports through three ByRef Integers.
    ''' </summary>
    Public Declare Unicode Function TX25_Modem_X_Start Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Modem_X_Start" (ByVal ComPOrt As Integer, ByVal Baudrate As Integer) As Integer
    Public Declare Unicode Function TX25_Modem_X_Status Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Modem_X_Status" (ByRef Status As Integer, ByRef Block As Integer, ByRef Count As Integer) As Integer
    Public Declare Unicode Function TX25_Modem_X_Stop Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Modem_X_Stop" () As Integer

    ' Mouse
    Public Declare Unicode Sub TX25_Mouse_Hide Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Mouse_Hide" ()
    ''' <summary>
    ''' Both mouse entries are declared as Sub, so any value the native functions return is ignored.
    ''' </summary>
    Public Declare Unicode Sub TX25_Mouse_Show Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Mouse_Show" ()

    ''' <summary>
    ''' Data is ByRef, so one call can both supply a value and receive one back; ReadWrite and
    ''' Address go by value.
    ''' </summary>
    Public Declare Unicode Function TX25_FPGA_Control Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "FPGA_Control" (ByVal ReadWrite As Integer, ByVal Address As Integer, ByRef Data As Integer) As Integer
    ''' <summary>
    ''' HighLow is passed as a plain Integer.
    ''' </summary>
    Public Declare Unicode Function TX25_FPGA_CS Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "FPGA_CS" (ByVal HighLow As Integer) As Integer

#End Region

    ''' <summary>
    ''' Shared module-level String; it is Nothing until some code assigns it.
    ''' </summary>
    Public FPGAFilename As String

#Region " Time API "

    ''' <summary>
    ''' The empty body is never run: DllImport routes the call to the coredll export. The Long is
    ''' ByRef so the 64-bit counter is written into the caller's variable, and the Integer result is
    ''' the Win32 BOOL, nonzero on success.
    ''' </summary>
    <DllImport("CoreDll.dll", EntryPoint:="QueryPerformanceCounter")> _
    Public Function TX25_QueryPerformanceCounter(ByRef lpPerformanceCount As Long) As Integer
    End Function

#End Region

#Region " Window Operations "

    ''' <summary>
    ''' SW_HIDE and SW_SHOW are the standard Win32 ShowWindow commands; with no As clause they take
    ''' the type of their literals, Integer.
    ''' </summary>
    Public Const SW_HIDE = 0
    Public Const SW_SHOW = 1
    Public Const GW_CHILD = 5

    ''' <summary>
    ''' Returns the window handle as IntPtr, or zero when no top-level window matches the class and
    ''' title given.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="FindWindow")> _
    Public Function TX25_FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Parent and child-after handles are Integer here rather than IntPtr, matching the Integer
    ''' fields hWndTmp and hWndChild, so an IntPtr from TX25_FindWindow must be converted first, for
    ''' example with ToInt32.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="FindWindowEx")> _
    Public Function TX25_FindWindowEx(ByVal hWnd1 As Integer, ByVal hWnd2 As Integer, ByVal lpsz1 As String, ByVal lpsz2 As String) As IntPtr
    End Function

    ''' <summary>
    ''' visible takes SW_HIDE or SW_SHOW; the Win32 result is nonzero when the window was visible
    ''' before the call.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="ShowWindow")> _
    Public Function TX25_ShowWindow(ByVal hWnd As IntPtr, ByVal visible As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Both are shared Integer handles visible to all code, so one caller can store a handle that
    ''' another later uses.
    ''' </summary>
    Public hWndTmp, hWndChild As Integer
#End Region

#Region " Message Queue "
    ''' <summary>
    ''' Status is a ByRef output written by the native side; Stop and Status below take no
    ''' arguments.
    ''' </summary>
    Public Declare Unicode Function TX25_MessageQueue_Start Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "MessageQueue_Start" (ByRef Status As Integer) As Integer
    Public Declare Unicode Function TX25_MessageQueue_Stop Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "MessageQueue_Stop" () As Integer
    Public Declare Unicode Function TX25_MessageQueue_Status Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "MessageQueue_Status" () As Integer

    ''' <summary>
    ''' Consecutive values 0 to 15, declared As Long (64-bit), so passing one to an Integer
    ''' parameter needs a narrowing conversion, which Option Strict On would flag.
    ''' </summary>
    Public Const NOTIFICATION_EVENT_NONE As Long = 0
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

#End Region

#Region "IOCTL"
    ''' <summary>
    ''' Six parameterless queries, one per device, each returning an Integer.
    ''' </summary>
    Public Declare Unicode Function TX25_Get_Device_LPT1 Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Get_Device_LPT1" () As Integer
    Public Declare Unicode Function TX25_Get_Device_DSK1 Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Get_Device_DSK1" () As Integer
    Public Declare Unicode Function TX25_Get_Device_SD_CARD Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Get_Device_SD_CARD" () As Integer
    Public Declare Unicode Function TX25_Get_Device_USB_DISK Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Get_Device_USB_DISK" () As Integer
    Public Declare Unicode Function TX25_Get_Device_FTDI Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Get_Device_FTDI" () As Integer
    Public Declare Unicode Function TX25_Get_Device_Keyboard Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "Get_Device_Keyboard" () As Integer
#End Region

#Region "BST"

    ''' <summary>
    ''' These return Boolean, marshalled by default as a 4-byte Win32 BOOL like the RTC functions.
    ''' </summary>
    Public Declare Unicode Function TX25_BST_EnableActiveSync Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "BST_EnableActiveSync" () As Boolean
    Public Declare Unicode Function TX25_BST_DisableActiveSync Lib "\SDMemory\ADP400\TX25_RFM340-DLL.DLL" Alias "BST_DisableActiveSync" () As Boolean

#End Region

End Module

#End Region
