' Gathers the instrument program's shared state and general helpers in one module: storage paths,
' bit-flag and enum values, the global database objects, fonts, brushes and 7-segment digit
' bitmaps, plus routines that draw screen furniture and text, format readings, print results line
' by line, open USB serial devices, serve a one-client TCP command link, read RFID tags, check
' user rights and back up settings. Most routines read and write these module-level objects
' directly, so config, methods, users and the device handles must be loaded before the drawing,
' printing or login helpers run. Printed text passes through sendstringtoprinter, which turns the
' two-character sequences \r and \n into control bytes and routes the result by printer number.
' init7segbitmaps must run before any 7-segment array is drawn, and TCPServerStart must run before
' the TCP read and write helpers can find a client.
Imports O2S.Components.PDF4NET.Compact
Imports O2S.Components.PDF4NET.Compact.Fonts
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Security.Cryptography
Imports System.Drawing.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.CompilerServices
Imports System.Security.Permissions
Imports System.Security

Module globals

    ''' <summary>
    ''' Storage roots on the card. dbPath ends with a backslash so backupsettings and
    ''' backuprestoresettings can append a backup folder name directly; its subfolders are what the
    ''' backup list shows.
    ''' </summary>
    Public Const appPath As String = "\SDMemory\ADP400\"
    Public Const instrSerNoPrefix As String = "PA"
    Public Const instrSerNoPrefixOld As String = "PX"
    Public Const dbPath As String = "\SDMemory\ADP400\Databases\"
    Public Const userPath As String = "\SDMemory\ADP400\User\"
    Public selectedlanguageinlocal As String = "english"


    Public measurementdisplayactive As Boolean = False

    ''' <summary>
    ''' Flag values for the CoreDll mouse_event call: left button down and left button up, passed as
    ''' dwFlags to synthesise a tap.
    ''' </summary>
    Public Const MOUSEEVENTF_LEFTDOWN = &H2
    Public Const MOUSEEVENTF_LEFTUP = &H4
    Public Declare Sub mouse_event Lib "CoreDll.dll" (ByVal dwFlags As Long, ByVal dx As Long, ByVal dy As Long, ByVal cButtons As Long, ByVal dwExtraInfo As Long)

    ''' <summary>
    ''' Synthesises a key event through CoreDll; bVk is the virtual-key code and dwFlags selects
    ''' press or release.
    ''' </summary>
    Public Declare Function keybd_event Lib "CoreDll.dll" Alias "keybd_event" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer) As Boolean

    Public autopoweron As Boolean = False
    Public Const USERFID As Boolean = True

#Region "QuickListClass"

    ''' <summary>
    ''' Quick-list state shared through the module: listvalues holds the entries, listtitle the
    ''' heading and listcurpos the current position.
    ''' </summary>
    Public listcurpos As Integer     'Also Used by database input code
    Public listvalues As New ArrayList
    Public listtitle As String

#End Region

#Region "NoComplicationNameValuePairDisplay"

    ''' <summary>
    ''' Fixed x positions in pixels for name/value layouts, so columns line up across the screens
    ''' that share them.
    ''' </summary>
    Friend Const C_Left As Integer = 60
    Friend Const V_Left As Integer = 400
    Friend Const S_Left As Integer = 85

#End Region

#Region "Menu Types"


    Public menus As New classmenu

    ''' <summary>
    ''' Indexes into a menu setup record: titles at 0, item count at 1, items from 2 and flags at
    ''' 12.
    ''' </summary>
    Public Const MENUSETUP_TITLES As Byte = 0
    Public Const MENUSETUP_NOOFITEMS As Byte = 1
    Public Const MENUSETUP_ITEMS As Byte = 2
    Public Const MENUSETUP_FLAGS As Byte = 12

    ''' <summary>
    ''' Menu item flags are distinct bits (1, 2, 4), so they can be combined with Or and tested with
    ''' And; Menuentryflag1 reuses the quick-select and disabled bits.
    ''' </summary>
    Public Const MENU_FLAGS_NONE As Integer = 0
    Public Const MENU_FLAGS_VALUE As Integer = 1
    Public Const MENU_FLAGS_QUICKSEL As Integer = 2
    Public Const MENU_FLAGS_DISABLED As Integer = 4


#End Region


#Region "Quick List Stuff"

    Public alist As New classalist
    ''' <summary>
    ''' Result codes of a quick-list interaction: nothing yet, quit, an item chosen, or an item
    ''' held.
    ''' </summary>
    Public Const LIST_ACTION_NONE As Integer = 0
    Public Const LIST_ACTION_QUIT As Integer = 1
    Public Const LIST_ACTION_SELECTED As Integer = 2
    Public Const LIST_ACTION_HELD As Integer = 3

#End Region


#Region "Peltier Constants"

    ''' <summary>
    ''' Upper bounds on the number of scale records and temperature-coefficient records.
    ''' </summary>
    Public Const MAXSCALES As Integer = 100
    Public Const MAXTCS As Integer = 100

#End Region


#Region "Limits Constants"
    Public Const MAXLIMITS As Integer = 3
#End Region


#Region "Users Constants"
    ''' <summary>
    ''' Capacity limits for user records and user types, and the count of preset users.
    ''' </summary>
    Public Const MAXUSERS As Integer = 500
    Public Const MAXUSERTYPES As Integer = 50
    Public Const NOOFPRESETUSERS As Integer = 5

#End Region


#Region "Line Feed Code"
    ''' <summary>
    ''' Key and event bits, each a distinct power of two, so one action value can carry several and
    ''' be tested with And. togglesetting reads SOFTC as "step down", and selectprinter compares
    ''' msgpopup results with SOFTFTDIEMPTY, SOFTFTDISINGLE and SOFTD.
    ''' </summary>
    Public Const SOFTA As Integer = &H1
    Public Const SOFTB As Integer = &H2
    Public Const SOFTC As Integer = &H4
    Public Const SOFTD As Integer = &H8
    Public Const SOFTRFID As Integer = &H40
    Public Const SOFTTICK As Integer = &H80
    Public Const SOFTFTDIEMPTY As Integer = &H100
    Public Const SOFTFTDISINGLE As Integer = &H200

    ''' <summary>
    ''' Bits reported when a USB memory stick is connected or removed; they sit above the &amp;H100
    ''' and &amp;H200 bits so all of them can share one action value.
    ''' </summary>
    Public Const SOFTUSBMEMORYSTICKCONNECT As Integer = &H400
    Public Const SOFTUSBMEMORYSTICKDISCONNECT As Integer = &H800

    Public Const TAB As Integer = &H9
    ''' <summary>
    ''' Byte switches. getBatchData compares config.glp.batch with OFF, and selectprinter writes OFF
    ''' to printersetting when no printer was added.
    ''' </summary>
    Public Const OFF As Byte = 0
    Public Const ON_ As Byte = 1
#End Region


    Public Const PASSWORDENTRY_QUIT As Byte = 0
    Public Const PASSWORDENTRY_ENTER As Byte = 1
    Public Const PASSWORDENTRY_CHANGE As Byte = 2

    Public Const METHOD_NORMAL As Byte = 0
    Public Const METHOD_SPAN As Byte = 1
    Public Const METHOD_USERS As Byte = 2

    Public Const DBLQUOTE As String = ChrW(34)


    ''' <summary>
    ''' Login level codes 0 to 4. The USERTYPE_ values use the same numbers, with 0 meaning no
    ''' rights instead of not logged in.
    ''' </summary>
    Public Const USER_NOTLOGGEDIN As Byte = 0
    Public Const USER_ENGINEER As Byte = 1
    Public Const USER_ADMIN As Byte = 2
    Public Const USER_CALIB As Byte = 3
    Public Const USER_OPERATOR As Byte = 4

    Public Const USERTYPE_NORIGHTS As Byte = 0
    Public Const USERTYPE_ENGINEER As Byte = 1
    Public Const USERTYPE_ADMIN As Byte = 2
    Public Const USERTYPE_CALIB As Byte = 3
    Public Const USERTYPE_OPERATOR As Byte = 4

#Region "Databases"
    ' * * * * * * * * * * * * * * * * * * * * * * * *
    ' DATABASES AND CLASSES
    ' The following databases and instances of 
    ' relevant classes have global scope

    Public software As New classsoftware              ' Saves software information and resets
    Public instrument As New classinstrument          ' Data for the particular instruments
    Public numin As New classnumin                    ' Number Entry Class
    Public datetimein As New classdatetimein
    Public alphain As New classalphain                ' Alpha Entry Class
    Public lang As New structlang                     ' Holds the current language data
    Public msgpopup As New classmsgpopup
    Public config As New classconfig                  ' Hold the current configuration of the instrument
    Public methods As New classmethods                ' Global database to save the method details (current batch to work on)
    Public scales As New classscales                  ' Global database to save the calibration details for wavelength scales
    Public tcs As New classtcs                        ' Global database to save the Temperature coefficient data
    Public users As New classusers                    ' Stores information about the provided users

    ''' <summary>
    ''' syslog and lastloggederror are two instances of the same log class; backuprestoresettings
    ''' adds its restore and delete entries to syslog.
    ''' </summary>
    Public syslog As New classsyslog
    Public lastloggederror As New classsyslog
    Public ipaddressin As New classipaddressin

    Public maintenance As New classMaintenance
    Public userauthenticator As New classUserAuthenticator
    ''' <summary>
    ''' selectsettemp writes the set temperature of this object directly.
    ''' </summary>
    Public methodtoedit As New classmethods.classmethod ' Holds the parameters that comprise of the method
    ''' <summary>
    ''' Last numeric batch value accepted. getBatchData offers it, or it plus one, as the next
    ''' default and stores each accepted entry back here.
    ''' </summary>
    Public lastbatch As Integer

    ' * * * * * * * * * * * * * * * * * * * * * * * *
#End Region


#Region "Power LED Constants"
    Public Const POWER_LED_OFF As Byte = 0
    Public Const POWER_LED_GREEN As Byte = 1
    Public Const POWER_LED_RED As Byte = 2
    Public Const POWER_LED_YELLOW As Byte = 3
#End Region

#Region "Yes No Constants"
    Public Const NO As Byte = 0
    Public Const YES As Byte = 1
#End Region


#Region "Global Fonts"


    ''' <summary>
    ''' Normal and narrow face-name pairs for three script groups. stdfontface and stdnarrowfontface
    ''' start on the first pair, and drawprogress compares stdfont.Name with stdwestfontface to
    ''' choose between the small font and stdfont.
    ''' </summary>
    Public stdwestfontface As String = "Tahoma"
    Public stdwestnarrowfontface As String = "Arial Narrow"

    Public stdchinfontface As String = "MS Hei"
    Public stdchinnarrowfontface As String = "MS Hei"

    Public stdkorefontface As String = "Malgun Gothic"
    Public stdkorenarrowfontface As String = "Malgun Gothic"

    ''' <summary>
    ''' These Font objects are built once, when the module initialises, from stdwestfontface.
    ''' Assigning a new face name later does not rebuild them; only replacing the Font variables
    ''' changes what is drawn.
    ''' </summary>
    Public stdfontitalic As New Font(stdwestfontface, 15, FontStyle.Italic)

    Public stdfontface As String = stdwestfontface
    Public stdnarrowfontface As String = stdwestnarrowfontface

    Public stdsmallfontnotbold As New Font(stdwestfontface, 9, FontStyle.Regular)
    Public stdsmallfont As New Font(stdwestfontface, 9, FontStyle.Bold)
    Public stdsmallnarrowfont As New Font(stdwestnarrowfontface, 12, FontStyle.Bold)
    Public stdnarrowfont As New Font(stdwestnarrowfontface, 15, FontStyle.Bold)

    Public stdfont As New Font(stdwestfontface, 15, FontStyle.Regular)
    Public stdfontbold As New Font(stdwestfontface, 15, FontStyle.Bold)

#End Region


#Region "Global Colours"

    ''' <summary>
    ''' Base screen background. layoutstdobjection, drawPopupPicBox and drawPopupMessage use it when
    ''' they run.
    ''' </summary>
    Public backgroundcolour As Color = COLOUR_PALETTE_GOOSEGREY

    Public stdbrush As New SolidBrush(Color.White)


    ''' <summary>
    ''' Colour for disabled items; the matching brush and pen are built from it at module
    ''' initialisation.
    ''' </summary>
    Public disabledcolor As Color = Color.FromArgb(176, 176, 248)
    Public stddisabledbrush As New SolidBrush(disabledcolor)

    ''' <summary>
    ''' Color is a value type, so stdinvbrush and stdpeninv copy backgroundcolour at module
    ''' initialisation; reassigning backgroundcolour later does not change them.
    ''' </summary>
    Public stdinvbrush As New SolidBrush(backgroundcolour)

    Public stdpen As New Pen(Color.Black)
    Public stdpeninv As New Pen(backgroundcolour)
    Public stddisabledpen As New Pen(disabledcolor)

#End Region


#Region "Global Drawing Constants"

    ''' <summary>
    ''' Screen geometry in pixels: 480 by 272 with 37-pixel header and footer bands.
    ''' layoutstdobjection places the soft keys at y = 272 - 37 = 235, and drawmenuframe fills both
    ''' bands 4 pixels deeper than these heights.
    ''' </summary>
    Public headerheight As Integer = 37
    Public screenwidth As Integer = 480
    Public screenheight As Integer = 272
    Public footerheight As Integer = 37

    Public Const softkeywidthcorrection As Integer = 3

    Public stdfontlangyoffset As Integer = 0    ' Standard language constants relative to 0 x y offset

    ' A temporary bitmap to hold the global header information
    ' This is used to make it easy to update the header information
    ' and to add and remove sections of information as required
    Public headershowusericon As Boolean = False
    ''' <summary>
    ''' Header status strip. headerinfobitmap is half the screen wide (480 \ 2 = 240) and one header
    ''' high, and headerinfographic draws into it. headerinfowidth is a running x cursor that
    ''' drawHeaderUserLoggedIn, drawHeaderPeltierData and drawHeaderTime each advance past the block
    ''' they drew, so calling them in sequence lays the blocks side by side.
    ''' </summary>
    Public headerinfoupdated As Boolean = False
    Public headerinfowidth As Integer = 0
    Public headerinfobitmap As New Bitmap(480 \ 2, headerheight)
    Public headerinfographic As Graphics = Graphics.FromImage(headerinfobitmap)

    Public globalheadercolour As Color = COLOUR_HEADER_DANGER

#End Region


#Region "Global Bitmaps"

    ' Both small and large 7segments have three different colours 
    ' on blue
    ' on mid grey
    ' on light grey

    Public bm7seglargeblueonwhite(13) As Bitmap
    ''' <summary>
    ''' Each array has slots 0 to 13. init7segbitmaps fills 0 to 9 with digits, 10 with minus, 11
    ''' with blank and 12 with the decimal point, so a digit value indexes its own bitmap; slot 13
    ''' stays Nothing.
    ''' </summary>
    Public bm7seglargeblueonmid(13) As Bitmap
    Public bm7seglargemidonmid(13) As Bitmap
    Public bm7seglargemidonwhite(13) As Bitmap

    Public bm7segsmallblueonwhite(13) As Bitmap
    Public bm7segsmallblueonmid(13) As Bitmap
    Public bm7segsmallmidonmid(13) As Bitmap
    Public bm7segsmallmidonwhite(13) As Bitmap

#End Region

    ''' <summary>
    ''' Single-client TCP link. The connection timer polls every 500 ms and accepts a waiting client
    ''' only while mytcpclient is Nothing. The timeout timer closes the client after 10 s without
    ''' traffic, and each TCP read or write restarts it when tcpservertimertimeoutenabled is True.
    ''' </summary>
    Public tcpserver As TcpListener
    Public WithEvents tcpservertimercheckconnection As New System.Windows.Forms.Timer
    Public mytcpclient As TcpClient
    Public mytcpstream As NetworkStream
    Public tcpservertimertimeoutenabled As Boolean = True
    Public WithEvents tcpservertimertimeout As New System.Windows.Forms.Timer


    Public pclseta4 As Byte() = {27, &H26, &H6C, &H32, &H36, &H41}
    ''' <summary>
    ''' Stream and client for the network printer. sendstringtoprinter writes to the stream for
    ''' printer number 4, and only while the client reports a connection.
    ''' </summary>
    Public NetworkPrintedStream As NetworkStream
    Public NetworkPrinterPort As TcpClient

    ''' <summary>
    ''' Objects for the RFM link: a TCP client, a process handle and the CSV collection.
    ''' print24columndata queries rfmcollectdata when deciding whether to print the POL line.
    ''' </summary>
    Public rfmtcpclient As New TcpClient
    Public process_remotedisp As Process
    Public rfmcollectdata As New classRFMCSVDataCollection
    '*******Holds the CSV data that the RFM app is sending (might not be the selected data)

    Public ComRFID As SerialPort   '******SOM2 and 3
    ''' <summary>
    ''' TestPort recreates this port on every call and sets it to Nothing afterwards.
    ''' </summary>
    Private testcomport As New SerialPort
    ''' <summary>
    ''' Rolling receive buffer for RFID_Com_Status, never longer than 16 characters. A complete tag
    ''' frame is 16 characters that start with byte 2 and end with byte 3.
    ''' </summary>
    Private rfid_com_buffer As String = ""

    Public Const PORTCOMMAND_TCP As String = "TCP"
    Public Const PORTCOMMAND_USB As String = "USB"
    Public Const PORTCOMMAND_USBSERIAL As String = "USBSERIAL"


    ''' <summary>
    ''' Converts .NET's Sunday-first day numbering to a Monday-first index, Monday 0 through Sunday
    ''' 6. For example DayOfWeek.Wednesday (3 in .NET) returns 2, and Sunday (0 in .NET) returns 6.
    ''' </summary>
    Public Function DayOfWeekUK(ByVal dayoftheweek As System.DayOfWeek) As Integer
        Select Case dayoftheweek
            Case System.DayOfWeek.Monday
                Return 0
            Case System.DayOfWeek.Tuesday
                Return 1
            Case System.DayOfWeek.Wednesday
                Return 2
            Case System.DayOfWeek.Thursday
                Return 3
            Case System.DayOfWeek.Friday
                Return 4
            Case System.DayOfWeek.Saturday
                Return 5
            Case Else ' Sunday
                Return 6
        End Select
    End Function

    ''' <summary>
    ''' Discards queued tag data by calling RFID_Read repeatedly while RFID_Status reports something
    ''' waiting, so the next read starts from a fresh tag.
    ''' </summary>
    Public Sub rfidpurge()
        Dim d(15) As Byte
        Do While RFID_Status()
            RFID_Read(17, d)
        Loop
    End Sub

    ''' <summary>
    ''' Loads the eight 7-segment bitmap sets from resources into the global arrays: large and
    ''' small, each in four colour combinations. It must run before any code draws from these
    ''' arrays, otherwise their slots are Nothing. Every set uses the same index layout, so a value
    ''' drawn in one colour can be redrawn in another by switching arrays only.
    ''' </summary>
    Public Sub init7segbitmaps()

        bm7seglargeblueonwhite(0) = My.Resources.Res_7_Segment.fbw0
        bm7seglargeblueonwhite(1) = My.Resources.Res_7_Segment.fbw1
        bm7seglargeblueonwhite(2) = My.Resources.Res_7_Segment.fbw2
        bm7seglargeblueonwhite(3) = My.Resources.Res_7_Segment.fbw3
        bm7seglargeblueonwhite(4) = My.Resources.Res_7_Segment.fbw4
        bm7seglargeblueonwhite(5) = My.Resources.Res_7_Segment.fbw5
        bm7seglargeblueonwhite(6) = My.Resources.Res_7_Segment.fbw6
        bm7seglargeblueonwhite(7) = My.Resources.Res_7_Segment.fbw7
        bm7seglargeblueonwhite(8) = My.Resources.Res_7_Segment.fbw8
        bm7seglargeblueonwhite(9) = My.Resources.Res_7_Segment.fbw9
        bm7seglargeblueonwhite(10) = My.Resources.Res_7_Segment.fbwminus
        bm7seglargeblueonwhite(11) = My.Resources.Res_7_Segment.fbwblank
        bm7seglargeblueonwhite(12) = My.Resources.Res_7_Segment.fbwdot

        bm7segsmallblueonwhite(0) = My.Resources.Res_7_Segment.sbw0
        bm7segsmallblueonwhite(1) = My.Resources.Res_7_Segment.sbw1
        bm7segsmallblueonwhite(2) = My.Resources.Res_7_Segment.sbw2
        bm7segsmallblueonwhite(3) = My.Resources.Res_7_Segment.sbw3
        bm7segsmallblueonwhite(4) = My.Resources.Res_7_Segment.sbw4
        bm7segsmallblueonwhite(5) = My.Resources.Res_7_Segment.sbw5
        bm7segsmallblueonwhite(6) = My.Resources.Res_7_Segment.sbw6
        bm7segsmallblueonwhite(7) = My.Resources.Res_7_Segment.sbw7
        bm7segsmallblueonwhite(8) = My.Resources.Res_7_Segment.sbw8
        bm7segsmallblueonwhite(9) = My.Resources.Res_7_Segment.sbw9
        bm7segsmallblueonwhite(10) = My.Resources.Res_7_Segment.sbwminus
        bm7segsmallblueonwhite(11) = My.Resources.Res_7_Segment.sbwblank
        bm7segsmallblueonwhite(12) = My.Resources.Res_7_Segment.sbwdot

        bm7seglargeblueonmid(0) = My.Resources.Res_7_Segment.fbd0
        bm7seglargeblueonmid(1) = My.Resources.Res_7_Segment.fbd1
        bm7seglargeblueonmid(2) = My.Resources.Res_7_Segment.fbd2
        bm7seglargeblueonmid(3) = My.Resources.Res_7_Segment.fbd3
        bm7seglargeblueonmid(4) = My.Resources.Res_7_Segment.fbd4
        bm7seglargeblueonmid(5) = My.Resources.Res_7_Segment.fbd5
        bm7seglargeblueonmid(6) = My.Resources.Res_7_Segment.fbd6
        bm7seglargeblueonmid(7) = My.Resources.Res_7_Segment.fbd7
        bm7seglargeblueonmid(8) = My.Resources.Res_7_Segment.fbd8
        bm7seglargeblueonmid(9) = My.Resources.Res_7_Segment.fbd9
        bm7seglargeblueonmid(10) = My.Resources.Res_7_Segment.fbdminus
        bm7seglargeblueonmid(11) = My.Resources.Res_7_Segment.fbdblank
        bm7seglargeblueonmid(12) = My.Resources.Res_7_Segment.fbddot

        bm7seglargemidonwhite(0) = My.Resources.Res_7_Segment.fdw0
        bm7seglargemidonwhite(1) = My.Resources.Res_7_Segment.fdw1
        bm7seglargemidonwhite(2) = My.Resources.Res_7_Segment.fdw2
        bm7seglargemidonwhite(3) = My.Resources.Res_7_Segment.fdw3
        bm7seglargemidonwhite(4) = My.Resources.Res_7_Segment.fdw4
        bm7seglargemidonwhite(5) = My.Resources.Res_7_Segment.fdw5
        bm7seglargemidonwhite(6) = My.Resources.Res_7_Segment.fdw6
        bm7seglargemidonwhite(7) = My.Resources.Res_7_Segment.fdw7
        bm7seglargemidonwhite(8) = My.Resources.Res_7_Segment.fdw8
        bm7seglargemidonwhite(9) = My.Resources.Res_7_Segment.fdw9
        bm7seglargemidonwhite(10) = My.Resources.Res_7_Segment.fdwminus
        bm7seglargemidonwhite(11) = My.Resources.Res_7_Segment.fdwblank
        bm7seglargemidonwhite(12) = My.Resources.Res_7_Segment.fdwdot

        bm7seglargemidonmid(0) = My.Resources.Res_7_Segment.fdd0
        bm7seglargemidonmid(1) = My.Resources.Res_7_Segment.fdd1
        bm7seglargemidonmid(2) = My.Resources.Res_7_Segment.fdd2
        bm7seglargemidonmid(3) = My.Resources.Res_7_Segment.fdd3
        bm7seglargemidonmid(4) = My.Resources.Res_7_Segment.fdd4
        bm7seglargemidonmid(5) = My.Resources.Res_7_Segment.fdd5
        bm7seglargemidonmid(6) = My.Resources.Res_7_Segment.fdd6
        bm7seglargemidonmid(7) = My.Resources.Res_7_Segment.fdd7
        bm7seglargemidonmid(8) = My.Resources.Res_7_Segment.fdd8
        bm7seglargemidonmid(9) = My.Resources.Res_7_Segment.fdd9
        bm7seglargemidonmid(10) = My.Resources.Res_7_Segment.fddminus
        bm7seglargemidonmid(11) = My.Resources.Res_7_Segment.fddblank
        bm7seglargemidonmid(12) = My.Resources.Res_7_Segment.fdddot


        'Is Bm7segsmallmidonwhite is assigned to bm7segmidonblue then the recreated image
        'is mostly light blue
        bm7segsmallmidonwhite(0) = My.Resources.Res_7_Segment.sdw0
        bm7segsmallmidonwhite(1) = My.Resources.Res_7_Segment.sdw1
        bm7segsmallmidonwhite(2) = My.Resources.Res_7_Segment.sdw2
        bm7segsmallmidonwhite(3) = My.Resources.Res_7_Segment.sdw3
        bm7segsmallmidonwhite(4) = My.Resources.Res_7_Segment.sdw4
        bm7segsmallmidonwhite(5) = My.Resources.Res_7_Segment.sdw5
        bm7segsmallmidonwhite(6) = My.Resources.Res_7_Segment.sdw6
        bm7segsmallmidonwhite(7) = My.Resources.Res_7_Segment.sdw7
        bm7segsmallmidonwhite(8) = My.Resources.Res_7_Segment.sdw8
        bm7segsmallmidonwhite(9) = My.Resources.Res_7_Segment.sdw9
        bm7segsmallmidonwhite(10) = My.Resources.Res_7_Segment.sdwminus
        bm7segsmallmidonwhite(11) = My.Resources.Res_7_Segment.sdwblank
        bm7segsmallmidonwhite(12) = My.Resources.Res_7_Segment.sdwdot

        bm7segsmallblueonmid(0) = My.Resources.Res_7_Segment.sbd0
        bm7segsmallblueonmid(1) = My.Resources.Res_7_Segment.sbd1
        bm7segsmallblueonmid(2) = My.Resources.Res_7_Segment.sbd2
        bm7segsmallblueonmid(3) = My.Resources.Res_7_Segment.sbd3
        bm7segsmallblueonmid(4) = My.Resources.Res_7_Segment.sbd4
        bm7segsmallblueonmid(5) = My.Resources.Res_7_Segment.sbd5
        bm7segsmallblueonmid(6) = My.Resources.Res_7_Segment.sbd6
        bm7segsmallblueonmid(7) = My.Resources.Res_7_Segment.sbd7
        bm7segsmallblueonmid(8) = My.Resources.Res_7_Segment.sbd8
        bm7segsmallblueonmid(9) = My.Resources.Res_7_Segment.sbd9
        bm7segsmallblueonmid(10) = My.Resources.Res_7_Segment.sbdminus
        bm7segsmallblueonmid(11) = My.Resources.Res_7_Segment.sbdblank
        bm7segsmallblueonmid(12) = My.Resources.Res_7_Segment.sbddot


        bm7segsmallmidonmid(0) = My.Resources.Res_7_Segment.sdd0
        bm7segsmallmidonmid(1) = My.Resources.Res_7_Segment.sdd1
        bm7segsmallmidonmid(2) = My.Resources.Res_7_Segment.sdd2
        bm7segsmallmidonmid(3) = My.Resources.Res_7_Segment.sdd3
        bm7segsmallmidonmid(4) = My.Resources.Res_7_Segment.sdd4
        bm7segsmallmidonmid(5) = My.Resources.Res_7_Segment.sdd5
        bm7segsmallmidonmid(6) = My.Resources.Res_7_Segment.sdd6
        bm7segsmallmidonmid(7) = My.Resources.Res_7_Segment.sdd7
        bm7segsmallmidonmid(8) = My.Resources.Res_7_Segment.sdd8
        bm7segsmallmidonmid(9) = My.Resources.Res_7_Segment.sdd9
        bm7segsmallmidonmid(10) = My.Resources.Res_7_Segment.sddminus
        bm7segsmallmidonmid(11) = My.Resources.Res_7_Segment.sddblank
        bm7segsmallmidonmid(12) = My.Resources.Res_7_Segment.sdddot

    End Sub

    ''' <summary>
    ''' Button position choices for drawbutton's optional argument.
    ''' </summary>
    Public Enum enumButtonTypes
        left
        middleleft
        middleright
        right
    End Enum

    'config.record.mode
    Public Enum enumrecordmode
        ''' <summary>
        ''' statistics (4) is the mode getBatchData tests for; in that mode batch data is requested
        ''' only before the first statistics result.
        ''' </summary>
        immediate = 1
        auto = 2
        both = 3
        statistics = 4
        multi = 5
    End Enum
    ''' <summary>
    ''' These enums chain their values to enumrecordmode: onewhendisplayed and datalogger5min equal
    ''' auto (2), and crmsingle equals off (0).
    ''' </summary>
    Public Enum enumrecordingmode
        off = 0
        onewhendisplayed = enumrecordmode.auto
    End Enum
    Public Enum enumDataModes
        crmsingle = enumrecordingmode.off
        datalogger5min = enumrecordingmode.onewhendisplayed
    End Enum
    'config.record.printer
    Public Enum enumOutputDevices As Byte
        ''' <summary>
        ''' pdffile is 3, while sendstringtoprinter acts only on printer numbers 1, 2 and 4; a
        ''' printer value of 3 sends nothing through it, and that call returns True.
        ''' </summary>
        none = 0
        pdffile = 3
    End Enum
    ''' <summary>
    ''' Mirrors enumOutputDevices, so either name maps to the same number.
    ''' </summary>
    Public Enum enumprinttype As Byte
        none = enumOutputDevices.none
        pdf = enumOutputDevices.pdffile
    End Enum
    'config.record.limsdest, limsformat
    Public Enum enumexportdest
        ''' <summary>
        ''' Destination codes for exported data; enumfileformat gives the matching format codes.
        ''' </summary>
        usbserial = 0
        tcpip = 1
        usbdisk = 2
    End Enum
    Public Enum enumfileformat
        csv = 1
        xml = 2
    End Enum
    Public Enum enumglpbatchmode
        ''' <summary>
        ''' Equals globals.OFF (0), the value for which getBatchData sets the batch to "-".
        ''' </summary>
        off = globals.OFF
    End Enum
    'config.disp.configuration is user 0 or factory 1: this bench instrument is never handheld
    Public Enum enumdispconfig
        handheld = 2
    End Enum
    'method stability.mode
    Public Enum enumstabilities As Byte
        ''' <summary>
        ''' Both this and enummethodstabmode.standard take the stability class's STABNONE value, so
        ''' manual and standard compare equal.
        ''' </summary>
        manual = classmethods.classmethod.classstability.STABNONE
    End Enum
    Public Enum enummethodstabmode As Byte
        standard = classmethods.classmethod.classstability.STABNONE
    End Enum
    'polsensor.autozero
    Public Enum enumAutoZeroPol
        apply = 2
    End Enum
    Public Enum enumyesno
        no = 0
    End Enum
    'lang.keyrefs() indexes, as the other screens use them: 1 quit (soft key A), 5 print (the
    'calibration report's soft key D), 16 OK, 22 next page
    Public Enum enumFunctionKey
        right = 1
        enter = 5
    End Enum
    Public Enum enumKeyRefs
        KeyMore = 22
        KeyOK = 16
    End Enum
    Public Enum keys_
        cancel = 1
    End Enum
    Public Enum dialogpics
        UNSAVED_MEASUREMENTS = 16
    End Enum
    'msgpopup.showdialog icon and result (soft keys A to D give 1, 2, 4, 8)
    Public Enum enumMsgStyles As Byte
        information = classmsgpopup.ICON_INFO
    End Enum
    Public Enum msgpopupresults
        ''' <summary>
        ''' Values follow the soft-key bits, with the third key giving 4 and the fourth 8.
        ''' backuprestoresettings shows "Quit,,Yes,No" and treats a result of 4 as yes.
        ''' </summary>
        yesbutton = 4
        yesandnotagainbutton = 8
    End Enum
    Public Enum actions
        ''' <summary>
        ''' Equals SOFTD (8), the fourth soft key.
        ''' </summary>
        soft4 = 8
    End Enum
    Public Enum enumMenuUIActions
        NothingFocused = classmenu.menuaction.none
    End Enum
    'menu item flags
    Public Enum Menuentryflag1
        ''' <summary>
        ''' Entry flags reuse the MENU_FLAGS_ bits: a plain entry has no bits, a button carries the
        ''' quick-select bit and a greyed entry carries the disabled bit.
        ''' </summary>
        stdentry = 0
        button = MENU_FLAGS_QUICKSEL
        grayout = MENU_FLAGS_DISABLED
    End Enum
    Public Enum MenuSetupMethodItembindices
        ''' <summary>
        ''' Positions of the entries in the method setup menu.
        ''' </summary>
        usemethods = 0
        hidenom = 1
        selectmeth = 2
        printmethodlist = 3
    End Enum
    'method scaleequation
    Public Class settings
        ''' <summary>
        ''' Each sensor name takes its value from the matching optics scale index, so a comparison
        ''' against either gives the same result.
        ''' </summary>
        Public Enum PolSensors
            sr = optics.SCALEI_SR
            con = optics.SCALEI_CON
            pu = optics.SCALEI_PU
            pi = optics.SCALEI_PI
            pc = optics.SCALEI_PC
            srm = optics.SCALEI_SRM
        End Enum
    End Class
    'config.temp.mode
    Public Class classsystemsettings
        Public Class classtemp
            Public Enum modes As Byte
                ''' <summary>
                ''' drawHeaderPeltierData treats config.temp.mode 0 (external) as temperature
                ''' control disabled and calculates control status only for other modes.
                ''' </summary>
                external = 0
                controlledtemp = 1
            End Enum
        End Class
    End Class
    ''' <summary>
    ''' Log entry type for configuration changes, exposed as a constant of the log class's enum.
    ''' </summary>
    Public Const sysLOG_CONFIG As classsyslog.types = classsyslog.types.LOGENTRY_CONFIG
    'numin start/end state 5: whole numbers, soft key B blank
    Public Const VK_5 As classnumin.states = classnumin.states.blank

    ''' <summary>
    ''' Draws loctext centred in the picture box. If the text is wider than the box, trimstring
    ''' shortens the local copy and appends ".", and the width it returns is used for centring. For
    ''' example, 80-pixel text in a 117-pixel box starts at x 18.5; the text sits one pixel above
    ''' the vertical centre.
    ''' </summary>
    Public Sub drawbutton(ByVal loctext As String, ByRef g As Graphics, ByVal locpicturebox As PictureBox, ByVal locfont As Font, ByVal locpen As Pen, ByVal locbrush As Brush, Optional ByVal buttontype As enumButtonTypes = enumButtonTypes.middleleft)
        Dim tSize As SizeF
        tSize = g.MeasureString(loctext, locfont)
        If tSize.Width > locpicturebox.Width Then tSize.Width = trimstring(g, locfont, loctext, ".", locpicturebox.Width)
        g.DrawString(loctext, locfont, locbrush, (locpicturebox.Width - tSize.Width) / 2, (locpicturebox.Height - tSize.Height) / 2 - 1)
    End Sub

    ''' <summary>
    ''' Two horizontal rules across the screen at the header edge, at y 37 and y 39, with a
    ''' one-pixel gap between them.
    ''' </summary>
    Friend Sub drawmenuheader(ByVal g As Graphics)
        g.DrawLine(stdpen, 0, headerheight, screenwidth, headerheight)
        g.DrawLine(stdpen, 0, headerheight + 2, screenwidth, headerheight + 2)
    End Sub

    ''' <summary>
    ''' Fills the header band (0 to 41) and the footer band (231 to 272) in the header background
    ''' colour. Both are 4 pixels taller than headerheight and footerheight; with screenheight 272
    ''' and footerheight 37 the footer starts at 272 - 37 - 4 = 231.
    ''' </summary>
    Friend Sub drawmenuframe(ByVal g As Graphics, Optional ByVal drawheader As Boolean = True)
        Using framebrush As New SolidBrush(COLOUR_HEADER_BACKGROUND)
            g.FillRectangle(framebrush, 0, 0, 480, headerheight + 4)  'Entire top box
            g.FillRectangle(framebrush, 0, screenheight - footerheight - 4, 480, footerheight + 4)
        End Using
    End Sub

    ''' <summary>
    ''' Steps a setting by one and wraps at the ends. An action with the SOFTC bit decrements and
    ''' any other action increments; a result past max becomes min, and one below min becomes max.
    ''' For example, with min 0 and max 3, stepping up from 3 gives 0 and stepping down from 0 gives
    ''' 3.
    ''' </summary>
    Friend Sub togglesetting(ByRef variable As VariantType, ByVal min As VariantType, ByVal max As VariantType, ByVal action As Integer)
        Dim tempint As Integer = variable
        If (action And SOFTC) <> 0 Then
            tempint -= 1
        Else
            tempint += 1
        End If
        If tempint > max Then
            tempint = min
        ElseIf tempint < min Then
            tempint = max
        End If
        variable = tempint
    End Sub

    ''' <summary>
    ''' Steps by stepchange with wrap-around, but first snaps a value that is off the step grid. The
    ''' snap direction comes from the left bit of menus.action, not from action: left rounds down
    ''' and anything else rounds up. With step 5, 12 becomes 10 or 15, and 15 with SOFTC becomes 10.
    ''' Because VB Mod keeps the sign of the dividend, a negative off-grid value is stepped rather
    ''' than snapped.
    ''' </summary>
    Friend Sub togglesetting(ByRef variable As Integer, ByVal min As Integer, ByVal max As Integer, ByVal action As Integer, ByVal stepchange As Integer)
        Dim tempint As Integer = variable
        If variable Mod stepchange > 0 Then
            If (menus.action And classmenu.menuaction.left) <> 0 Then
                tempint = Math.Floor(variable / stepchange) * stepchange
            Else
                tempint = Math.Ceiling(variable / stepchange) * stepchange
            End If

        Else
            If (action And SOFTC) <> 0 Then
                tempint -= stepchange
            Else
                tempint += stepchange
            End If
        End If
        ' Wrap after stepping: with min 0, max 100 and step 10, stepping up from 100 gives 110,
        ' which wraps to 0.
        If tempint > max Then
            tempint = min
        ElseIf tempint < min Then
            tempint = max
        End If
        variable = tempint
    End Sub

    ''' <summary>
    ''' Single version of the stepped toggle, with the same snap and wrap rules. Mod here is a
    ''' floating-point remainder, so whether a value counts as on the grid depends on Single
    ''' precision rather than exact decimal steps.
    ''' </summary>
    Friend Sub togglesetting(ByRef variable As Single, ByVal min As Single, ByVal max As Single, ByVal action As Integer, ByVal stepchange As Single)
        Dim tempint As Single = variable
        If variable Mod stepchange > 0 Then
            If (menus.action And classmenu.menuaction.left) <> 0 Then
                tempint = Math.Floor(variable / stepchange) * stepchange
            Else
                tempint = Math.Ceiling(variable / stepchange) * stepchange
            End If
        Else
            If (action And SOFTC) <> 0 Then
                tempint -= stepchange
            Else
                tempint += stepchange
            End If
        End If
        If tempint > max Then
            tempint = min
        ElseIf tempint < min Then
            tempint = max
        End If
        variable = tempint
    End Sub


    ''' <summary>
    ''' Gives a screen its standard frame: four soft-key boxes along the bottom, the header-info box
    ''' across the top, and the title label hidden. Each key is Abs((480 - 12) / 4) = 117 pixels
    ''' wide, placed at x 0, 121, 242 and 363, so the 4-pixel gaps end exactly at 480; all keys sit
    ''' at y 272 - 37 = 235.
    ''' </summary>
    Public Sub layoutstdobjection(ByRef objpicboxSoftA As PictureBox, ByRef objpicboxSoftB As PictureBox, ByRef objpicboxSoftC As PictureBox, ByRef objpicboxSoftD As PictureBox, ByRef objlabTitle As Label, ByRef objpicboxHeaderInfo As PictureBox)

        objpicboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY
        objpicboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY
        objpicboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY
        objpicboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY
        objlabTitle.BackColor = backgroundcolour
        objpicboxHeaderInfo.BackColor = backgroundcolour

        Dim tSize As New Size(Math.Abs((screenwidth - 12) / 4), footerheight)
        objpicboxSoftA.Size = tSize
        objpicboxSoftB.Size = tSize
        objpicboxSoftC.Size = tSize
        objpicboxSoftD.Size = tSize
        objpicboxSoftA.Left = tSize.Width * 0 + 0
        objpicboxSoftB.Left = tSize.Width * 1 + 4
        objpicboxSoftC.Left = tSize.Width * 2 + 8
        objpicboxSoftD.Left = tSize.Width * 3 + 12
        objpicboxSoftA.Top = screenheight - footerheight
        objpicboxSoftB.Top = screenheight - footerheight
        objpicboxSoftC.Top = screenheight - footerheight
        objpicboxSoftD.Top = screenheight - footerheight

        objpicboxHeaderInfo.Top = 0
        objpicboxHeaderInfo.Left = 0
        objpicboxHeaderInfo.Height = headerheight
        objpicboxHeaderInfo.Width = 480

        objlabTitle.Visible = False

    End Sub

    ''' <summary>
    ''' Opens COMn at the given baud with 8 data bits, no parity and one stop bit, writes one test
    ''' line and closes the port; nothing is read back. The result is "NO ECHO" only when a
    ''' TimeoutException occurs and an empty string otherwise, including after other exceptions.
    ''' Baudrate goes through CInt before the Try block, so text that does not convert throws to the
    ''' caller. Port 3 gives "COM3".
    ''' </summary>
    Public Function TestPort(ByVal Portnumber As Integer, ByVal Baudrate As String) As String
        Dim response As String = ""
        Dim resp As String = ""
        Dim Talkstring As String = ""

        testcomport = New SerialPort
        With testcomport
            .PortName = String.Format("COM{0,1:D}", Portnumber)
            .BaudRate = CInt(Baudrate)
            .Parity = IO.Ports.Parity.None
            .DataBits = 8
            .StopBits = IO.Ports.StopBits.One
            .ReadTimeout = 2000
        End With
        Try
            testcomport.Open()
            Talkstring = "A Test Message @ " & Baudrate & vbLf & vbCr
            testcomport.Write(Talkstring)
            testcomport.Close()
        Catch Teo As TimeoutException
            resp = "NO ECHO"
        Catch ex As Exception
            resp = ""
        Finally
            testcomport.Close()
            testcomport = Nothing
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Sizes, centres and draws a one-box message on the picture box. The width comes from the text
    ''' measured before trimming: text narrower than 464 pixels gets its width plus 16, and anything
    ''' wider gets 464. The box is centred on x 240, so 200-pixel text gives a 216-pixel box at x
    ''' 132. DrawStringLeftAlign then wraps the text inside an 8-pixel margin.
    ''' </summary>
    Public Sub drawPopupPicBox(ByRef pic As PictureBox, ByVal text As String, ByRef f As Font)
        Dim t As SizeF
        Dim g As Graphics

        g = pic.CreateGraphics
        t = g.MeasureString(text, f)
        ' Trims only the local copy, to 448 pixels including "..."; t keeps the untrimmed
        ' measurement.
        trimstring(g, f, text, "...", screenwidth - 32)
        If t.Width < screenwidth - 16 Then
            pic.Width = t.Width + 16
        Else
            pic.Width = screenwidth - 16
        End If
        pic.Left = screenwidth / 2 - pic.Width / 2


        g.Clear(backgroundcolour)
        g.DrawRectangle(New Pen(Color.Black), 0, 0, pic.Width - 1, pic.Height - 1)
        DrawStringLeftAlign(g, text, f, stdbrushblack, New RectangleF(8, 4, pic.Width - 16, pic.Height - 8))

    End Sub

    ''' <summary>
    ''' Draws a bordered message rectangle at box and recentres the picture box horizontally from
    ''' its current width. The text is first cut with "..." to box.Width - 32 pixels. It then goes
    ''' to the other trimstring overload if the first measurement was wider, and that call removes
    ''' leading characters only while the rounded width still exceeds the limit.
    ''' </summary>
    Public Sub drawPopupBox(ByRef pic As PictureBox, ByVal box As Rectangle, ByVal text As String, ByRef f As Font)
        Dim t As SizeF
        Dim g As Graphics
        g = pic.CreateGraphics
        t = g.MeasureString(text, f)
        trimstring(g, f, text, "...", box.Width - 32)
        If t.Width > box.Width - 32 Then
            trimstring(text, text, box.Width - 32, enumtrimside.right, f, g)
        End If
        pic.Left = screenwidth / 2 - pic.Width / 2

        g.FillRectangle(stdinvbrush, box)
        g.DrawRectangle(New Pen(Color.Black), box)

        DrawStringLeftAlign(g, text, f, stdbrushblack, New RectangleF(box.X + 8, box.Y + 4, box.Width - 16, pic.Height - 8))

    End Sub

    ' Function returns whether there are more lines left
    Public Function wraptext(ByVal text As String, ByVal xpos As Integer, ByVal ypos As Integer, ByVal width As Integer, ByVal font As Font, ByVal brush As Brush, ByVal g As Graphics) As Boolean
        Dim t As RectangleF
        Dim wrap As Boolean = False

        ' The layout rectangle is 200 pixels tall, so DrawString wraps within width and clips
        ' anything below 200 pixels.
        t = New RectangleF(xpos, ypos, width, 200)

        ' The result is True exactly when the whole text is wider than width.
        If stringwidth(text, font, g) > width Then
            'Check to see if text contains spaces
            'if not spaces the "wrap" the text if necessary
            If Not text.Contains(" ") Then
                ' Text without spaces gives DrawString nowhere to break, so spaces are inserted.
                ' Characters accumulate in part until it is wider than width - 20; that chunk,
                ' including the character that crossed the limit, is then appended with a
                ' separating space.
                Dim part As String = ""
                Dim temptext As String = ""
                Dim i As Integer
                For i = 0 To text.Length - 1
                    part = part & text.Substring(i, 1)
                    If stringwidth(part, font, g) > width - 20 Then
                        If temptext = "" Then
                            temptext = part & " "
                        Else
                            temptext = temptext & " " & part
                        End If
                        part = ""
                    End If
                Next
                text = temptext & part
            End If
            wrap = True
        End If
        g.DrawString(text, font, brush, t)
        Return wrap
    End Function

    ''' <summary>
    ''' Reads the number of decimal places from bits 4 to 7 of dform and builds a .NET format
    ''' string. For example, &amp;H23 has 2 in the upper nibble and gives "0.00", while &amp;H03
    ''' gives "0".
    ''' </summary>
    Public Function dformToStringFormat(ByVal dform As Integer) As String
        Dim i As Integer
        If dform And &HF0 Then
            i = (dform And &HF0) / 16
            Return ("0." & StrDup(i, "0"))
        Else
            Return ("0")
        End If
    End Function

    ''' <summary>
    ''' Asks for a PIN or password in the style set by users.selectiontype. PIN styles use
    ''' frm_UIPasswordEntry with the length, override and change options. Other styles use the
    ''' text-entry dialog for up to 24 characters, hiding every character at the cfr protection
    ''' level and otherwise revealing only the last one typed. entered changes only when the result
    ''' is not quit.
    ''' </summary>
    Public Function passwordEntry(ByRef entered As String, ByVal title As String, ByVal caption As String, ByVal pinlength As Byte, ByVal headercolour As Color, Optional ByVal showchange As Boolean = False, Optional ByVal allowoverride As Boolean = True) As passwordentryresult
        Dim rtn As passwordentryresult

        If users.selectiontype = classusers.selectiontypes.pinonly Or users.selectiontype = classusers.selectiontypes.userpin Then
            frm_UIPasswordEntry.enteredpin = ""
            frm_UIPasswordEntry.pinlen = pinlength
            frm_UIPasswordEntry.title = title
            frm_UIPasswordEntry.caption = caption
            frm_UIPasswordEntry.allowrfid = True
            frm_UIPasswordEntry.allowoverride = allowoverride
            frm_UIPasswordEntry.showchange = showchange
            frm_UIPasswordEntry.ShowDialog()
            If frm_UIPasswordEntry.result <> passwordentryresult.quit Then
                entered = frm_UIPasswordEntry.enteredpin
            End If
            rtn = frm_UIPasswordEntry.result
        Else
            If users.protectionlevel = classusers.protectionlevels.cfr Then
                alphain.entrytype = classalphain.enumentrytypes.hide
            Else
                alphain.entrytype = classalphain.enumentrytypes.reveallastchr
            End If
            alphain.title = title
            alphain.caption = lang.names(415) & ":"
            alphain.allowcase = True
            alphain.trimtrailingspaces = False
            alphain.maxtextlen = 24
            alphain.text = ""

            alphain.showdialog()

            If alphain.action = classalphain.alphainaction.enter Then
                entered = alphain.text
                rtn = passwordentryresult.enter
            ElseIf alphain.action = classalphain.alphainaction.change Then
                entered = alphain.text
                rtn = passwordentryresult.change
            Else
                rtn = passwordentryresult.quit
            End If
            ' Resets alphain to visible, trimmed, single-case entry with no change option, because
            ' the same object serves the other text-entry code in this module.
            alphain.entrytype = classalphain.enumentrytypes.show
            alphain.trimtrailingspaces = True
            alphain.allowcase = False
            alphain.showchange = False
        End If
        Return rtn
    End Function

    'Trims the last x numbers of characters off the end of a string
    Public Function trimendofstring(ByVal target As String, ByVal noofcharacters As Integer) As String
        ' Drops the last noofcharacters characters; a string no longer than that is returned
        ' whole, not emptied. For example ("ABCDE", 2) gives "ABC" and ("AB", 2) gives "AB".
        If target.Length > noofcharacters Then
            Return (target.Substring(0, target.Length - noofcharacters))
        Else
            Return (target)
        End If
    End Function

    Public Enum enumtrimside As Integer
        left = 0
        right = 1
    End Enum

    ''' <summary>
    ''' Pixel-based trim that returns how many characters it removed. With trimside left, characters
    ''' come off the end; with right, they come off the start. Trimming continues until the width
    ''' measured by stringwidth is within maxwidth. target receives the result and source is
    ''' unchanged.
    ''' </summary>
    Public Function trimstring(ByRef target As String, ByVal source As String, ByVal maxwidth As Integer, ByVal trimside As enumtrimside, ByRef curfont As Font, ByRef g As Graphics) As Integer
        Dim chrstotrim As Integer
        chrstotrim = source.Length
        trimstring = 0
        target = source
        Do While source.Length > 0 And stringwidth(target, curfont, g) > maxwidth
            If trimside = enumtrimside.left Then
                target = target.Substring(0, target.Length - 1)
            Else
                target = target.Substring(1)
            End If
            trimstring = trimstring + 1
        Loop
    End Function

    'Returns the width (in pixels) of the string provided
    Public Function stringwidth(ByRef source As String, ByRef curfont As Font, ByRef g As Graphics) As Integer
        ' CInt rounds halves to even, so a measured width of 10.5 pixels counts as 10 and 11.5 as
        ' 12.
        Dim rtn As Integer = CInt(g.MeasureString(source, curfont).Width)
        Return rtn
    End Function

    ''' <summary>
    ''' Breaks over-wide text into pieces joined by spaces and leaves the line breaking to
    ''' DrawString inside r. For each piece it finds the longest prefix narrower than r.Width, steps
    ''' back one character, and cuts at the last space in that prefix if there is one; otherwise it
    ''' cuts the word. Long unspaced words therefore gain spaces at the cut points, while spaced
    ''' text keeps its words. NoClip lets text overflow r rather than be cut off.
    ''' </summary>
    Public Sub DrawStringLeftAlign(ByRef g As Graphics, ByVal s As String, ByRef f As Font, ByRef b As SolidBrush, ByRef r As RectangleF)
        Dim newline As String = ""

        Dim testlen As Integer
        If stringwidth(s, f, g) > r.Width Then
            Do While stringwidth(s, f, g) > r.Width
                testlen = 0
                Do While testlen < s.Length - 1 AndAlso stringwidth(s.Substring(0, testlen), f, g) < r.Width
                    testlen += 1
                Loop
                testlen -= 1
                If s.Substring(0, testlen).Contains(" ") Then
                    testlen = testlen
                    Do While testlen >= 0
                        If s.Substring(testlen, 1) = " " Then
                            Exit Do
                        End If
                        testlen -= 1
                    Loop
                    newline = newline + s.Substring(0, testlen) + " "
                    ' Skips the space at the cut, so it is not carried to the start of the
                    ' remaining text.
                    testlen += 1
                Else
                    newline = newline + s.Substring(0, testlen) + " "
                End If
                s = s.Substring(testlen)
            Loop
            newline = newline + s.Substring(0, s.Length)
        Else
            newline = s
        End If
        g.DrawString(newline, f, b, r, New StringFormat(StringFormatFlags.NoClip))
    End Sub

    ''' <summary>
    ''' Trims s with "..." to r.Width and draws it right-aligned, ending at r.X + r.Width; only r.Y
    ''' is used vertically.
    ''' </summary>
    Public Sub DrawStringRightAlign(ByRef g As Graphics, ByVal s As String, ByRef f As Font, ByRef b As SolidBrush, ByRef r As RectangleF)
        Dim t As SizeF = g.MeasureString(s, f)
        Dim v As StringFormat = New StringFormat
        v.Alignment = StringAlignment.Far
        trimstring(g, f, s, "...", r.Width)
        t = g.MeasureString(s, f)
        g.DrawString(s, f, b, r.X + r.Width, r.Y, v)
    End Sub

    ''' <summary>
    ''' r.X is the centre line, not the left edge: the text starts at r.X minus half its trimmed
    ''' width. For example, 100-pixel text with r.X 240 is drawn from x 190.
    ''' </summary>
    Public Sub DrawStringCenterAlign(ByRef g As Graphics, ByVal s As String, ByRef f As Font, ByRef b As Brush, ByRef r As RectangleF)
        Dim t As SizeF = g.MeasureString(s, f)
        trimstring(g, f, s, "...", r.Width)
        t = g.MeasureString(s, f)
        g.DrawString(s, f, b, r.X - t.Width / 2, r.Y)
    End Sub

    ''' <summary>
    ''' Shortens s from the end, one character at a time, until s plus trimaddstring fits maxwidth;
    ''' it then appends trimaddstring and returns the combined width. Text that already fits is left
    ''' as it is, and its own width is returned. s is ByRef, so a caller that passes its own ByVal
    ''' parameter changes only its local copy.
    ''' </summary>
    Public Function trimstring(ByRef g As Graphics, ByRef f As Font, ByRef s As String, ByVal trimaddstring As String, ByVal maxwidth As Integer) As Integer
        Dim tsize, trimaddsize As SizeF

        tsize = g.MeasureString(s, f)

        If tsize.Width > maxwidth Then
            trimaddsize = g.MeasureString(trimaddstring, f)
            Do
                s = s.Substring(0, s.Length - 1)
                tsize = g.MeasureString(s, f)
            Loop Until trimaddsize.Width + tsize.Width <= maxwidth
            s = s + trimaddstring
            Return (trimaddsize.Width + tsize.Width)
        Else
            Return (tsize.Width)
        End If
    End Function

    ''' <summary>
    ''' ms must fit in an Integer, because CInt raises OverflowException for larger Long values. The
    ''' calling thread is blocked for the whole time, including the UI thread when called from it.
    ''' </summary>
    Public Sub DozeMS(ByVal ms As Long)
        Thread.Sleep(CInt(ms))
    End Sub

    ''' <summary>
    ''' Draws a bordered message centred on the screen with an 8-pixel margin. Any non-empty icon
    ''' string adds the same small resource bitmap at the left; the box widens by the bitmap's width
    ''' plus 5 pixels, and the text shifts right by that amount.
    ''' </summary>
    Public Sub DrawPopupMessage(ByRef g As Graphics, ByVal text As String, ByRef f As Font, Optional ByVal icon As String = "")
        Dim t As SizeF
        Dim borderwidth As Integer = 8
        Dim iconwidth As Integer

        t = g.MeasureString(text, f)
        iconwidth = 0
        If icon <> "" Then
            iconwidth = My.Resources.bm_smallpling.Width + 5
            t.Width += iconwidth
        End If

        g.FillRectangle(stdinvbrush, CInt(screenwidth / 2 - t.Width / 2 - borderwidth), CInt(screenheight / 2 - t.Height / 2 - borderwidth), CInt(t.Width + (borderwidth * 2)), CInt(t.Height + (borderwidth * 2)))
        g.DrawRectangle(New Pen(Color.Black), CInt(screenwidth / 2 - t.Width / 2 - borderwidth), CInt(screenheight / 2 - t.Height / 2 - borderwidth), CInt(t.Width + (borderwidth * 2)), CInt(t.Height + (borderwidth * 2)))
        If icon <> "" Then
            g.DrawImage(My.Resources.bm_smallpling, CInt(screenwidth / 2 - t.Width / 2), CInt(screenheight / 2 - t.Height / 2 + 4))
        End If
        g.DrawString(text, f, stdbrushblack, screenwidth / 2 - t.Width / 2 + iconwidth, screenheight / 2 - t.Height / 2)
    End Sub

    ''' <summary>
    ''' Language selection runs first; the main wizard is then reset with restart before it is
    ''' shown.
    ''' </summary>
    Public Sub executeSetupWizard()
        frmSetupWizardLang.ShowDialog()
        frmSetupWizard.restart()
        frmSetupWizard.ShowDialog()
    End Sub

    ''' <summary>
    ''' Encodes with code page 437, one byte per character; sendstringtoprinter passes this form to
    ''' USB_Printer_Print.
    ''' </summary>
    Public Function String2Bytes(ByVal str As String) As Byte()
        Dim strascii As System.Text.Encoding
        Dim strbytes As Byte()
        strascii = System.Text.Encoding.GetEncoding("437") ' 437 = csIBM437 
        strbytes = strascii.GetBytes(str)
        Return strbytes
    End Function

    ''' <summary>
    ''' Sends a line of text to a printer and returns False when the output failed. VB strings have
    ''' no escape sequences, so callers write \r\n literally and this function converts them. A
    ''' backslash followed by R or N, in either case, becomes carriage return or line feed; a
    ''' backslash before any other character is dropped and that character kept. "Total\r\n" reaches
    ''' the printer as Total, CR, LF. Printer 2 is the USB printer, 1 the ftdi_print_handle port and
    ''' 4 the network printer; other numbers send nothing and return True.
    ''' </summary>
    Public Function sendstringtoprinter(ByVal indata As String, Optional ByVal printer As Byte = 255) As Boolean
        Dim i As Integer = 0
        Dim esc As Boolean = False
        Dim inchar As Char
        Dim tmpbuffer As String = ""
        Dim display As String = ""
        Dim rtn As Boolean = True

        ' 255 is the default and means "use config.record.printer", so most callers omit the
        ' argument.
        If printer = 255 Then printer = config.record.printer

        'First we need to remove any of the escape characters from INDATA, and keeping
        'TMPDATA as a copy of the print buffer
        Do While i < indata.Length

            ' A backslash sets esc and the next character clears it; escaped R and N are replaced
            ' before appending, and the backslash itself is never appended. A backslash at the
            ' very end is dropped.
            inchar = indata.Substring(i, 1)
            If esc Then
                If UCase(inchar) = "R" Then
                    inchar = Chr(13)
                ElseIf UCase(inchar) = "N" Then
                    inchar = Chr(10)
                End If
                esc = False
            Else
                If inchar = "\" Then
                    esc = True
                End If
            End If
            If Not esc Then
                tmpbuffer = tmpbuffer & inchar
            End If
            i += 1
        Loop

        ' The degree sign is replaced by an apostrophe, the form the print layouts use in 'C.
        tmpbuffer = tmpbuffer.Replace("°", "'")

        ' When this service setting is on, nothing is sent here and the result stays True.
        If config.service.usezebraprinter Then

        Else
            If printer = 2 Then 'We're using a USB printer

                Dim l As Integer
                Dim indata1 As Byte()

                indata1 = String2Bytes(tmpbuffer)
                ' USB_Printer_Print returns the number of bytes it accepted; anything short of the
                ' full length counts as failure.
                l = USB_Printer_Print(indata1.Length, indata1)
                If l <> indata1.Length Then
                    rtn = False
                End If
            ElseIf printer = 1 Then 'We're using a USB printer dongle type thing
                ' A zero handle means the port is not open: the text is skipped and True is
                ' returned.
                If ftdi_print_handle <> 0 Then
                    If ftdi.commwrite(ftdi_print_handle, tmpbuffer) <> FT_STATUS.FT_OK Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(558, 1), lang.keyrefsmuli({1, 0, 0, 0}), 3, False, False, False, False, False, False, False)
                        FT_Close(ftdi_print_handle) ' We're going to close the handle - to save the us time waiting for the timeout
                        ftdi_print_handle = 0
                        rtn = False
                    End If
                End If
            ElseIf printer = 4 Then 'We're using a Network (Wi-Fi) printer

                Try
                    ' When the client reports no connection, nothing is sent and the result stays
                    ' True; an exception, for example NetworkPrinterPort being Nothing, gives
                    ' False. This path encodes with ASCII, so characters outside it are sent as
                    ' substitutes rather than as the code page 437 bytes of the USB path.
                    If NetworkPrinterPort.Client.Connected Then
                        If NetworkPrintedStream.CanWrite Then
                            Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(tmpbuffer)
                            NetworkPrintedStream.Write(sendBytes, 0, sendBytes.Length)
                        Else
                            rtn = False
                        End If
                    End If
                Catch ex As Exception
                    rtn = False
                End Try
            End If
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Only the USB printer receives the form-feed byte &amp;HC; other printer numbers are ignored.
    ''' </summary>
    Public Sub sendformfeedtoprinter(ByRef printer As Byte)

        If printer = 2 Then 'We're using a USB printer

            Dim l As Integer
            Dim indata() As Byte = {&HC}

            l = USB_Printer_Print(indata.Length, indata)
        End If

    End Sub


    '******Latest function to reconnect FTDI devices
    Public Sub ftdi_reconnectdevices(ByVal robustreconnect As Boolean)
        ' Closes all three handles, lets the UI process pending messages, optionally waits 1.5 s,
        ' then reopens the devices by serial number. The ports are reconfigured only if the COM or
        ' print handle came back open; an RFM handle alone does not lead to setSerialPorts.
        ftdi_closeserialports()
        Application.DoEvents()
        If robustreconnect Then Thread.Sleep(1500)
        Application.DoEvents()
        ftdi_openserialports()
        Application.DoEvents()
        If ftdi_print_handle <> 0 Or ftdi_com_handle <> 0 Then setSerialPorts()
    End Sub


    ''' <summary>
    ''' Prints time, reading and temperature as three lines, sending and clearing sb after each one,
    ''' so the caller's builder is left empty. The temperature uses {0,5:0.0}, so 23.46 prints as "
    ''' 23.5". Every line goes to the configured printer.
    ''' </summary>
    Public Sub printoutdatacompact(ByRef sb As StringBuilder, ByVal time As String, ByVal vdate As String, ByVal selectedscale As String, ByVal stabstatus As String, ByVal reading As Single, ByVal numformat As Integer, ByVal temp As Single)

        sb.AppendFormat("Time:  {0} {1}\r\n", time, vdate)
        sendstringtoprinter(sb.ToString)
        sb.Length = 0

        sb.AppendFormat("Reading: ({0}) {1}{2,8}\r\n", selectedscale, stabstatus, formatreading(reading, numformat))
        sendstringtoprinter(sb.ToString)
        sb.Length = 0

        sb.AppendFormat("Temp:    ('C)    {0,5:0.0}'C\r\n\r\n", temp)
        sendstringtoprinter(sb.ToString)
        sb.Length = 0

    End Sub


    ''' <summary>
    ''' Prints the 24-column report header: model and serial number, location, date, service and
    ''' calibration warnings, the scale and TC labels or method line, limits, batch and operator.
    ''' Labels such as "Scale:     " take 11 columns, so a value of up to 13 characters fits the
    ''' line; names longer than that are replaced by IDs or moved to their own line.
    ''' </summary>
    Public Sub print24columnheader(ByVal printdate As Boolean, ByVal result As classresult, ByVal printer As Byte, Optional ByVal showlimits As Boolean = True)
        Dim samplerep As String = ""
        Dim timestr As String = ""
        ' The date comes from the clock at print time, not from result.
        Dim datestr As String = Now.ToString(config.datetime.currentdateformat)
        Dim tmpstr As String
        Dim sb As New StringBuilder
        Dim noaddition As Boolean

        sb.AppendFormat("{0} Serial No {1}\r\n", instrument.model, instrument.serialno)
        sendstringtoprinter(sb.ToString)
        sb.Length = 0

        ' Location is printed only when set to something other than "-" or empty; format24coldata
        ' puts the value at column 10 or on a line of its own.
        If config.glp.instrlocation <> "-" And config.glp.instrlocation <> "" Then
            sendstringtoprinter(format24coldata("Location:", config.glp.instrlocation, 0, 10), config.record.printer)
        End If

        If printdate Then
            sb.AppendFormat("Date: {0}\r\n", datestr)
            sendstringtoprinter(sb.ToString)
            sb.Length = 0
        End If

        If result.servicestatus.ToLower.Contains("overdue") Then
            sendstringtoprinter("\r\n*** SERVICE OVERDUE ***\r\n\r\n", printer)
        End If

        sb.AppendFormat("Last Z: {0}\r\n", config.datetime.datestrformat(calib.current.lastzerodate))
        sendstringtoprinter(sb.ToString)
        sb.Length = 0

        sb.AppendFormat("     S: {0}\r\n", config.datetime.datestrformat(calib.current.lastspandate))
        sendstringtoprinter(sb.ToString)
        sb.Length = 0

        If result.servicestatus.ToLower.Contains("overdue") Then
            sendstringtoprinter("\r\n*** SERVICE OVERDUE ***\r\n\r\n", printer)
        End If
        ' 255 selects the configured printer, as in sendstringtoprinter.
        If config.calib.overdue(calib.current.lastspanday) Then
            sendstringtoprinter("*** CALIB. OVERDUE ***\r\n", 255)
        End If

        tmpstr = ""
        If result.method.returnscale.equation = 100 And result.method.range <> 3 Then
            tmpstr = " +" 'That is if any of the scale in use or dilution uses raw data
        End If


        Select Case methods.items(methods.selected).scaleequation
            Case 1, 100, 101
                If methods.items(methods.selected).multi <> 1 Then
                    tmpstr = tmpstr & " x"
                End If
        End Select


        ' noaddition stays True only for a plain scale ID. A multiplier other than 1 gives "id x
        ' 2.50" as a ratio, or "(id+r)x2.50" when the range is not 3 and the method's scale
        ' equation is 100. With a multiplier of 1 that second case gives "id+r". These combined
        ' labels are printed on a separate Scale line.
        noaddition = True
        samplerep = ""
        tmpstr = scales.returnid(result.method.scale)
        Select Case result.method.returnscale.equation
            Case 1, 100, 101
                If result.method.multi <> 1 Then
                    If result.method.range <> 3 And result.method.scaleequation = 100 Then
                        tmpstr = "(" & tmpstr & "+" & "r" & ")" & "x" & result.method.multi.ToString("0.00")
                    Else
                        tmpstr = tmpstr & " x " & result.method.multi.ToString("0.00") 'We're using it as a ratio
                    End If
                    noaddition = False
                Else

                    If result.method.range <> 3 And result.method.scaleequation = 100 Then
                        tmpstr = tmpstr & "+" & "r"
                        noaddition = False
                    End If
                End If
        End Select

        ' A plain ID is replaced by the scale's full name when the name is found and is no longer
        ' than 13 characters.
        If noaddition Then
            If scales.findindex(tmpstr, False) >= 0 Then
                samplerep = scales.items(scales.findindex(tmpstr, False)).name
                If samplerep.Length <= 13 Then tmpstr = samplerep
            End If
        End If
        ' timestr is reused for the TC label: the TC ID, replaced by the TC name when the name is
        ' found and shorter than 13 characters.
        timestr = result.method.tcid
        If tcs.findindex(timestr, False) >= 0 Then
            samplerep = tcs.items(tcs.findindex(timestr, False)).name
            If samplerep.Length < 13 Then timestr = samplerep
        End If


        ' The "normal" method prints Scale and TC lines. Other methods print a Method line. Names
        ' of up to 5 characters keep the IDs in parentheses on the same line, while longer names
        ' put them on a continuation line indented 11 spaces. Combined scale labels always add
        ' Scale and TC lines.
        If result.method.name = "normal" Then
            'Global/modular version - to check for either the scale name, the ID (RS/CL180/CL580 or the alphanumeric configured)
            sb.AppendFormat("Scale:     {0}\r\nTC:        {1}\r\n", tmpstr, timestr)
        Else
            If result.method.name.Length <= 5 Then
                If noaddition Then
                    sb.AppendFormat("Method:    {0} ({1} {2})\r\n", result.method.name, result.method.scaleid, result.method.tcid)
                Else
                    sb.AppendFormat("Method:    {0}\r\n", result.method.name)
                    sb.AppendFormat("Scale:     {0}\r\nTC:        {1}\r\n", tmpstr, timestr)
                End If
            Else
                If noaddition Then
                    sb.AppendFormat("Method:    {0}\r\n           ({1} {2})\r\n", result.method.name, result.method.scaleid, result.method.tcid)
                Else
                    sb.AppendFormat("Method:    {0}\r\n", result.method.name)
                    sb.AppendFormat("Scale:     {0}\r\nTC:        {1}\r\n", tmpstr, timestr)
                End If
            End If
        End If


        sendstringtoprinter(sb.ToString)
        sb.Length = 0

        sendstringtoprinter("\r\n")

        ' The Fail line is printed whenever either limit is non-zero.
        If showlimits Then
            If result.limlo <> 0 Or result.limhi <> 0 Then
                sendstringtoprinter("Limits:    Fail\r\n")
            End If
        End If

        '
        ' Batch data
        If config.glp.batch Then
            ' The caption padded to 10 plus a space makes 11 columns, leaving 13 for the batch.
            ' Longer batches go under the caption, split into 24-character lines joined by real CR
            ' LF characters, which pass through the escape handling unchanged.
            If result.batch.Length <= 13 Then
                sb.AppendFormat("{0} {1}\r\n", config.glp.sampleidcaption.PadRight(10, " "c), result.batch)
            Else
                tmpstr = result.batch
                sb.AppendFormat("{0}\r\n", config.glp.sampleidcaption)
                sb.AppendFormat("{0}\r\n", SplitStringFixedCol(24, result.batch))
            End If
            sendstringtoprinter(sb.ToString)
            sb.Length = 0
        End If

        'Operator Data
        If config.glp.loguser Then
            ' "Operator:  " takes 11 columns for names of up to 13 characters. A 14-character name
            ' gets a label one space shorter, so the line fills exactly 24; longer names go on the
            ' next line.
            If result.user.Length <= 13 Then
                sb.AppendFormat("Operator:  {0}\r\n", result.user)
            ElseIf result.user.Length = 14 Then
                sb.AppendFormat("Operator: {0}\r\n", result.user)
            Else
                sb.AppendFormat("Operator:\r\n{0}\r\n", result.user)
            End If
            sendstringtoprinter(sb.ToString)
            sb.Length = 0
        End If

    End Sub

    ''' <summary>
    ''' Prints the result body: time, date, tube length, values specific to the equation, reading,
    ''' stability, temperature, OD and any electronic signatures. Each line is sent as soon as it is
    ''' built.
    ''' </summary>
    Public Sub print24columndata(ByRef result As classresult, ByVal printer As Byte)
        Dim sb As New StringBuilder
        Dim reading As String = ""

        sb.AppendFormat("Time:      {0}\r\n", result.time)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        sb.AppendFormat("Date:      {0}\r\n", result.vdate)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        sb.AppendFormat("Tube Len:  (mm) {0}\r\n", result.method.returntubelentext(True, False))
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        'Result.eqconsts(0) base form of the equation result
        Select Case result.method.returnscale.equation
            Case 102, 107 ' Z * equation
                ' The angle format comes from the method and is spliced into the format item, so a
                ' returndegaformat of "0.000" makes "{0:0.000}". eqconsts index 3 is printed as
                ' the concentration here, and index 4 as moisture for equation 107.
                sb.AppendFormat("Angle:     {0:" & result.method.returndegaformat & "}\r\n", result.eqconsts(0))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Conc:(g/100cm3) {0:0.0000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                If result.method.returnscale.equation = 107 Then
                    sb.AppendFormat("Moisture %:{0:0.00}\r\n", result.eqconsts(4))
                    sendstringtoprinter(sb.ToString, printer)
                    sb.Length = 0
                End If

            Case 103 ' [Z] equation
                sb.AppendFormat("Angle:     {0:" & result.method.returndegaformat & "}\r\n", result.eqconsts(0))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Spec. rot: {0:0.00}\r\n", result.eqconsts(2))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0

            Case 104 ' 'Z equation
                sb.AppendFormat("'Z:        {0:0.00}\r\n", result.eqconsts(0))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Brix:      {0:0.00}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                ' POL is printed only when the value that rfmcollectdata.csvequation returns for
                ' the scale's constant 3 converts to zero; CDbl throws if that value does not
                ' convert.
                If CDbl(rfmcollectdata.csvequation(result.method.returnscale.consts(3))) = 0 Then
                    ' Only print pol if well defined in scale equation
                    sb.AppendFormat("POL:            {0,6:0.000}\r\n", result.eqconsts(6))
                    sendstringtoprinter(sb.ToString, printer)
                    sb.Length = 0
                End If

                ' Sucrose is printed when constant 3 of the scale found by the name "purity"
                ' equals 2.
                If CInt(scales.returnscale("purity").consts(3)) = 2 Then
                    'We also need to check if they want to print sucrose, but only if the include molasses is selected
                    sb.AppendFormat("Sucrose:   {0:0.000}\r\n", result.eqconsts(5))
                    sendstringtoprinter(sb.ToString, printer)
                    sb.Length = 0
                End If

            Case 105 ' [C] equation
                sb.AppendFormat("Angle:     {0:" & result.method.returndegaformat & "}\r\n", result.eqconsts(0))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Conc (g/l):{0:0.000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0

            Case 106 ' [C'] equation
                sb.AppendFormat("Angle:     {0:" & result.method.returndegaformat & "}\r\n", result.eqconsts(0))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Conc (g/l):{0:0.000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0

        End Select

        reading = formatreading(result.reading, result.numformat)

        ' A result whose stability equals stabstatusvalue(0) prints dashes instead of a reading,
        ' and later "-.-" instead of the OD value.
        If result.stabstatus = stabstatusvalue(0) Then
            sb.AppendFormat("Reading:   ({0})  ------\r\n", result.method.returnscale.id)
        Else
            sb.AppendFormat("Reading:   ({0}) {1}\r\n", result.method.returnscale.id, reading)
        End If

        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        sb.AppendFormat("Stability: {0}\r\n", result.stabstatus)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        sb.AppendFormat("Temp:      {0:0.0}'C\r\n", result.temp(0))
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        If result.stabstatus = stabstatusvalue(0) Then
            sb.AppendFormat("OD:        -.-\r\n\r\n")
        Else
            sb.AppendFormat("OD:        {0:0.0}\r\n\r\n", result.od)
        End If

        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0


        ' The signature block appears when any of the three signatures has a result above 0. Each
        ' role prints its status line, and prints its date, name and type only when its own result
        ' is above 0. These lines go to config.record.printer rather than to the printer argument.
        If CByte(CByte(result.signaturesubmitter.result) + CByte(result.signaturereviewer.result) + CByte(result.signatureapprover.result)) > 0 Then

            sendstringtoprinter(format24coldata("Submitter:", result.signaturesubmitter.resultstring(True), 0, 10), config.record.printer)
            If result.signaturesubmitter.result > 0 Then
                sendstringtoprinter(format24coldata("Date/Time:", result.signaturesubmitter.datetime.ToString(config.datetime.currentdateformat & " HH:mm:ss"), 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Signature:", result.signaturesubmitter.name, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Type:", result.signaturesubmitter.type, 0, 10), config.record.printer)
                sendstringtoprinter("\r\n", config.record.printer)
            End If

            sendstringtoprinter(format24coldata("Reviewer:", result.signaturereviewer.resultstring(True), 0, 10), config.record.printer)
            If result.signaturereviewer.result > 0 Then
                sendstringtoprinter(format24coldata("Date/Time:", result.signaturereviewer.datetime.ToString(config.datetime.currentdateformat & " HH:mm:ss"), 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Signature:", result.signaturereviewer.name, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Type:", result.signaturereviewer.type, 0, 10), config.record.printer)
                sendstringtoprinter("\r\n", config.record.printer)
            End If

            sendstringtoprinter(format24coldata("Approver:", result.signatureapprover.resultstring(True), 0, 10), config.record.printer)
            If result.signatureapprover.result > 0 Then
                sendstringtoprinter(format24coldata("Date/Time:", result.signatureapprover.datetime.ToString(config.datetime.currentdateformat & " HH:mm:ss"), 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Signature:", result.signatureapprover.name, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Type:", result.signatureapprover.type, 0, 10), config.record.printer)
            End If
        End If


        sb.AppendFormat("\r\n")
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

    End Sub

    ''' <summary>
    ''' Prints a title and five statistics in the reading's format. The standard deviation uses
    ''' dform + 16, which adds one decimal place, so &amp;H23 ("0.00") becomes &amp;H33 ("0.000");
    ''' with a single result it prints "-". title is sent as given, so it must carry its own line
    ''' ending.
    ''' </summary>
    Public Sub printanalysisdata(ByRef printer As Byte, ByRef sb As StringBuilder, ByVal noofresults As Integer, ByVal title As String, ByVal dform As Integer, ByVal mean As Single, ByVal min As Single, ByVal max As Single, ByVal spread As Single, ByVal stddev As Single)

        sb.Length = 0
        sendstringtoprinter(title, printer)
        Dim s As String = formatreading(mean, dform)
        sb.AppendFormat("  Mean:     {0}\r\n", s)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        s = formatreading(stddev, dform + 16)
        If noofresults > 1 Then
            sb.AppendFormat("  Std dev:  {0}\r\n", s)
        Else
            sb.AppendFormat("  Std dev:  -\r\n", s)
        End If
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        s = formatreading(min, dform)
        sb.AppendFormat("  Min:      {0}\r\n", s)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        s = formatreading(max, dform)
        sb.AppendFormat("  Max:      {0}\r\n", s)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        s = formatreading(spread, dform)
        sb.AppendFormat("  Spread:   {0}\r\n", s)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        sendstringtoprinter("\r\n", printer)
    End Sub

    ''' <summary>
    ''' Returns True in every case.
    ''' </summary>
    Public Function printerthere() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Closes each selected handle only when it is non-zero, then sets it to 0, so other code can
    ''' test a handle against 0 to see whether its port is open. In these single-line If statements,
    ''' the statement after the colon belongs to the inner Then.
    ''' </summary>
    Public Sub ftdi_closeserialports(Optional ByVal closecom As Boolean = True, Optional ByVal closeprint As Boolean = True, Optional ByVal closerfm As Boolean = True)
        If closecom Then If ftdi_com_handle <> 0 Then FT_Close(ftdi_com_handle) : ftdi_com_handle = 0
        If closeprint Then If ftdi_print_handle <> 0 Then FT_Close(ftdi_print_handle) : ftdi_print_handle = 0
        If closerfm Then If ftdi_rfm_handle <> 0 Then FT_Close(ftdi_rfm_handle) : ftdi_rfm_handle = 0

    End Sub

    ''' <summary>
    ''' Opens up to three USB serial devices by their stored serial numbers. Devices are found by
    ''' description, and each one's serial is read into a byte buffer. The list is then searched for
    ''' the COM, printer and RFM serials, in that order. A matched entry is removed from both lists,
    ''' so the same device cannot be opened for a second role, and a handle stays 0 when its serial
    ''' is absent.
    ''' </summary>
    Public Sub ftdi_openserialports()
        '**********code to open all valid com ports associated with the above device
        If ftdi.noofdevices("") >= 1 Then
            Dim tmpbytebuffer(64) As Byte
            Dim deviceindexes As List(Of Integer)
            Dim deviceidx As Integer = 0
            Dim tmpstatus As FT_STATUS
            Dim finddevice As Integer()
            Dim deviceserial As List(Of String)

            finddevice = ftdi.finddevices({"US232R", "FT232R", "USB-RS232 Cable", "Chipi-X", "USB Null Modem Cable"})
            deviceserial = New List(Of String)

            deviceindexes = New List(Of Integer)
            For idx As Integer = 0 To UBound(finddevice)
                deviceindexes.Add(finddevice(idx))
            Next

            For idx As Integer = 0 To deviceindexes.Count - 1
                tmpstatus = FT_ListDevices(deviceindexes(idx), tmpbytebuffer, &H40000001)
                ' The serial is the ASCII text up to the first zero byte. The buffer must contain
                ' a zero byte, because IndexOf returns -1 otherwise.
                If tmpstatus = FT_STATUS.FT_OK Then deviceserial.Add(System.Text.Encoding.ASCII.GetString(tmpbytebuffer, 0, Array.IndexOf(tmpbytebuffer, CType(0, Byte))))
            Next

            'Check COM port first
            For deviceidx = 0 To deviceserial.Count - 1
                If deviceserial(deviceidx) = instrument.ftdicomserialno Then
                    tmpstatus = FT_Open(deviceindexes(deviceidx), ftdi_com_handle)
                    ' Removing from both lists keeps deviceserial and deviceindexes aligned. Exit
                    ' For is required because the list has just shrunk under the loop index.
                    deviceserial.RemoveAt(deviceidx)
                    deviceindexes.RemoveAt(deviceidx)
                    Exit For
                End If
            Next
            For deviceidx = 0 To deviceserial.Count - 1
                If deviceserial(deviceidx) = instrument.ftdiprintserialno Then
                    tmpstatus = FT_Open(deviceindexes(deviceidx), ftdi_print_handle)
                    deviceserial.RemoveAt(deviceidx)
                    deviceindexes.RemoveAt(deviceidx)
                    Exit For
                End If
            Next
            For deviceidx = 0 To deviceserial.Count - 1
                If deviceserial(deviceidx) = instrument.ftdirfmserialno Then
                    tmpstatus = FT_Open(deviceindexes(deviceidx), ftdi_rfm_handle)
                    deviceserial.RemoveAt(deviceidx)
                    deviceindexes.RemoveAt(deviceidx)
                    Exit For
                End If
            Next
        End If
    End Sub

    '*********this is where we set the comcontrol parameters for the three ports
    Public Sub setSerialPorts()

        ' Configures each open handle and skips any handle left at 0. The COM and printer ports
        ' take baud and word length from config, where word length 0 means 7 data bits with even
        ' parity and any other value means 8 bits without parity. They then get no flow control,
        ' purged buffers and 3-second timeouts, each step running only if the previous one
        ' succeeded. The RFM port is fixed at 9600 baud 8N1 with DTR/DSR flow control, and DTR and
        ' RTS raised.
        Dim ftdi_status As FT_STATUS
        If ftdi_com_handle <> 0 Then
            ftdi_status = FT_SetBaudRate(ftdi_com_handle, config.serial.baud)
            If ftdi_status = FT_STATUS.FT_OK Then
                If config.serial.wordlen = 0 Then
                    ftdi_status = FT_SetDataCharacteristics(ftdi_com_handle, FT_BITS.FT_BITS_7, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_EVEN) ' entry indicating protocol
                Else
                    ftdi_status = FT_SetDataCharacteristics(ftdi_com_handle, FT_BITS.FT_BITS_8, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_NONE) ' entry indicating protocol
                End If
            End If
            If ftdi_status = FT_STATUS.FT_OK Then
                ftdi_status = FT_SetFlowControl(ftdi_com_handle, FT_FLOW.FT_FLOW_NONE, 0, 0)
            End If
            If ftdi_status = FT_STATUS.FT_OK Then
                ftdi_status = FT_Purge(ftdi_com_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
            End If
            If ftdi_status = FT_STATUS.FT_OK Then
                ftdi_status = FT_SetTimeouts(ftdi_com_handle, 3000, 3000)
            End If

        End If

        If ftdi_print_handle <> 0 Then
            ftdi_status = FT_SetBaudRate(ftdi_print_handle, config.record.printerbaud)
            If ftdi_status = FT_STATUS.FT_OK Then
                If config.record.printerwordlen = 0 Then
                    ftdi_status = FT_SetDataCharacteristics(ftdi_print_handle, FT_BITS.FT_BITS_7, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_EVEN) ' entry indicating protocol
                Else
                    ftdi_status = FT_SetDataCharacteristics(ftdi_print_handle, FT_BITS.FT_BITS_8, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_NONE) ' entry indicating protocol
                End If
            End If
            If ftdi_status = FT_STATUS.FT_OK Then
                ftdi_status = FT_SetFlowControl(ftdi_print_handle, FT_FLOW.FT_FLOW_NONE, 0, 0)
            End If
            If ftdi_status = FT_STATUS.FT_OK Then
                ftdi_status = FT_Purge(ftdi_print_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
            End If
            If ftdi_status = FT_STATUS.FT_OK Then
                ftdi_status = FT_SetTimeouts(ftdi_print_handle, 3000, 3000)
            End If
        End If
        If ftdi_rfm_handle <> 0 Then
            ftdi_status = FT_SetBaudRate(ftdi_rfm_handle, 9600)
            If ftdi_status = FT_STATUS.FT_OK Then ftdi_status = FT_SetDataCharacteristics(ftdi_rfm_handle, FT_BITS.FT_BITS_8, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_NONE) ' entry indicating protocol
            If ftdi_status = FT_STATUS.FT_OK Then ftdi_status = FT_SetFlowControl(ftdi_rfm_handle, FT_FLOW.FT_FLOW_DTR_DSR, 0, 0)
            If ftdi_status = FT_STATUS.FT_OK Then FT_SetDtr(ftdi_rfm_handle)
            If ftdi_status = FT_STATUS.FT_OK Then FT_SetRts(ftdi_rfm_handle)
            If ftdi_status = FT_STATUS.FT_OK Then ftdi_status = FT_Purge(ftdi_rfm_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
            If ftdi_status = FT_STATUS.FT_OK Then ftdi_status = FT_SetTimeouts(ftdi_rfm_handle, 3000, 3000)
        End If

        ' USB comms are opened only when the activesync service setting is 0.
        If config.service.activesyncenabled = 0 Then
            USBCommsOpen()
        End If

    End Sub

    ''' <summary>
    ''' Reads one line from comport, polling every 50 ms, until termchr arrives or timeoutsec
    ''' passes; the deadline covers the whole line, not each byte. The terminator is not stored.
    ''' With addlf, the function waits 100 ms and consumes one more byte, returning True only if
    ''' that byte arrived. On timeout it returns False, and instring keeps the partial text.
    ''' </summary>
    Public Function inputstring(ByRef instring As String, ByRef comport As SerialPort, Optional ByVal termchr As Byte = 13, Optional ByVal addlf As Boolean = True, Optional ByVal timeoutsec As Integer = 10) As Boolean
        Dim received As Byte
        Dim timenow As DateTime
        instring = ""
        timenow = Now.AddSeconds(timeoutsec)
        Do
            Do While comport.BytesToRead = 0 And Now < timenow
                Thread.Sleep(50)
            Loop
            If comport.BytesToRead > 0 Then
                received = comport.ReadByte
                If received <> termchr Then
                    instring = instring & Chr(received)
                End If
            End If
        Loop Until received = termchr Or Now > timenow
        If received = termchr Then
            If addlf Then
                Dim t As New Stopwatch
                t.Reset()
                t.Start()
                Do
                    Thread.Sleep(50)
                Loop Until t.ElapsedMilliseconds >= 100

                If comport.BytesToRead > 0 Then
                    received = comport.ReadByte
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Parses the line as a Byte. Text that is not a number from 0 to 255, including an empty line
    ''' after a timeout, gives 0, so "300" reads as 0.
    ''' </summary>
    Public Sub inputbyte(ByRef inbyte As Integer, ByRef comport As SerialPort)
        Dim instring As String = ""
        inputstring(instring, comport, 13, True, 10)
        Try
            inbyte = Convert.ToByte(instring)
        Catch ex As Exception
            inbyte = 0
        End Try
    End Sub

    ''' <summary>
    ''' The range is that of Int16, so "40000" and non-numeric text both give 0, even though the
    ''' target is an Integer.
    ''' </summary>
    Public Sub inputinteger(ByRef ininteger As Integer, ByRef comport As SerialPort)
        Dim instring As String = ""
        inputstring(instring, comport, 13, True, 10)
        Try
            ininteger = Convert.ToInt16(instring)
        Catch ex As Exception
            ininteger = 0
        End Try
    End Sub

    Public Sub inputshort(ByRef inshort As Integer, ByRef comport As SerialPort)
        inputinteger(inshort, comport)
    End Sub

    ''' <summary>
    ''' No exception is caught here: text that does not convert, including an empty line after a
    ''' timeout, raises FormatException to the caller. Conversion uses the current culture's decimal
    ''' separator.
    ''' </summary>
    Public Sub inputdouble(ByRef indouble As Double, ByRef comport As SerialPort)
        Dim instring As String = ""
        inputstring(instring, comport, 13, True, 10)
        indouble = Convert.ToDouble(instring)
    End Sub

    ''' <summary>
    ''' Same as inputdouble but for Single; text that does not convert throws.
    ''' </summary>
    Public Sub inputsingle(ByRef insingle As Single, ByRef comport As SerialPort)
        Dim instring As String = ""
        inputstring(instring, comport, 13, True, 10)
        insingle = Convert.ToSingle(instring)
    End Sub

    Public Sub inputfloat(ByRef infloat As Single, ByRef comport As SerialPort)
        inputsingle(infloat, comport)
    End Sub

    ''' <summary>
    ''' Checks methods.selected against the method settings. With methods off, only 0 is valid; with
    ''' methods on and hidenom clear, any index inside items is valid. With hidenom set and two or
    ''' more items, indexes 0 and 1 are excluded, so with 5 items 1 fails and 3 passes. With hidenom
    ''' set and fewer than 2 items, only 0 passes.
    ''' </summary>
    Public Function validateselectedmethod() As Boolean
        If methods.usemethods Then
            If methods.hidenom Then
                If methods.items.Count >= 2 And methods.selected >= 2 And methods.selected < methods.items.Count Then
                    Return True
                Else
                    If methods.items.Count < 2 Then
                        If methods.selected = 0 Then
                            Return True
                        End If
                    End If
                    Return False
                End If
            Else
                If methods.selected >= 0 And methods.selected < methods.items.Count Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            If methods.selected <> 0 Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Picks the default method index, then passes that method's settemp to the temperature
    ''' controller. With methods on, hidenom set and more than two items, the default is 2; in every
    ''' other case it is 0. items must not be empty, because of the final lookup.
    ''' </summary>
    Public Sub setupdefaultselectedmethod()
        If methods.usemethods Then
            If methods.hidenom = 0 Then
                methods.selected = 0
            Else
                If methods.items.Count > 2 Then
                    methods.selected = 2
                Else
                    methods.selected = 0
                End If
            End If
        Else
            methods.selected = 0
        End If

        tec.changepeltiersetpoint(methods.items(methods.selected).settemp)
    End Sub

    ''' <summary>
    ''' With methods off, item 1 copies scale, TC, resolution and tube length from item 0, so both
    ''' entries use the same measurement settings. items must hold at least two entries.
    ''' </summary>
    Public Sub setupzerospanmethods()
        If methods.usemethods = 0 Then
            methods.items(1).scale = methods.items(0).scale
            methods.items(1).tc = methods.items(0).tc
            methods.items(1).resol = methods.items(0).resol
            methods.items(1).tubelength = methods.items(0).tubelength
        End If
    End Sub

    ''' <summary>
    ''' The allowed magnitude is 10^(n+1), where n is the low three bits of numformat. For &amp;H23,
    ''' n is 3, so values from -10000 to 10000 are valid and 12345 is not.
    ''' </summary>
    Public Function validreading(ByVal reading As Double, ByVal numformat As Integer) As Boolean
        If reading > 10 ^ ((numformat And 7) + 1) Or reading < 10 ^ ((numformat And 7) + 1) * -1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' Formats with the decimal places from dformToStringFormat. A value outside validreading's
    ''' range becomes dashes of the same shape: for &amp;H23, 1.5 gives "1.50" and 20000 gives
    ''' "---.--" (three digits, then two decimals).
    ''' </summary>
    Public Function formatreading(ByVal reading As Double, ByVal numformat As Integer) As String
        Dim b4dp As String = ""
        Dim af4dp As String
        Dim resultst As String = ""

        resultst = reading.ToString(dformToStringFormat(numformat))

        If Not validreading(reading, numformat) Then
            b4dp = New String("-", numformat And 7)
            af4dp = New String("-", (numformat And &HF0) / 16)
            resultst = b4dp
            If af4dp <> "" Then
                resultst = resultst & "." & af4dp
            End If
        End If

        Return (resultst)

    End Function


    ''' <summary>
    ''' Draws the user block of the header strip at headerinfowidth. The success colour and
    ''' logged-in icon are used when a user is logged in or user 2's PIN equals the disabling PIN;
    ''' otherwise the warning colour and the other icon are used. The icon is cut from a strip
    ''' bitmap at y 40 or y 20. With update_headerinfowidth, the cursor advances 4 before the icon
    ''' and 18 after it, 22 in total, matching the block width.
    ''' </summary>
    Public Sub drawHeaderUserLoggedIn(ByRef g As Graphics, Optional ByVal update_headerinfowidth As Boolean = True)
        Dim dsrcrect As Rectangle
        Dim dscrrect As Rectangle
        Dim disabledpin As Boolean = False
        Dim ycoord As Integer

        If users.member.Count > 2 Then
            If users.member(2).pin = users.disablingpin() Then disabledpin = True
        End If

        If users.loggedin <> 0 Or disabledpin Then
            g.FillRectangle(New SolidBrush(COLOUR_HEADER_SUCCESS), headerinfowidth, 0, 22, headerheight)
            ' There is a single space just to break up the icons a little
            If update_headerinfowidth Then headerinfowidth += 2 + 2
            ycoord = 40
        Else
            g.FillRectangle(New SolidBrush(COLOUR_HEADER_WARNING), headerinfowidth, 0, 22, headerheight)
            ' There is a single space just to break up the icons a little
            If update_headerinfowidth Then headerinfowidth += 2 + 2
            ycoord = 20

        End If

        dsrcrect = New Rectangle(0, ycoord, 14, 20)
        dscrrect = New Rectangle(headerinfowidth, 10, 14, 20)
        g.DrawImage(My.Resources.bm_usericons, dscrrect, dsrcrect, GraphicsUnit.Pixel)
        If update_headerinfowidth Then headerinfowidth += 12 + 6
    End Sub

    ''' <summary>
    ''' Draws the 120-pixel temperature block of the header strip: background colour and icon column
    ''' by controller status, then a status icon, the setpoint and the measured temperature. The
    ''' cursor advances 8, 12, 18, 38 and 44 pixels, 120 in total, so the next block starts right
    ''' after it. animationstep is Static and persists across calls, so while the status stays
    ''' unstable each redraw shows the next of icons 1 to 4.
    ''' </summary>
    Public Sub drawHeaderPeltierData(ByRef g As Graphics)
        Static animationstep As Integer = 0

        ' Status is recalculated only when temperature control is enabled; mode 0 forces the
        ' disabled status. A status with no Case below leaves iconindex at 0.
        If config.temp.mode <> 0 Then
            tec.teccontrol.calcstatus()
        Else
            tec.teccontrol.status = tec.classteccontrol.statuses.disabled
        End If

        Dim statusbrush As SolidBrush
        Dim iconcolumn As Integer
        If tec.teccontrol.status = tec.classteccontrol.statuses.stable Then
            statusbrush = New SolidBrush(COLOUR_HEADER_SUCCESS)
            iconcolumn = 2
        ElseIf tec.teccontrol.status = tec.classteccontrol.statuses.notready Or tec.teccontrol.status = tec.classteccontrol.statuses.startingup Or tec.teccontrol.status = tec.classteccontrol.statuses.unstable Then
            statusbrush = New SolidBrush(COLOUR_HEADER_WARNING)
            iconcolumn = 1
        Else
            statusbrush = New SolidBrush(COLOUR_HEADER_DANGER)
            iconcolumn = 0
        End If

        g.FillRectangle(statusbrush, headerinfowidth, 0, 120, headerheight)
        headerinfowidth += 8
        g.DrawImage(bm_peltiericons(0, iconcolumn), headerinfowidth, 10)
        headerinfowidth += 12

        Dim iconindex As Integer
        Select Case tec.teccontrol.status
            Case tec.classteccontrol.statuses.stable
                iconindex = 5
            Case tec.classteccontrol.statuses.notready, tec.classteccontrol.statuses.startingup, tec.classteccontrol.statuses.errorprobes, tec.classteccontrol.statuses.errorcomms
                iconindex = 6
            Case tec.classteccontrol.statuses.unstable
                If animationstep = 0 Then
                    iconindex = 1
                ElseIf animationstep = 1 Then
                    iconindex = 2
                ElseIf animationstep = 2 Then
                    iconindex = 3
                Else
                    iconindex = 4
                End If
                animationstep += 1
                If animationstep > 3 Then animationstep = 0
        End Select

        g.DrawImage(bm_peltiericons(iconindex, iconcolumn), headerinfowidth, 10)
        headerinfowidth += 18

        Dim tempstr As String = "--.-"
        If methods IsNot Nothing Then
            ' The setpoint is shown only while methods.selected indexes an existing method;
            ' otherwise "--.-" is drawn. A value of -99 on temperature channel 4 is shown as
            ' "-.-".
            If methods.selected < methods.items.Count Then tempstr = tec.teccontrol.setpoint.ToString("0.0")
        End If
        g.DrawString(tempstr, stdsmallnarrowfont, stdbrush, headerinfowidth, 10)
        headerinfowidth += 38

        tempstr = "-.-"
        If tec.teccontrol.tempdegc(4) <> -99 Then tempstr = tec.teccontrol.tempdegc(4).ToString("0.0")
        g.DrawString(tempstr, stdsmallnarrowfont, stdbrush, headerinfowidth, 10)
        headerinfowidth += 44
    End Sub

    ''' <summary>
    ''' Draws the time as 24-hour HH:mm in a 60-pixel block of the given colour; the cursor advances
    ''' 56 pixels.
    ''' </summary>
    Public Sub drawHeaderTime(ByRef g As Graphics, ByVal backcolour As Color)
        Dim bitmapwidth As Integer
        Dim timenow As DateTime = Now
        bitmapwidth = headerinfobitmap.Width
        Dim tsize As SizeF
        Dim timestr As String
        timestr = timenow.Hour.ToString("00") & ":" & timenow.Minute.ToString("00")
        tsize = g.MeasureString(timestr, stdsmallnarrowfont)
        g.FillRectangle(New SolidBrush(backcolour), headerinfowidth, 0, 60, headerheight)
        headerinfowidth += 8
        g.DrawString(timestr, stdsmallnarrowfont, stdbrush, headerinfowidth, 10)
        headerinfowidth += 48
    End Sub

    ''' <summary>
    ''' Builds a string from bytes startpos to endpos inclusive, one character per byte, with endpos
    ''' clamped to the last index. For {65, 66, 67} with startpos 0 and endpos 10, the result is
    ''' "ABC".
    ''' </summary>
    Public Function convertarrayofbytestostring(ByRef arrayofbytes() As Byte, ByVal startpos As Integer, ByVal endpos As Integer) As String
        Dim rtn As String = ""
        Dim i As Integer
        If endpos >= UBound(arrayofbytes) Then endpos = UBound(arrayofbytes)
        For i = startpos To endpos
            rtn &= Chr(arrayofbytes(i))
        Next
        Return rtn
    End Function

    ''' <summary>
    ''' Adjusts a display format to the reading in the global result and to the selected method's
    ''' resolution. The low three bits hold the digits before the point, bits 4 to 7 the digits
    ''' after it, and bit 3 a sign flag. Resolution moves digits between the two parts, and a
    ''' non-negative reading gets one more leading digit plus the sign flag. While the reading would
    ''' round up past the leading digits, one decimal place moves to the integer part; if no
    ''' decimals remain, the original split is kept.
    ''' </summary>
    Public Function calcdform(ByVal dform As Integer) As Integer
        Dim origaf4dp, origb4dp, af4dp As Integer
        Dim b4dp As Integer = dform And 7
        Dim signflag As Integer = dform And 8
        af4dp = (dform And &HF0) >> 4
        b4dp += 1 - methods.items(methods.selected).resol
        af4dp += methods.items(methods.selected).resol - 1
        If result.reading >= 0 Then
            b4dp += 1
            signflag = 8
        ElseIf result.reading < 0 And result.reading > -1 And af4dp = 5 Then
            af4dp -= 1
        End If
        origb4dp = b4dp
        origaf4dp = af4dp

        Dim done As Integer = 0
        Dim limit As Double
        ' Worked example: dform &H23, resolution 1, reading 12345.6. The counts start at 3 and 2,
        ' and the positive reading makes them 4 and 2 with flag 8. The limit 10^4 - 0.005 =
        ' 9999.995 is exceeded, so the counts become 5 and 1. The next limit, 99999.95, is not
        ' exceeded, so the result is 5 Or 8 Or 16 = 29 (&H1D).
        While done = 0
            limit = 10 ^ b4dp
            limit -= 5 / 10 ^ (af4dp + 1)
            If Math.Abs(result.reading) >= limit Then
                If af4dp > 0 Then
                    af4dp -= 1
                    b4dp += 1
                Else
                    done = -1
                    b4dp = origb4dp
                    af4dp = origaf4dp
                End If
            Else
                done = -1
            End If
        End While
        af4dp <<= 4
        Dim rtn As Integer = b4dp Or signflag Or af4dp
        Return rtn
    End Function

    ''' <summary>
    ''' Maps config.read.response 2, 1 and any other value to Av values of 90, 45 and 6, and sends
    ''' the chosen value with polsensor.sendAv.
    ''' </summary>
    Public Sub updatereadresponse()
        If config.read.response = 2 Then
            optics.Av = 90
        ElseIf config.read.response = 1 Then
            optics.Av = 45
        Else
            optics.Av = 6
        End If
        polsensor.sendAv(optics.Av)
    End Sub

    Public Sub drawPolBufBar(ByVal peakav As Integer, ByRef bsprogressbar As BSVertProgressBar)
        bsprogressbar.value = polsensor.pol.polbufperfull
    End Sub

    ''' <summary>
    ''' Formats tf into a fixed-width string without .NET formatting. In dform, bits 0 to 2 give the
    ''' digits before the point (clamped to 1..6), bits 4 to 6 the digits after it, and bit 3, when
    ''' set, removes the sign column. Leading zeros become spaces except the units digit, a value
    ''' out of range becomes dashes, and rounding is done by adding half of the last place. Bit 7 is
    ''' cleared on entry and then reused to mean "a non-zero digit has been written".
    ''' </summary>
    Public Sub variabledisplay(ByVal tf As Double, ByVal dform As Integer, ByRef outputstr As String)
        Dim digit As Integer
        Dim divisor As Double
        Dim buffer(100) As Byte
        Dim bufpos As Integer = 0
        dform = dform And 127
        Dim negative As Integer
        Dim b4dp As Integer = dform And 7
        If b4dp > 6 Then
            b4dp = 6
        ElseIf b4dp = 0 Then
            b4dp = 1
        End If
        Dim af4dp As Integer = (dform And &H70) / 16
        If tf < 0 Then
            negative = 1
            tf *= -1
        Else
            negative = 0
        End If

        Dim ctr As Integer = 0
        divisor = 0.5
        While ctr < af4dp
            divisor /= 10
            ctr += 1
        End While
        ' Half a unit of the last place is added so that truncating the digits rounds. A negative
        ' value that then stays below one unit rounds to zero and loses its sign: -0.004 with two
        ' decimals becomes 0.009, which is under 0.01, so no minus is shown.
        tf += divisor
        If negative = 1 And tf < divisor * 2 Then negative = 0

        ctr = 1
        divisor = 10
        While ctr < b4dp
            divisor *= 10
            ctr += 1
        End While

        ' With bit 3 clear, a sign column is added: a space for a positive value or '-' for a
        ' negative one.
        If (dform And 8) = 0 Then
            If negative = 0 Then
                buffer(bufpos) = 32
            Else
                buffer(bufpos) = 45
            End If
            bufpos += 1
        End If

        ' divisor is now 10^b4dp. A value at or above it does not fit, so every digit position,
        ' and each decimal after a '.', is filled with '-'.
        If tf >= divisor Then
            ctr = 1
            Do
                buffer(bufpos) = 45
                bufpos += 1
                ctr += 1
            Loop Until ctr = b4dp + 1
            If af4dp <> 0 Then
                buffer(bufpos) = 46
                bufpos += 1
                ctr = 1
                Do
                    buffer(bufpos) = 45
                    bufpos += 1
                    ctr += 1
                Loop Until ctr = af4dp + 1
            End If
        Else
            ctr = 1
            ' Worked example: 3.14159 with dform &H23 becomes 3.14659 after rounding. Divisors 100
            ' and 10 give spaces, 1 gives '3', and the decimals give '1' and '4', so the output is
            ' the sign space followed by "  3.14".
            Do
                divisor /= 10
                If tf < divisor Then
                    ' Once a digit has been written, bit 7 is set, so later zeros print as '0'
                    ' rather than as spaces; the last integer position always prints '0'.
                    If (ctr = b4dp) Or (dform And &H80) Then
                        buffer(bufpos) = 48
                    Else
                        buffer(bufpos) = 32
                    End If
                    bufpos += 1
                Else
                    digit = Fix(tf / divisor + 48)
                    buffer(bufpos) = digit
                    bufpos += 1
                    tf -= (digit - 48) * divisor
                    dform = dform Or &H80
                End If
                ctr += 1
            Loop Until ctr = b4dp + 1
            If af4dp <> 0 Then
                buffer(bufpos) = 46
                bufpos += 1
                ctr = 1
                Do
                    tf *= 10
                    digit = Fix(tf + 48)
                    buffer(bufpos) = digit
                    bufpos += 1
                    tf = tf - digit + 48
                    ctr += 1
                Loop Until ctr = af4dp + 1
            End If
        End If
        ' The terminating zero marks the end of buffer; the copy stops at bufpos - 2, so the
        ' terminator is left out.
        buffer(bufpos) = 0
        bufpos += 1

        outputstr = ""
        Dim i As Integer
        For i = 0 To bufpos - 2
            outputstr = outputstr & Chr(buffer(i))
        Next
    End Sub

    ''' <summary>
    ''' Empty text counts as all digits.
    ''' </summary>
    Private Function isonlynumbers(ByVal data As String) As Boolean
        If data <> "" Then
            Dim notnumber As Boolean = False
            Dim i As Integer
            For i = 0 To data.Length - 1
                If Not "0123456789".Contains(data.Substring(i, 1)) Then notnumber = True
            Next
            Return Not notnumber
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads "dd/mm/yy HH:mm" (14 characters) or "dd/mm/yy HH:mm:ss" (17) by fixed positions.
    ''' Separators are not checked and the year is 2000 + yy, so "25/12/23 14:30" becomes 2023-12-25
    ''' 14:30. A field that is not all digits, or out of range, returns False.
    ''' </summary>
    Public Function convertdatestrtodate(ByVal datestr As String, ByRef datevalue As DateTime) As Boolean
        Try
            If datestr.Length = "dd/mm/yy HH:mm".Length Then
                If isonlynumbers(datestr.Substring(6, 2)) And isonlynumbers(datestr.Substring(3, 2)) And isonlynumbers(datestr.Substring(0, 2)) And isonlynumbers(datestr.Substring(9, 2)) And isonlynumbers(datestr.Substring(12, 2)) Then
                    Dim newdate As New DateTime(2000 + CInt(datestr.Substring(6, 2)), CInt(datestr.Substring(3, 2)), CInt(datestr.Substring(0, 2)), CInt(datestr.Substring(9, 2)), CInt(datestr.Substring(12, 2)), 0)
                    datevalue = newdate
                    Return True
                End If
            End If
            If datestr.Length = "dd/mm/yy HH:mm:ss".Length Then
                ' Only the date and hour-minute fields are checked for digits here. The seconds
                ' field is checked by CInt, and a failed conversion is caught and returns False.
                If isonlynumbers(datestr.Substring(6, 2)) And isonlynumbers(datestr.Substring(3, 2)) And isonlynumbers(datestr.Substring(0, 2)) And isonlynumbers(datestr.Substring(9, 2)) And isonlynumbers(datestr.Substring(12, 2)) Then
                    Dim newdate As New DateTime(2000 + CInt(datestr.Substring(6, 2)), CInt(datestr.Substring(3, 2)), CInt(datestr.Substring(0, 2)), CInt(datestr.Substring(9, 2)), CInt(datestr.Substring(12, 2)), CInt(datestr.Substring(15, 2)))
                    datevalue = newdate
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes leading spaces, an optional minus sign and any spaces after it, so "  -  12.5"
    ''' becomes "-12.5"; trailing spaces are kept. The text must contain a non-space character,
    ''' because otherwise the scans index past the end.
    ''' </summary>
    Public Function reformatbsnumberstring(ByVal indata As String) As String
        Dim i As Integer = 0
        Dim sign As String = ""
        Do While indata.Substring(i, 1) = " "
            i += 1
        Loop
        If indata.Substring(i, 1) = "-" Then
            sign = "-"
            i += 1
        End If
        indata = indata.Substring(i)
        i = 0
        Do While indata.Substring(i, 1) = " "
            i += 1
        Loop
        Return sign & indata.Substring(i)
    End Function

    ''' <summary>
    ''' Waits up to one second, polling every 50 ms, and reports whether a byte is waiting; no byte
    ''' is consumed.
    ''' </summary>
    Public Function comportwaitforbyte(ByRef comport As SerialPort) As Boolean
        Dim timeout As DateTime = Now.AddSeconds(1)
        Do While comport.BytesToRead = 0 And Now < timeout
            Thread.Sleep(50)
        Loop
        Return comport.BytesToRead > 0
    End Function

    ''' <summary>
    ''' Menu loop over settings backups, each a subfolder of dbPath. The last list entry creates a
    ''' new backup, named by default from the current time. Other entries offer restore or delete,
    ''' confirmed with Yes (result 4). Restore replaces the database files, except language.sdf,
    ''' with the backup's files and ends the loop. The instrument and calibration data are then
    ''' reloaded, the calibration resent and the LED dialog run, and the user is asked to
    ''' power-cycle. The loop also ends when the list reports quit.
    ''' </summary>
    Public Sub backuprestoresettings()
        Dim dbdir As New DirectoryInfo(dbPath)
        Dim backupname As String
        Dim restored As Boolean = False
        backupname = ""
        Do
            Dim selected As Integer
            Dim backupdirs() As DirectoryInfo = dbdir.GetDirectories()
            Dim backuplist() As String
            Dim liststring As String = ""
            For Each backupdir As DirectoryInfo In backupdirs
                liststring = liststring & backupdir.Name & vbTab
            Next
            liststring &= "Create new..."
            ' The list is tab-joined and then split, so with no backups it holds only the create
            ' entry, at index 0; the last index always means "create".
            backuplist = liststring.Split(vbTab)
            selected = 0
            alist.autolistfromarray(selected, "Backup / Restore Settings", backuplist, False)
            If alist.action = classalist.actionresult.selected Then
                If selected = backuplist.Count - 1 Then
                    Dim dbfiles() As FileInfo = dbdir.GetFiles("*.*")
                    liststring = ""
                    alphain.title = "Backup Name"
                    alphain.caption = "Name:"
                    alphain.text = Now.ToString("yyMMdd-HHmmss")
                    alphain.maxtextlen = 15
                    alphain.lcase = True
                    alphain.allowcase = False
                    alphain.showdialog()
                    If alphain.action = classalphain.alphainaction.enter Then
                        Dim newdir As New DirectoryInfo(dbdir.FullName & alphain.text)
                        ' An existing folder of that name is refused, so an existing backup is
                        ' never written over.
                        If Not newdir.Exists Then
                            backupsettings(alphain.text)
                        Else
                            msgpopup.showdialog(lang.dialogs(9), "Backup already exists with this name.", "Quit,,,", 3, False, False, False, False, False, False, False)
                        End If
                    End If
                Else
                    Dim actionidx As Integer = 0
                    backupname = CStr(alist.items(selected))
                    Dim actions() As String = {"Restore from", "Delete backup"}
                    alist.autolistfromarray(actionidx, backupname, actions, False)
                    If alist.action = classalist.actionresult.selected Then
                        If msgpopup.showdialog(lang.dialogs(9), "Are you sure you want to " & actions(actionidx).ToLower & " " & backupname & "?", "Quit,,Yes,No", 3, False, False, False, False, False, False, False) = 4 Then
                            If actionidx = 0 Then
                                Dim currentfiles() As FileInfo = dbdir.GetFiles("*.*")
                                ' Current files are deleted before the copy, so files absent from
                                ' the backup do not remain; language.sdf is kept on both sides.
                                For Each currentfile As FileInfo In currentfiles
                                    If currentfile.Name <> "language.sdf" Then currentfile.Delete()
                                Next
                                Dim sourcedir As New DirectoryInfo(dbPath & backuplist(selected) & "\")
                                Dim sourcefiles() As FileInfo = sourcedir.GetFiles()
                                For Each sourcefile As FileInfo In sourcefiles
                                    If sourcefile.Name <> "language.sdf" Then sourcefile.CopyTo(dbdir.FullName & "\" & sourcefile.Name)
                                Next
                                ' Setting quit here is what ends the outer loop after a restore.
                                alist.action = classalist.actionresult.quit
                                restored = True
                            Else
                                ' Files are deleted first because DirectoryInfo.Delete without the
                                ' recursive flag fails on a folder that is not empty.
                                Dim deletedir As New DirectoryInfo(dbPath & backupname)
                                Dim deletefiles() As FileInfo = deletedir.GetFiles("*.*")
                                For Each deletefile As FileInfo In deletefiles
                                    deletefile.Delete()
                                Next
                                deletedir.Delete()
                                syslog.add(CType(5, classsyslog.types), "Memory restoration deleted. (" & backupname & ")")
                            End If
                        End If
                    Else
                        ' Backing out of the action list resets the action, so the outer loop
                        ' shows the backup list again instead of quitting.
                        alist.action = classalist.actionresult.none
                    End If
                End If
            End If
        Loop Until alist.action = classalist.actionresult.quit

        If restored Then
            instrument.load()
            calib.load()
            polsensor.sendpolcalib()
            ' The LED dialog runs with aimabsod set to 0.5, and the sensor's stored settings are
            ' saved before the restore is logged.
            MenuServiceSettingsLEDAuto.aimabsod = 0.5
            MenuServiceSettingsLEDAuto.ShowDialog()
            polsensor.pol.savenv()
            syslog.add(CType(5, classsyslog.types), "Memory restored from backup. (" & backupname & ")")
            msgpopup.showdialog(lang.dialogs(9), "Settings restored.  Please restart instrument by unplugging and reconnecting the instrument to the power supply.", ",,,", 2, False, False, False, False, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Copies every file directly in dbPath, language.sdf included, into a new subfolder.
    ''' Subfolders, including earlier backups, are not copied. The file list is read before the
    ''' folder is created.
    ''' </summary>
    Public Sub backupsettings(ByVal backupname As String)
        Dim dbdir As New DirectoryInfo(dbPath)
        Dim dbfiles() As FileInfo = dbdir.GetFiles("*.*")
        dbdir.CreateSubdirectory(backupname)
        For Each dbfile As FileInfo In dbfiles
            dbfile.CopyTo(dbdir.FullName & backupname & "\" & dbfile.Name)
        Next
    End Sub

    ''' <summary>
    ''' Returns the last IPv4 address of the host entry, or an empty string if there is none.
    ''' </summary>
    Public Function GetIPv4Address() As String
        Dim rtn As String
        Dim hostentry As IPHostEntry
        Dim hostname As String = Dns.GetHostName()
        hostentry = Dns.GetHostEntry(hostname)
        rtn = String.Empty
        For Each ipaddr As IPAddress In hostentry.AddressList
            If ipaddr.AddressFamily = AddressFamily.InterNetwork Then rtn = ipaddr.ToString
        Next
        Return rtn
    End Function

    ''' <summary>
    ''' Returns False only for the loopback address; an empty result, when no IPv4 address is
    ''' listed, returns True.
    ''' </summary>
    Public Function EthernetConnected() As Boolean
        Dim loopbackaddress As String = "127.0.0.1"
        If GetIPv4Address() = loopbackaddress Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A waiting client is accepted only while no client is held, so one connection is served at a
    ''' time and later ones wait in the listener.
    ''' </summary>
    Private Sub tcpservertimercheckconnection_Tick() Handles tcpservertimercheckconnection.Tick
        If tcpserver.Pending = True And IsNothing(mytcpclient) Then
            mytcpclient = tcpserver.AcceptTcpClient
            mytcpstream = mytcpclient.GetStream
        End If
    End Sub


    ''' <summary>
    ''' Fires after 10 s without traffic. It closes and clears the stream and the client, so the
    ''' next pending client can be accepted, then disables itself until the next read or write
    ''' re-arms it.
    ''' </summary>
    Private Sub tcpservertimertimeout_Tick() Handles tcpservertimertimeout.Tick
        If Not IsNothing(mytcpclient) Then
            mytcpstream.Close()
            mytcpstream = Nothing
            mytcpclient.Close()
            mytcpclient = Nothing
        End If
        tcpservertimertimeout.Enabled = False
    End Sub


    ''' <summary>
    ''' Listens on port 23 at the address GetIPv4Address returns and starts the 500 ms accept poll.
    ''' The 10-second idle timeout is prepared but stays disabled until traffic starts it. Returns
    ''' False if the address does not parse, for example when it is empty, or if the listener fails
    ''' to start.
    ''' </summary>
    Public Function TCPServerStart() As Boolean
        Dim port As Integer = 23
        Dim ip As IPAddress


        Try
            ip = IPAddress.Parse(GetIPv4Address)
            tcpserver = New TcpListener(ip, port)
            tcpserver.Start()
            tcpservertimercheckconnection.Interval = 500
            tcpservertimercheckconnection.Enabled = True
            tcpservertimertimeout.Interval = 10000
            tcpservertimertimeout.Enabled = False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stops the listener and the accept poll; a client that was already accepted stays connected
    ''' until the idle timeout or other code closes it.
    ''' </summary>
    Public Function TCPServerStop() As Boolean
        If Not tcpserver Is Nothing Then
            tcpserver.Stop()
            tcpserver = Nothing
            tcpservertimercheckconnection.Enabled = False
        End If
    End Function

    Public Function TCPDataAvailable() As Boolean
        If mytcpstream Is Nothing Then
            Return False
        Else
            Try
                Return mytcpstream.DataAvailable
            Catch nre As NullReferenceException
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Reads whatever is waiting, up to the buffer's 2049 bytes, echoes it back to the client and
    ''' returns it as ASCII; returns an empty string if nothing is waiting. Disabling and
    ''' re-enabling the timeout timer restarts its 10-second count, and this happens even when
    ''' nothing was read.
    ''' </summary>
    Public Function TCPReadData() As String
        Const buffersize As Integer = 2048
        Dim bytesread As Integer
        Dim tcpin(buffersize) As Byte
        Dim inst As String = ""

        If TCPDataAvailable() Then
            bytesread = mytcpstream.Read(tcpin, 0, tcpin.Length)
            If bytesread = 0 Then
            Else
                inst = Encoding.ASCII.GetString(tcpin, 0, bytesread)
                mytcpstream.Write(tcpin, 0, bytesread) ' echo back to terminal
            End If
        End If

        If tcpservertimertimeoutenabled Then
            tcpservertimertimeout.Enabled = False
            tcpservertimertimeout.Enabled = True
        End If
        Return inst
    End Function

    ''' <summary>
    ''' Waits, without sleeping and without a timeout, until a byte is available, then reads exactly
    ''' one byte. mytcpstream must already be set, since it is not checked for Nothing.
    ''' </summary>
    Public Function TCPReadByte() As Byte
        Dim bytesread As Integer
        Const buffersize As Integer = 1
        Dim tcpin(buffersize) As Byte
        Dim inst As String = ""

        While mytcpstream.DataAvailable = False
        End While
        bytesread = mytcpstream.Read(tcpin, 0, 1)
        If tcpservertimertimeoutenabled Then
            tcpservertimertimeout.Enabled = False
            tcpservertimertimeout.Enabled = True
        End If
        Return (tcpin(0))
    End Function

    ''' <summary>
    ''' Write failures, including having no client, are ignored, so callers cannot tell whether the
    ''' text was sent.
    ''' </summary>
    Public Sub TCPWrite(ByVal outstring As String)
        Dim tcpout() As Byte = System.Text.Encoding.ASCII.GetBytes(outstring)
        Try
            mytcpstream.Write(tcpout, 0, tcpout.Length)
        Catch ex As Exception

        End Try
        If tcpservertimertimeoutenabled Then
            tcpservertimertimeout.Enabled = False
            tcpservertimertimeout.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Appends CR LF before sending; TCPWrite already ignores errors.
    ''' </summary>
    Public Sub TCPWriteLine(ByVal outstring As String)
        Try
            TCPWrite(outstring & vbCrLf)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Builds a new bitmap for a progress box: the icon at the left, a background panel from x 69,
    ''' a border, the title at y 10 (lang.names(120) when titletext is empty) and the text at y 40.
    ''' The text uses the small bold font unless stdfont has been switched away from the western
    ''' face. The bitmap is assigned to the picture box and refreshed at once.
    ''' </summary>
    Public Sub drawprogress(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, ByVal text As String, Optional ByVal titletext As String = "")

        Dim newbitmap As New Bitmap(picprogress.Width, picprogress.Height)
        Dim tg As Graphics = Graphics.FromImage(newbitmap)
        If titletext = "" Then titletext = lang.names(120)
        tg.DrawImage(picboxIcon.Image, -4, 0)
        tg.FillRectangle(stdinvbrush, 69, 0, picprogress.Width - 69, picprogress.Height)
        tg.DrawRectangle(stdpen, 0, 0, picprogress.Width - 1, picprogress.Height - 1)

        tg.DrawString(titletext, stdfont, New SolidBrush(Color.Black), 70, 10)
        Dim tf As Font
        tf = stdsmallfont
        If stdfont.Name <> stdwestfontface Then tf = stdfont
        tg.DrawString(text, tf, New SolidBrush(Color.Black), 70, 40)

        picprogress.Image = newbitmap
        picprogress.Refresh()
        tg.Dispose()

    End Sub

    ''' <summary>
    ''' Three-line variant. With no progress text, the title and caption sit at y 17 and y 44; with
    ''' progress text, they move up to y 9 and y 32, and the progress line goes at y 54.
    ''' </summary>
    Public Sub drawprogress(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, ByVal title As String, ByVal caption As String, ByVal progress As String)

        Dim newbitmap As New Bitmap(picprogress.Width, picprogress.Height)
        Dim tg As Graphics = Graphics.FromImage(newbitmap)

        tg.FillRectangle(stdinvbrush, 0, 0, picprogress.Width, picprogress.Height)
        tg.DrawImage(picboxIcon.Image, -4, 7)
        tg.DrawRectangle(stdpen, 0, 0, picprogress.Width - 1, picprogress.Height - 1)
        If progress = "" Then
            tg.DrawString(title, stdfontbold, New SolidBrush(Color.Black), 70, 17)
            tg.DrawString(caption, stdfont, New SolidBrush(Color.Black), 70, 44)
        Else
            tg.DrawString(title, stdfontbold, New SolidBrush(Color.Black), 70, 9)
            tg.DrawString(caption, stdfont, New SolidBrush(Color.Black), 70, 32)
            tg.DrawString(progress, stdfont, New SolidBrush(Color.Black), 70, 54)
        End If

        picprogress.Image = newbitmap
        picprogress.Refresh()
        tg.Dispose()

    End Sub

    ''' <summary>
    ''' Asks for the method's set temperature within the service minimum and maximum, rounds the
    ''' entry to one decimal and clamps it again to those limits. For example, an entry of 25.46 is
    ''' stored as 25.5.
    ''' </summary>
    Friend Sub selectsettemp()
        numin.showdialoglimitedrange(lang.names(52), lang.names(101), methodtoedit.settemp, 18, "", classnumin.states.necessary, classnumin.states.necessary, config.service.mincontroltemp, config.service.maxcontroltemp, False)
        If numin.action = classnumin.actionresults.entered Then
            methodtoedit.settemp = Math.Round(numin.value, 1)
            If methodtoedit.settemp > config.service.maxcontroltemp Then
                methodtoedit.settemp = config.service.maxcontroltemp
            ElseIf methodtoedit.settemp < config.service.mincontroltemp Then
                methodtoedit.settemp = config.service.mincontroltemp
            End If
        End If
    End Sub

    ''' <summary>
    ''' Edits a tab-separated string list in place, where "none" means an empty list. Each pass
    ''' shows the items, preceded by an add entry while fewer than maxnoitems exist. Choosing add
    ''' asks for new text; choosing an item offers edit or delete. The result is written back
    ''' tab-joined, and an emptied list becomes an empty string rather than "none".
    ''' </summary>
    Public Sub editStringList(ByVal title As String, ByRef stringlist As String, ByVal maxnoitems As Integer, Optional ByVal note As String = "", Optional ByVal allowcase As Boolean = True, Optional ByVal lowercase As Boolean = False, Optional ByVal maxtextlen As Integer = 16)
        Dim splitlist() As String
        Dim al As String = ""
        Dim strarr As New List(Of String)
        Dim i, idx, Ctr, len As Integer

        splitlist = stringlist.Split(vbTab)

        alphain.caption = title & ":"
        alphain.allowcase = allowcase
        alphain.note = note
        alphain.maxtextlen = maxtextlen

        If stringlist <> "none" Then
            strarr.AddRange(splitlist)
        End If

        Do
            al = ""
            If strarr.Count < maxnoitems Then al = lang.values(35) & vbTab
            For idx = 0 To strarr.Count - 1
                al = al & strarr(idx) & vbTab
            Next idx
            al = al.TrimEnd(vbTab)

            alist.showdialog(title, al)

            If alist.action = classalist.actionresult.selected Then
                If alist.items(alist.curpos).ToString = lang.values(35) Then
                    alphain.title = lang.values(35)
                    alphain.lcase = lowercase
                    alphain.text = ""
                    If alphain.showdialog() = DialogResult.OK Then strarr.Add(alphain.text)
                Else
                    ' The chosen text is matched against strarr to find its index before the next
                    ' list dialog replaces alist's items; with duplicate entries, the first match
                    ' is the one edited or removed.
                    For Ctr = 0 To alist.items.Count - 1
                        If alist.items(alist.curpos).ToString = strarr(Ctr) Then len = Ctr : Exit For
                    Next
                    If alist.showdialog(CStr(alist.items(alist.curpos)), lang.names(60) & vbTab & lang.names(61)) = DialogResult.OK Then
                        If alist.curpos = 0 Then
                            alphain.title = lang.names(60)
                            alphain.lcase = lowercase
                            alphain.text = strarr(len)
                            If alphain.showdialog = DialogResult.OK Then strarr(len) = alphain.text
                        Else
                            strarr.RemoveAt(len)
                        End If
                        ' Resetting the action keeps the loop going after an edit or a delete.
                        alist.action = classalist.actionresult.none
                    End If
                End If
            End If
        Loop Until alist.action = classalist.actionresult.quit
        stringlist = ""
        For i = 0 To strarr.Count - 1
            stringlist = stringlist & strarr(i) & vbTab
        Next
        stringlist = stringlist.TrimEnd(vbTab)

    End Sub

    ''' <summary>
    ''' Lays out a label and value for a 24-column printer, using literal "\r\n" that
    ''' sendstringtoprinter converts. If the label ends before valuepos and the value ends by column
    ''' 24, both go on one line: "Location:" and "Lab 3" at 0 and 10 give "Location: Lab 3".
    ''' Otherwise the label gets its own line and the value is right-aligned on the next. A value
    ''' over 24 characters prints its first 21 characters plus "..." and then the rest, unpadded, on
    ''' a further line.
    ''' </summary>
    Function format24coldata(ByVal parameter As String, ByVal value As String, ByVal parameterpos As Integer, ByVal valuepos As Integer) As String
        Dim rtn As String
        'Parameterpos contains the first character in the first column
        rtn = ""
        Dim longcombine As Boolean = False
        ' The line starts with parameterpos spaces, and the padding up to valuepos counts them.
        rtn = New String(" ", parameterpos)

        'Special case - the first column (parameter) is longer than 24 columns - just trim the whole lot to 24 characters
        If parameter.Length + parameterpos > 24 Then parameter = parameter.Substring(0, 24) : longcombine = True

        If Not longcombine Then
            'Case 1 - There is an overlap between the parameter and the value columns
            If parameterpos + parameter.Length > valuepos Then longcombine = True
        End If

        If Not longcombine Then
            'Case 2 - The whole lot fits on one line
            If valuepos + value.Length > 24 Then longcombine = True
        End If

        rtn = rtn & parameter
        If longcombine Then
            rtn = rtn & "\r\n"
            If value.Length > 24 Then
                'Case 3 - The value won't even fit on a new line - chop it up
                rtn = rtn & value.Substring(0, 21) & "..." & "\r\n"
                rtn = rtn & value.Substring(21)
                value = ""
            Else
                rtn = rtn & New String(" ", 24 - value.Length)
            End If
        Else
            rtn = rtn & New String(" ", valuepos - rtn.Length)
        End If
        rtn = rtn & value
        rtn = rtn & "\r\n"
        Return rtn
    End Function

    ''' <summary>
    ''' Returns True at once if the logged-in user already has requiredright. For CHANGEMETHOD, if
    ''' user 2 (or failing that user 4) has the disabling PIN, that user is logged in without a
    ''' prompt; for SETUP only user 2 is checked. Otherwise the login dialog runs, and a user
    ''' without the right sees a message. Whenever the result is False, the previous login is
    ''' restored.
    ''' </summary>
    Public Function login(ByVal requiredright As classusers.enumrights, Optional ByVal title As String = "") As Boolean
        Dim beforeloggedin As Byte
        Dim triedcalib As Boolean = False
        Dim userhasoverriderights As Boolean

        beforeloggedin = users.loggedin

        ' rights is a bit set; And with requiredright is non-zero when the bit is present.
        If users.member(users.loggedin).rights And requiredright Then Return True

        If title = "" Then title = lang.titles(1)

        If requiredright = classusers.enumrights.CHANGEMETHOD Then
            If users.loggedin > 0 Then 'user is logged in, but the user has no rights
                If users.member(users.loggedin).rights And requiredright Then
                    triedcalib = True
                    userhasoverriderights = True
                End If
            End If

            If Not userhasoverriderights Then
                If users.member(2).pin = users.disablingpin Then
                    triedcalib = True
                    users.loginuser(2, "")
                    userhasoverriderights = True
                ElseIf users.member(4).pin = users.disablingpin Then
                    triedcalib = True
                    users.loginuser(4, "")
                    userhasoverriderights = True
                End If
            End If
        ElseIf requiredright = classusers.enumrights.SETUP Then
            If users.member(2).pin = users.disablingpin Then
                triedcalib = True
                users.loginuser(2, "")
                userhasoverriderights = True
            End If
        End If

        If Not triedcalib Then
            userhasoverriderights = users.login(title, COLOUR_HEADER_DANGER, "")
            If userhasoverriderights Then
                If users.member(users.loggedin).rights And requiredright Then
                    userhasoverriderights = True
                Else
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) & lang.dialogs(129), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False, False, False)
                    userhasoverriderights = False
                    users.loggedin = beforeloggedin
                End If
            End If
        End If

        If Not userhasoverriderights Then users.loggedin = beforeloggedin
        Return userhasoverriderights

    End Function

    ''' <summary>
    ''' Two list steps: first the baud, from the four entries lang.values(29) to (32), starting on
    ''' the current baud or on the first entry if it is not listed; then the word length, from the
    ''' two entries starting at 33. setSerialPorts reads word length 0 as 7 bits with even parity
    ''' and any other value as 8 bits. baud is updated as soon as the first list is confirmed, and
    ''' the result is True only if the last list shown was confirmed.
    ''' </summary>
    Public Function configureserial(ByRef baud As Long, ByRef wordlen As Byte) As Boolean
        Dim index As Integer
        Dim bauds() As String
        Dim curpos As Integer
        bauds = {lang.values(29), lang.values(30), lang.values(31), lang.values(32)}

        index = -1
        For curpos = 0 To UBound(bauds)
            If Convert.ToInt32(bauds(curpos)) = baud Then
                index = curpos
            End If
        Next
        If index = -1 Then
            index = 0
        End If

        alist.autolist(index, menus.item(menus.curpos).name & " - " & lang.names(41), 29, 4)

        If alist.action = classalist.actionresult.selected Then
            baud = Convert.ToInt32(lang.values(29 + index))
            alist.autolist(wordlen, menus.item(menus.curpos).name & " - " & lang.names(42), 33, 2)
        End If

        Return (alist.action = classalist.actionresult.selected)

    End Function

    ''' <summary>
    ''' Draws one row of a version screen. The caption is at x 24, trimmed to 480 - 24 - 225 - 16 =
    ''' 215 pixels; the code number is in bold at x 225, trimmed to 247 pixels; and the version
    ''' follows 10 pixels after the code number's trimmed width.
    ''' </summary>
    Public Sub drawVersionData(g As Graphics, ByVal y As Integer, caption As String, codeno As String, Optional ByVal version As String = "")

        Dim cf, bf As Font
        cf = stdfont
        bf = stdfontbold
        trimstring(g, cf, caption, "...", screenwidth - 24 - 225 - 16)
        trimstring(g, bf, codeno, "...", screenwidth - 225 - 8)
        g.DrawString(caption, cf, stdbrushblack, 24, y)
        g.DrawString(codeno, bf, stdbrushblack, 225, y)
        If version <> "" Then
            Dim tsz As SizeF = g.MeasureString(codeno, bf)
            g.DrawString(version, cf, stdbrushblack, 225 + tsz.Width + 10, y)
        End If
    End Sub

    ''' <summary>
    ''' Returns the MD5 of the UTF-8 bytes of input as 32 lower-case hex characters, using the hash
    ''' object the caller supplies.
    ''' </summary>
    Public Function GetMd5Hash(ByVal md5Hash As System.Security.Cryptography.MD5, ByVal input As String) As String
        ' Convert the input string to a byte array and compute the hash. 
        Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes 
        ' and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data  
        ' and format each one as a hexadecimal string. 
        Dim i As Integer
        For i = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next
        ' Return the hexadecimal string. 
        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Same result as GetMd5Hash, but with its own MD5 object created on each call.
    ''' </summary>
    Public Function Md5HashGet(ByVal input As String) As String
        Dim md5Hash As System.Security.Cryptography.MD5
        md5Hash = System.Security.Cryptography.MD5.Create()

        ' Convert the input string to a byte array and compute the hash. 
        Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))
        ' Create a new Stringbuilder to collect the bytes 
        ' and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data  
        ' and format each one as a hexadecimal string. 
        Dim i As Integer
        For i = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next
        ' Return the hexadecimal string. 
        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Hashes a file's bytes. Returns False on any exception, such as a missing file, and leaves
    ''' hashdata unchanged in that case.
    ''' </summary>
    Public Function Md5HashGetFile(ByVal filename As String, ByRef hashdata() As Byte) As Boolean
        Dim rtn As Boolean = True
        Dim md5Hash As System.Security.Cryptography.MD5
        md5Hash = System.Security.Cryptography.MD5.Create()

        Try
            Dim fs As New System.IO.FileStream(filename, FileMode.Open)
            hashdata = md5Hash.ComputeHash(fs)
            fs.Close()

        Catch ex As Exception
            rtn = False
        End Try
        Return (rtn)

    End Function

    ' Turns the byte array into an ascii hex representation
    Public Function Md5HashFormat(ByVal hash() As Byte) As String
        Dim i As Integer
        ' Create a new Stringbuilder to collect the bytes 
        ' and create a string.
        Dim sBuilder As New StringBuilder()
        For i = 0 To hash.Length - 1
            sBuilder.Append(hash(i).ToString("x2"))
        Next

        Return sBuilder.ToString
    End Function

    ' Calculates the hash value of any file and writes the 
    ' hash to a file with the same filename but with a 
    ' ".md5" extension in the same folder.
    Public Function Md5HashCalcAndWriteFile(ByVal filenameincext As String, ByRef hashbytes() As Byte) As Boolean
        ' The .md5 file is written only when the hash was computed.
        Dim rtn As Boolean
        rtn = Md5HashGetFile(filenameincext, hashbytes)
        If rtn Then
            rtn = Md5HashWriteFile(filenameincext, hashbytes)
        End If
        Return rtn
    End Function

    ' Writes the message digest 
    Public Function Md5HashWriteFile(ByVal filenameincext As String, ByVal hash() As Byte) As Boolean
        Dim rtn As Boolean = True
        Dim fs As FileStream
        Dim i As Integer

        ' The path must contain a dot and a backslash. The name is cut at the last dot and ".md5"
        ' is added, so "\Folder\data.csv" gives "\Folder\data.md5". The file holds the 16 raw hash
        ' bytes, not hex text, and replaces any existing file.
        If filenameincext.Contains(".") And filenameincext.Contains("\") Then
            Dim filename As String
            i = filenameincext.Length - 1
            While filenameincext.Substring(i, 1) <> "."
                i -= 1
            End While
            filename = filenameincext.Substring(0, i)

            Try
                fs = New FileStream(filename & ".md5", FileMode.Create)
                fs.Write(hash, 0, hash.Length)
                fs.Close()
            Catch ex As Exception
                rtn = False
            End Try
        Else
            rtn = False
        End If
        Return rtn

    End Function

    ''' <summary>
    ''' Fills up to five entries of ta. ta(0) is always set, but an empty optional argument leaves
    ''' its slot unchanged, so that slot keeps its old text. ta must be long enough for the
    ''' arguments given.
    ''' </summary>
    Public Sub stringarrayload(ByRef ta() As String, ByVal ta0 As String, Optional ByVal ta1 As String = "", Optional ByVal ta2 As String = "", Optional ByVal ta3 As String = "", Optional ByVal ta4 As String = "")
        ta(0) = ta0
        If ta1 <> "" Then ta(1) = ta1
        If ta2 <> "" Then ta(2) = ta2
        If ta3 <> "" Then ta(3) = ta3
        If ta4 <> "" Then ta(4) = ta4
    End Sub

    ''' <summary>
    ''' Printer choice loop over five list entries starting at lang.values(115). Choice 1 is the USB
    ''' serial printer: if its port is already open, only the serial settings can be changed;
    ''' otherwise the user is guided to unplug devices and then connect exactly one, whose serial is
    ''' stored and opened. Choice 4 asks for an IP address. Every other confirmed choice, and a
    ''' confirmed address, closes the printer and RFM ports and clears the stored printer serial. A
    ''' cancelled address restores the previous setting and shows the list again.
    ''' </summary>
    Public Sub selectprinter(ByRef printersetting As Byte, ByRef printeripaddress As IPAddress, ByVal alisttitle As String, ByVal allowserialconfig As Boolean)
        Dim backupprinter As Byte
        Dim devices() As Integer
        Dim ftdi_status As FT_STATUS

        backupprinter = printersetting
        Dim selectedprinter As Boolean


        Do
            selectedprinter = True
            alist.autolist(printersetting, alisttitle, 115, 5)
            If alist.action = classalist.actionresult.selected Then

                If printersetting = 1 Then   'FTDI Printer

                    Dim configureserials As Boolean = False
                    If ftdi_print_handle <> 0 Then
                        If allowserialconfig Then configureserials = True
                    Else
                        '******if the printer is not open then we need to do some stuff
                        Dim running As Boolean = True
                        Dim quit As Boolean = False
                        Dim addprinter As Boolean = False


                        ' Ports are closed and the stored printer serial cleared before detection,
                        ' so a failed attempt leaves no printer assigned.
                        ftdi_closeserialports() '***closes all the serial ports but does not reset the numbers
                        instrument.ftdiprintserialno = "-"

                        ' Repeats the prompt while ftdi.noofdevices, called with the RFID serial
                        ' number, reports any device and the user answers with the SOFTFTDIEMPTY
                        ' result; any other answer sets quit.
                        While ftdi.noofdevices(instrument.ftdirfidserialno) > 0 And Not quit
                            If msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(586, 1), lang.keyrefsmuli({1, 0, 0, 0}), 12, False, False, False, True, False, False, False) <> SOFTFTDIEMPTY Then
                                quit = True
                            End If
                        End While

                        If Not quit Then
                            running = True
                            ' running forces at least one prompt; after that the prompt repeats
                            ' until the count is exactly 1 or the user quits.
                            While (ftdi.noofdevices(instrument.ftdirfidserialno) <> 1 And Not quit) Or running
                                running = False
                                'When function is called quit = true if the user selects Exit nicely
                                If msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(588, 1), lang.keyrefsmuli({1, 0, 0, 0}), 13, False, False, False, False, True, False, False) <> SOFTFTDISINGLE Then
                                    quit = True
                                End If
                            End While
                        End If
                        If Not quit Then
                            Dim devicepresent As String
                            Dim useindex As Boolean

                            devices = ftdi.finddevices({"US232R", "FT232R", "USB-RS232 Cable", "Chipi-X", "USB Null Modem Cable"})

                            Dim psn(64) As Byte
                            Dim psnleft As Integer = 0
                            ' With one or two devices, index 0 is read first; if it is the RFID
                            ' reader and two devices are present, index 1 is taken instead.
                            If devices.Length = 1 Or devices.Length = 2 Then
                                ftdi_status = FT_ListDevices(0, psn, &H40000001)
                                If ftdi_status = FT_STATUS.FT_OK Then
                                    devicepresent = System.Text.Encoding.ASCII.GetString(psn, 0, Array.IndexOf(psn, CType(0, Byte)))
                                    If devicepresent = instrument.ftdirfidserialno And devices.Count = 2 Then
                                        ftdi_status = FT_ListDevices(1, psn, &H40000001)
                                        If ftdi_status = FT_STATUS.FT_OK Then
                                            devicepresent = System.Text.Encoding.ASCII.GetString(psn, 0, Array.IndexOf(psn, CType(0, Byte)))
                                        End If
                                    End If
                                    useindex = False
                                    Do
                                        ' A serial already assigned to another role is offered for
                                        ' release with the fourth key. Declining ends the loop
                                        ' without adding the printer, so printersetting becomes
                                        ' OFF.
                                        If Not ftdi.alreadyassigned(devicepresent) Then
                                            instrument.ftdiprintserialno = devicepresent
                                            instrument.save()
                                            ftdi_openserialports()
                                            addprinter = True
                                            useindex = True
                                        Else
                                            If msgpopup.showdialog(menus.title, lang.dialogsnext(590, 1) & vbCrLf & vbCrLf & "   • " & ftdi.alreadyassignedto(devicepresent), lang.keyrefsmuli({1, 0, 0, 9}), 2, False, False, False, False, False, False, False) = SOFTD Then
                                                ftdi.clearassignment(devicepresent)
                                            Else
                                                useindex = True
                                            End If
                                        End If
                                    Loop Until useindex
                                End If
                            End If

                            If ftdi_print_handle <> 0 Then
                                If msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(556, 1), lang.keyrefsmuli({1, 0, 0, 16}), 5, False, False, False, False, False, False, False) = SOFTD Then configureserials = True
                            Else
                                msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(558, 1), lang.keyrefsmuli({1, 0, 0, 0}), 2, False, False, False, False, False, False, False)
                            End If

                        End If
                        ' Any failure or quit during detection resets the setting to OFF.
                        If Not addprinter Then printersetting = OFF
                    End If

                    If configureserials Then
                        configureserial(config.record.printerbaud, config.record.printerwordlen)
                        setSerialPorts()
                    End If
                Else
                    If printersetting = 4 Then  'IP Address (Network device)
                        ipaddressin.address = printeripaddress
                        ipaddressin.title = lang.names(229)
                        ipaddressin.caption = lang.names(226) & ":"
                        ipaddressin.showdialog()

                        If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then
                            printeripaddress = ipaddressin.address
                            selectedprinter = True
                        Else
                            printersetting = backupprinter
                            selectedprinter = False
                            Continue Do
                        End If
                    End If
                    ' The COM handle is kept open. The printer and RFM handles are closed and the
                    ' printer serial is cleared, because the chosen type is not FTDI. A cancelled
                    ' address leaves them as they were.
                    ftdi_closeserialports(False)
                    instrument.ftdiprintserialno = "-"
                    instrument.save()
                End If
            End If
        Loop Until selectedprinter Or menus.quittomeasurementdisplay <> 0

    End Sub

    ''' <summary>
    ''' Collects the operator for a result according to config.glp.loguser. Mode 3 takes the name of
    ''' the logged-in user, logging one in if needed. Mode 1 asks for a number from 0 to 99. Mode 2
    ''' asks for up to 24 characters, prefilled with the previous name when bit 2 of rememberlast is
    ''' set. Any other value sets result.user to "-". Returns False when entry is cancelled.
    ''' </summary>
    Public Function getOperatorData(ByRef operatorname As String, ByVal title As String) As Boolean
        Dim dataentered As Boolean = True

        'default to no user data present
        result.usertype = "-"

        'Now check whether there is required user data present
        If config.glp.loguser = 3 Then
            '******user method
            If users.loggedin = 0 Then
                ' If the login is cancelled the result is False, but operatorname is still taken
                ' from users.loggedinuser.
                dataentered = users.login(title, COLOUR_BUTTON_BLUE, "")
                operatorname = users.loggedinuser.actualname
            Else
                operatorname = users.loggedinuser.actualname
            End If
            result.usertype = users.member(users.loggedin).usertype
        ElseIf config.glp.loguser = 1 Then


            numin.title = title
            numin.caption = lang.names(71)
            numin.dform = SOFTTICK
            numin.minst = classnumin.states.blank
            numin.maxst = classnumin.states.blank

            If IsNumeric(operatorname) Then numin.value = CInt(operatorname) Else numin.value = 0

            numin.showdialoglimitedrange(0, 99, False, False)

            If numin.action = classnumin.actionresults.entered Then
                operatorname = numin.value.ToString
            Else
                dataentered = False
            End If
        ElseIf config.glp.loguser = 2 Then  '***user name
            alphain.title = title
            alphain.caption = lang.names(71)
            alphain.maxtextlen = 24
            alphain.allowcase = True
            alphain.lcase = True
            If (config.glp.rememberlast And 2) = 2 Then
                alphain.text = operatorname
            Else
                alphain.text = "-"
            End If
            alphain.showdialog()

            If alphain.action = classalphain.alphainaction.enter Then
                operatorname = alphain.text
            Else
                dataentered = False
            End If
        Else
            result.user = "-"
        End If
        Return dataentered
    End Function

    ''' <summary>
    ''' Collects the batch or sample ID. It asks unless statistics mode (4) already has results, and
    ''' always asks when forced; And binds tighter than Or in that condition. Mode 3 asks for text,
    ''' using the service case option. Other modes ask for a number, with lastbatch as the default,
    ''' plus one in modes 2 and 4. Modes 1 and 2 store the number as entered. Other numeric modes
    ''' store the two-digit year, month and day followed by the number padded to four digits. When
    ''' nothing is asked, batch is returned unchanged with True.
    ''' </summary>
    Public Function getBatchData(ByRef batch As String, ByRef title As String, Optional forcebatchcollection As Boolean = False) As Boolean
        Dim dataentered As Boolean = True

        Dim timenow As DateTime = Now
        If config.glp.batch <> OFF Then
            If Not config.record.mode = 4 Or config.record.mode = 4 And statresults.count = 0 Or forcebatchcollection Then 'Only collect the batch information on the first measurement
                'use the global now time rather than the stored time (needed for repeated readings - so the batch number doesn't update)
                If config.glp.batch = 3 Then
                    alphain.title = title
                    alphain.caption = config.glp.sampleidcaption
                    alphain.maxtextlen = 100
                    Select Case config.service.batchcaseopt
                        Case classconfig.classservice.batchcaseopts.lowercaseonly
                            alphain.allowcase = False
                            alphain.lcase = True
                        Case classconfig.classservice.batchcaseopts.uppercaseonly
                            alphain.allowcase = False
                            alphain.lcase = False
                        Case classconfig.classservice.batchcaseopts.lowerbothcases
                            alphain.allowcase = True
                            alphain.lcase = True
                        Case Else
                            alphain.allowcase = True
                            alphain.lcase = False
                    End Select
                    If (config.glp.rememberlast And 1) <> 0 Then
                        alphain.text = batch
                    Else
                        alphain.text = "-"
                    End If
                    alphain.showdialog()
                    alphain.allowcase = False
                    alphain.lcase = True

                    If alphain.action = classalphain.alphainaction.enter Then
                        batch = alphain.text
                    Else
                        dataentered = False
                    End If
                Else
                    numin.title = title
                    numin.caption = config.glp.sampleidcaption
                    numin.dform = SOFTTICK
                    numin.minst = classnumin.states.blank
                    numin.maxst = classnumin.states.blank
                    numin.value = lastbatch
                    If config.glp.batch = 2 Or config.glp.batch = 4 Then 'We need to add 1 from the last value for the default value
                        numin.value += 1
                        ' Wrap rules: mode 4 goes back to 0 past 9999 and mode 2 past 32000,
                        ' matching the ranges the entry dialog then allows.
                        If config.glp.batch = 4 And numin.value > 9999 Then  'We're using a number up to 9999 and we go round from there
                            numin.value = 0
                        ElseIf config.glp.batch = 2 And numin.value > 32000 Then  'REF code up to 32000
                            numin.value = 0
                        End If
                    End If
                    If config.glp.batch = 4 Then
                        numin.showdialoglimitedrange(0, 9999, False, False)
                    Else 'RefCode
                        numin.showdialoglimitedrange(0, 32000, False, False)
                    End If
                    If numin.action = classnumin.actionresults.entered Then
                        If config.glp.batch = 1 Or config.glp.batch = 2 Then
                            batch = numin.value.ToString("0")
                        Else 'We're using the date element
                            batch = timenow.Year.ToString.Substring(2, 2) & timenow.Month.ToString("00") & timenow.Day.ToString("00") & numin.value.ToString("0000")
                        End If
                        lastbatch = numin.value
                    Else
                        dataentered = False
                    End If
                    alphain.action = numin.action
                End If
            End If
        Else
            batch = "-"
        End If
        Return dataentered
    End Function

    ''' <summary>
    ''' Draws a box with 8-pixel round corners. The four corner circles come first, then two
    ''' overlapping fills cover the interior except the outer part of each corner, then straight
    ''' edges join the corner midpoints. The right and bottom edges are at Left + Width and Top +
    ''' Height, so the outline spans Width + 1 pixels, as with DrawRectangle.
    ''' </summary>
    Public Sub drawRoundedBox(ByRef g As Graphics, diamensions As Rectangle, foregroundpen As Pen, backgroundbrush As SolidBrush)

        Dim cornerwidth As Integer = 8
        Dim halfcornerwidth As Integer = cornerwidth / 2

        ' Draw corners first (8px wide)
        g.DrawEllipse(foregroundpen, diamensions.Left, diamensions.Top, cornerwidth, cornerwidth) ' Top left
        g.DrawEllipse(foregroundpen, diamensions.Left + diamensions.Width - cornerwidth, diamensions.Top, cornerwidth, cornerwidth) ' Top right
        g.DrawEllipse(foregroundpen, diamensions.Left, diamensions.Top + diamensions.Height - cornerwidth, cornerwidth, cornerwidth) ' Bottom left
        g.DrawEllipse(foregroundpen, diamensions.Left + diamensions.Width - cornerwidth, diamensions.Top + diamensions.Height - cornerwidth, cornerwidth, cornerwidth) ' Bottom right

        ' Fill the middle of the box (like there is a RR on the corners
        g.FillRectangle(backgroundbrush, diamensions.Left + halfcornerwidth, diamensions.Top + 1, diamensions.Width - cornerwidth, diamensions.Height - 1)
        g.FillRectangle(backgroundbrush, diamensions.Left + 1, diamensions.Top + halfcornerwidth, diamensions.Width - 1, diamensions.Height - cornerwidth)

        ' Draw the main part of the surrounding box
        g.DrawLine(foregroundpen, diamensions.Left + halfcornerwidth, diamensions.Top, diamensions.Left + diamensions.Width - halfcornerwidth, diamensions.Top) ' Top edge
        g.DrawLine(foregroundpen, diamensions.Left + halfcornerwidth, diamensions.Top + diamensions.Height, diamensions.Left + diamensions.Width - halfcornerwidth, diamensions.Top + diamensions.Height) ' Bottom edge
        g.DrawLine(foregroundpen, diamensions.Left, diamensions.Top + halfcornerwidth, diamensions.Left, diamensions.Top + diamensions.Height - halfcornerwidth) ' Left edge
        g.DrawLine(foregroundpen, diamensions.Left + diamensions.Width, diamensions.Top + halfcornerwidth, diamensions.Left + diamensions.Width, diamensions.Top + diamensions.Height - halfcornerwidth) ' Right edge

    End Sub


    ''' <summary>
    ''' Counts 7-day steps from the Monday on or before 1 January up to testdate, counting each step
    ''' start that is strictly earlier than testdate. If the year starts on a Monday, midnight of
    ''' the first day gives 0, any later time that day gives 1, and midnight of the eighth day gives
    ''' 1. scheduledexportrequired only compares two of these results, so a consistent count matters
    ''' more than a standard week number.
    ''' </summary>
    Public Function calcWeekNo(ByVal testdate As DateTime) As Integer
        Dim firstdayofyear As System.DateTime
        Dim count As Integer
        Dim rtn As Integer

        rtn = testdate.Year

        firstdayofyear = New System.DateTime(testdate.Year, 1, 1)

        While firstdayofyear.DayOfWeek <> System.DayOfWeek.Monday
            firstdayofyear = firstdayofyear.AddDays(-1)
        End While

        count = 0
        Dim t1 As New System.DateTime(firstdayofyear.Year, firstdayofyear.Month, firstdayofyear.Day)
        While t1 < testdate
            count += 1
            t1 = t1.AddDays(7)
        End While
        Return count
    End Function


#Region "ScheduledExports"


    ''' <summary>
    ''' scheduled 0 means never. For any other value, nothing is due on the same calendar day as
    ''' lastscheduled. After that, 1 is daily, 2 is weekly (by calcWeekNo or a change of year), and
    ''' any other value is monthly (by a change of month or year).
    ''' </summary>
    Public Function scheduledexportrequired(ByVal scheduled As Byte, ByVal lastscheduled As DateTime) As Boolean

        scheduledexportrequired = False
        If scheduled Then
            If Math.Floor(lastscheduled.ToOADate) <> Math.Floor(Now.ToOADate) Then
                If scheduled = 1 Then
                    scheduledexportrequired = True
                ElseIf scheduled = 2 Then
                    If calcWeekNo(Now) <> calcWeekNo(lastscheduled) Or Now.Year <> lastscheduled.Year Then scheduledexportrequired = True
                Else
                    If Now.Month <> lastscheduled.Month Or Now.Year <> lastscheduled.Year Then scheduledexportrequired = True
                End If
            End If
        End If
    End Function

#End Region


#Region "Font Attributes"

    ''' <summary>
    ''' Builds a Font from a LogFont record. The height is size × 0.7384615384615385 × 2.2,
    ''' truncated, so size 15 gives 24; a width of 0 lets the system derive the width. Weight,
    ''' quality and italic come from the caller, and the remaining fields are defaults.
    ''' </summary>
    Public Function CreateFont(ByVal family As String, ByVal size As Integer, ByVal weight As LogFontWeight, ByVal quality As LogFontQuality, Optional ByVal italic As Boolean = False) As Font
        Dim lf As LogFont
        lf = New LogFont
        ' Take the Win32 font height as a function of the desired point 
        ' size, scaled by 0.7384615384615385 and then by 2.2
        lf.Height = CInt(Fix(size * 0.7384615384615385 * 2.2))
        lf.Width = 0 ' Default to 0 so that it can be calculated
        lf.Escapement = 0 ' Zero is the default angle
        lf.Orientation = lf.Escapement ' Zero is the default angle
        lf.Weight = weight
        If italic Then
            lf.Italic = 1
        Else
            lf.Italic = 0
        End If
        lf.Underline = 0 ' False is the default
        lf.StrikeOut = 0 ' False is the default
        lf.CharSet = LogFontCharSet.Default ' Use the default character set
        lf.OutPrecision = LogFontPrecision.Default ' Specifies what tolerance rules this request should follow
        lf.ClipPrecision = LogFontClipPrecision.Default ' Specifies what tolerance rules this request should follow
        lf.Quality = quality ' Specifies what tolerance rules this request should follow
        lf.PitchAndFamily = LogFontPitchAndFamily.Default ' Use the default pitch and family
        lf.FaceName = family
        Return Font.FromLogFont(lf)
    End Function

#End Region


#Region "Globally useful function' List by usage"

    ''' <summary>
    ''' Creates the RFID port on first use: COM3 for SOM type tx53, COM5 for txul, and otherwise
    ''' COM4 or COM5 depending on instrument.rfidmod, always at 9600 baud 8N1. Later calls reuse the
    ''' object and only reopen it if it is closed.
    ''' </summary>
    Public Sub RFID_Com_Setup()
        If ComRFID Is Nothing Then
            If ReturnSOMType() = SOMTypes.tx53 Then
                ComRFID = New SerialPort("COM3", 9600, Parity.None, 8, StopBits.One)
            ElseIf ReturnSOMType() = SOMTypes.txul Then
                ComRFID = New SerialPort("COM5", 9600, Parity.None, 8, StopBits.One)
            Else
                If instrument.rfidmod = OFF Then
                    ComRFID = New SerialPort("COM4", 9600, Parity.None, 8, StopBits.One)
                Else
                    ComRFID = New SerialPort("COM5", 9600, Parity.None, 8, StopBits.One)
                End If
            End If
        End If
        With ComRFID
            If Not .IsOpen Then
                .Handshake = Handshake.None
                .NewLine = vbCrLf
                .ReadTimeout = 2000
                .Open()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Drains all waiting bytes into rfid_com_buffer and reports whether it holds a full frame: 16
    ''' characters starting with byte 2 and ending with byte 3. A byte 2 restarts the buffer, so a
    ''' frame always begins with its start byte. The Boolean is returned as an Integer, so True
    ''' becomes -1.
    ''' </summary>
    Public Function RFID_Com_Status() As Integer
        Dim status As Boolean = False
        Dim received As Integer

        If ComRFID Is Nothing Then RFID_Com_Setup()
        If ComRFID.IsOpen Then

            While ComRFID.BytesToRead > 0
                ' Before appending, a full buffer drops its oldest character, so it never exceeds
                ' 16 characters.
                If rfid_com_buffer.Length >= 16 Then rfid_com_buffer = rfid_com_buffer.Substring(1, 15)
                received = ComRFID.ReadByte
                rfid_com_buffer = rfid_com_buffer & Chr(received)
                If received = 2 Then rfid_com_buffer = ChrW(2)
            End While

            If rfid_com_buffer <> "" Then
                If rfid_com_buffer.Length = 16 Then
                    If Asc(rfid_com_buffer.First) = 2 Then
                        If Asc(rfid_com_buffer.Last) = 3 Then 'End of serial - should be a full tag available
                            status = True
                        End If
                    End If
                End If
            End If
        End If

        Return status
    End Function

    ''' <summary>
    ''' Copies the first 11 characters of a complete frame into Data, clears the buffer so the same
    ''' tag is not returned twice, and returns 1; returns 0 when no frame is ready. Data needs at
    ''' least 11 elements.
    ''' </summary>
    Public Function RFID_Com_Read(ByVal Length As Integer, ByVal Data() As Byte) As Integer
        Dim i As Integer
        Dim rtn As Integer

        If RFID_Com_Status() Then
            i = 0
            Do
                Data(i) = Asc(rfid_com_buffer.Substring(i, 1))
                i += 1
            Loop Until i > 10
            rfid_com_buffer = ""
            rtn = 1
        Else
            rtn = 0
        End If
        'Length is ignored as the length of the RFID data is already known

        Return rtn
    End Function

    ''' <summary>
    ''' Splits source into lines of width characters joined by CR LF, with no CR LF after the last
    ''' line; width must be at least 1. Width 24 on 30 characters gives 24 characters, CR LF, then
    ''' 6. These are real control characters, which sendstringtoprinter passes on unchanged.
    ''' </summary>
    Public Function SplitStringFixedCol(ByVal width As Integer, ByVal source As String) As String
        Dim rtn As String = ""

        Do While source <> ""
            If source.Length > width Then
                rtn += source.Substring(0, width) & vbCrLf
                source = source.Substring(width)
            Else
                rtn += source
                source = ""
            End If
        Loop
        Return rtn

    End Function

#End Region

End Module
