Imports System.Data.SqlServerCe
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' The instrument configuration (globals.config). Every setting is one row of the config table of
''' CONFIG.SDF, keyed "group_field", e.g. "record_mode", "syslog_format" or "syslog_filter_order".
''' A group is loaded at power-up by loadfromdatabase and written by its save. A missing row is
''' written with the setting's default when it is loaded.
''' </summary>
Public Class classconfig

    Private Const CONFIGDB As String = "\SDMemory\ADP400\Databases\CONFIG.SDF"
    Private Const CONFIGPASSWORD As String = "<db-password>"
    ' Dates are stored in one fixed form so they read back whatever the culture.
    Private Const STOREDDATE As String = "yyyy-MM-dd HH:mm:ss"

#Region "Enums..."

    ''' <summary>
    ''' Fields sent to LIMS, one bit each in record.limsoutputfields. The bit is the position of the
    ''' letter in the name (a = 0, b = 1 … z = 25, ab = 27).
    ''' </summary>
    Public Enum classrecordoptions As Integer
        b_model = 1 << 1
        c_serialno = 1 << 2
        d_location = 1 << 3
        e_version = 1 << 4
        f_lastzero = 1 << 5
        g_lastspan = 1 << 6
        k_polarisation = 1 << 10
        l_batchno = 1 << 11
        m_operator = 1 << 12
        n_polstability = 1 << 13
        o_odvisible = 1 << 14
        p_tempactual = 1 << 15
        q_date = 1 << 16
        r_method = 1 << 17
        s_time = 1 << 18
        t_limitresult = 1 << 19
        u_submittedby = 1 << 20
        v_reviewedby = 1 << 21
        w_approvedby = 1 << 22
        ab_usertype = 1 << 27
    End Enum

    ''' <summary>
    ''' glp.batch and glp.loguser: 0 is off, 3 logs operator and supervisor.
    ''' </summary>
    Public Enum classglpoptions As Byte
        ignore = 0
        operatorandsupervisor = 3
    End Enum

    ''' <summary>
    ''' The terminal recording modes of record.mode (the same test is written as mode = 0 Or mode = 2).
    ''' </summary>
    Public Enum enummode As Byte
        ixPluseTerminal = 0
        OtterTerminal = 2
    End Enum

#End Region

    Public record As New classrecord
    Public service As New classservice
    Public syslogopts As New classlogoptions("syslog")
    Public savedresultsopts As New classlogoptions("savedresults")
    Public datetime As New classdatetime
    Public disp As New classdisp
    Public glp As New classglp
    Public temp As New classtemp
    Public maint As New classmaint
    Public read As New classread
    Public calib As New classcalibconfig
    Public serial As New classserial
    Public network As New classnetwork

#Region "Database"

    ''' <summary>
    ''' Loads every group from CONFIG.SDF (power-up and after a restore), then applies the stored
    ''' language when one is stored.
    ''' </summary>
    Public Sub loadfromdatabase()
        SQL.DB_Open(True, CONFIGDB, CONFIGPASSWORD)
        For Each group As classsettings In New classsettings() {record, service, syslogopts, savedresultsopts, datetime, disp, glp, temp, maint, read, calib}
            group.load()
        Next
        SQL.DB_Open(False, "", "")
        If disp.language <> "" Then lang.loadlanguage(disp.language)
    End Sub

    ''' <summary>
    ''' Reads one setting from the lookup/value table of the database that is open now. A missing
    ''' or unreadable row gives the default, which is then written, so a later UPDATE finds it.
    ''' </summary>
    Public Function Load_Config_Item(Of T)(ByVal table As String, ByVal lookup As String, ByRef value As T, ByVal defaultvalue As Object) As Boolean
        Dim result As Object = value
        Load_Config_Item = loaditem(table, lookup, GetType(T), defaultvalue, result)
        value = CType(result, T)
    End Function

    Public Function Load_Config_Item(Of T)(ByVal lookup As String, ByRef value As T, ByVal defaultvalue As Object) As Boolean
        Return Load_Config_Item("config", lookup, value, defaultvalue)
    End Function

    Friend Shared Function loaditem(ByVal table As String, ByVal lookup As String, ByVal valuetype As Type, ByVal defaultvalue As Object, ByRef value As Object) As Boolean
        Dim stored As String = Nothing
        Dim cmd As New SqlCeCommand
        cmd.Connection = SQL.SQL_Connection
        cmd.CommandText = "SELECT value FROM " & table & " WHERE lookup=@lookup"
        cmd.Parameters.AddWithValue("@lookup", lookup)
        Try
            Dim reader = cmd.ExecuteReader()
            If reader.Read() Then stored = reader(0).ToString
            reader.Close()
        Catch ex As Exception
        End Try
        If stored IsNot Nothing Then
            Try
                value = fromstore(stored, valuetype)
                Return True
            Catch ex As Exception
            End Try
        End If
        Try
            value = fromstore(tostore(defaultvalue), valuetype)
        Catch ex As Exception
        End Try
        Return saveitem(table, lookup, value)
    End Function

    ''' <summary>
    ''' Writes one setting into the open database, inserting the row when it is missing.
    ''' </summary>
    Friend Shared Function saveitem(ByVal table As String, ByVal lookup As String, ByVal value As Object) As Boolean
        Dim cmd As New SqlCeCommand
        cmd.Connection = SQL.SQL_Connection
        cmd.CommandText = "UPDATE " & table & " SET value=@value WHERE lookup=@lookup"
        cmd.Parameters.AddWithValue("@value", tostore(value))
        cmd.Parameters.AddWithValue("@lookup", lookup)
        Try
            If cmd.ExecuteNonQuery() > 0 Then Return True
            cmd.CommandText = "INSERT INTO " & table & " (lookup,value) VALUES (@lookup,@value)"
            Return cmd.ExecuteNonQuery() > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function tostore(ByVal value As Object) As String
        If value Is Nothing Then Return ""
        If TypeOf value Is Date Then Return CDate(value).ToString(STOREDDATE, CultureInfo.InvariantCulture)
        If TypeOf value Is [Enum] Then Return Convert.ToInt64(value).ToString
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function fromstore(ByVal stored As String, ByVal valuetype As Type) As Object
        If valuetype Is GetType(String) Then Return stored
        If valuetype Is GetType(IPAddress) Then Return IPAddress.Parse(stored)
        If valuetype Is GetType(Date) Then Return Date.ParseExact(stored, STOREDDATE, CultureInfo.InvariantCulture)
        If valuetype Is GetType(TimeSpan) Then Return TimeSpan.Parse(stored, CultureInfo.InvariantCulture)
        If valuetype.IsEnum Then Return [Enum].ToObject(valuetype, Convert.ToInt64(stored, CultureInfo.InvariantCulture))
        If valuetype Is GetType(Boolean) And IsNumeric(stored) Then Return Val(stored) <> 0
        Return Convert.ChangeType(stored, valuetype, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A backup's config.sdf fits this software when its config table can be read and every
    ''' method row has the limits format loadfromdatabase accepts ("0;…").
    ''' </summary>
    Public Function checkcompatibility(ByVal filename As String, ByVal password As String, ByVal keepopen As Boolean) As Boolean
        Dim ok As Boolean = False
        SQL.DB_Open(True, filename, password)
        Dim cmd As New SqlCeCommand
        cmd.Connection = SQL.SQL_Connection
        Try
            cmd.CommandText = "SELECT lookup FROM config"
            Dim reader = cmd.ExecuteReader()
            ok = reader.Read()
            reader.Close()
            cmd.CommandText = "SELECT limits FROM methods"
            reader = cmd.ExecuteReader()
            Do While ok And reader.Read()
                If reader(0).ToString.Split(";"c)(0) <> "0" Then ok = False
            Loop
            reader.Close()
        Catch ex As Exception
            ok = False
        End Try
        If Not keepopen Then SQL.DB_Open(False, "", "")
        Return ok
    End Function

#End Region

#Region "Factory defaults"

    Public Sub initialise_reading()
        read.initialise()
    End Sub

    Public Sub initialise_recording()
        record.initialise()
        glp.initialise()
        syslogopts.initialise()
        savedresultsopts.initialise()
    End Sub

    Public Sub initialise_system()
        disp.initialise()
        datetime.initialise()
        Dim prevtempmode As Byte = temp.mode
        temp.initialise()
        'the controller follows a changed mode, as Setup -> System -> Temperature does; a reset would clear its auto power
        If temp.mode <> prevtempmode Then tec.startstoppeltier()
        maint.initialise()
    End Sub

#End Region

    ''' <summary>
    ''' Update the BACKUP REMINDER: the next backup is due one schedule period (daily, weekly,
    ''' monthly) after the last one. With no schedule the reminder is left as it is.
    ''' </summary>
    Public Sub calc_filterreminder(ByRef reminder As Date, ByVal last As Date, ByVal scheduled As Byte)
        Select Case scheduled
            Case 1 : reminder = last.AddDays(1)
            Case 2 : reminder = last.AddDays(7)
            Case 3 : reminder = last.AddMonths(1)
        End Select
    End Sub

#Region "Settings groups"

    ''' <summary>
    ''' What every settings group shares. The settings are the instance fields the group declares
    ''' (a field starting with "_" is stored without it); ReadOnly fields are not settings. A field
    ''' that is itself a group (classlogoptions.filter) is copied, compared and stored with it.
    ''' </summary>
    Public MustInherit Class classsettings

        Private Function settingfields() As List(Of FieldInfo)
            Dim fields As New List(Of FieldInfo)
            For Each f As FieldInfo In Me.GetType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                If Not f.IsInitOnly Then fields.Add(f)
            Next
            Return fields
        End Function

        ''' <summary>
        ''' Copies this group into target (a screen backs a group up on entry and restores it on
        ''' quit).
        ''' </summary>
        Public Sub copycontents(ByVal target As classsettings)
            For Each f As FieldInfo In settingfields()
                If TypeOf f.GetValue(Me) Is classsettings Then
                    CType(f.GetValue(Me), classsettings).copycontents(CType(f.GetValue(target), classsettings))
                Else
                    f.SetValue(target, f.GetValue(Me))
                End If
            Next
        End Sub

        ''' <summary>
        ''' True when any setting differs from other.
        ''' </summary>
        Public Function different(ByVal other As classsettings) As Boolean
            For Each f As FieldInfo In settingfields()
                If TypeOf f.GetValue(Me) Is classsettings Then
                    If CType(f.GetValue(Me), classsettings).different(CType(f.GetValue(other), classsettings)) Then Return True
                ElseIf Not Object.Equals(f.GetValue(Me), f.GetValue(other)) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The key prefix of the group's rows, e.g. "record" for classrecord.
        ''' </summary>
        Protected Overridable Function keyprefix() As String
            Return Me.GetType.Name.Substring(5)
        End Function

        ''' <summary>
        ''' A group holding the factory defaults.
        ''' </summary>
        Protected Overridable Function defaults() As classsettings
            Return CType(Activator.CreateInstance(Me.GetType), classsettings)
        End Function

        ''' <summary>
        ''' Writes the group to CONFIG.SDF. keepdbopen leaves the database open for the caller.
        ''' </summary>
        Public Sub save(Optional ByVal keepdbopen As Boolean = False)
            SQL.DB_Open(True, CONFIGDB, CONFIGPASSWORD)
            saveitems(keyprefix())
            If Not keepdbopen Then SQL.DB_Open(False, "", "")
        End Sub

        Private Sub saveitems(ByVal prefix As String)
            For Each f As FieldInfo In settingfields()
                If TypeOf f.GetValue(Me) Is classsettings Then
                    CType(f.GetValue(Me), classsettings).saveitems(prefix & "_" & f.Name.TrimStart("_"c))
                Else
                    saveitem("config", prefix & "_" & f.Name.TrimStart("_"c), f.GetValue(Me))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Loads the group from the open database. A setting without a row gets its default.
        ''' </summary>
        Friend Sub load()
            defaults().copycontents(Me)
            loaditems(keyprefix())
        End Sub

        Private Sub loaditems(ByVal prefix As String)
            For Each f As FieldInfo In settingfields()
                Dim value As Object = f.GetValue(Me)
                If TypeOf value Is classsettings Then
                    CType(value, classsettings).loaditems(prefix & "_" & f.Name.TrimStart("_"c))
                Else
                    loaditem("config", prefix & "_" & f.Name.TrimStart("_"c), f.FieldType, value, value)
                    f.SetValue(Me, value)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Factory defaults, written at once.
        ''' </summary>
        Public Sub initialise()
            defaults().copycontents(Me)
            save()
        End Sub

    End Class

    Public Class classrecord
        Inherits classsettings
        ''' <summary>
        ''' 0 off, 1 immediate (print), 2 auto (save), 3 both, 4 statistics, 5 multi.
        ''' </summary>
        Public mode As Byte = 0
        ''' <summary>
        ''' 0 none, 1 FTDI serial printer, 2 USB printer, 3 PDF file, 4 network printer.
        ''' </summary>
        Public printer As Byte = 0
        Public printerbaud As Long = 9600
        ''' <summary>
        ''' 0 gives 7E1, anything else 8N1.
        ''' </summary>
        Public printerwordlen As Byte = 1
        Public printeripaddress As IPAddress = IPAddress.Loopback
        Public logprinter As Byte = 0
        Public logprinteripaddress As IPAddress = IPAddress.Loopback
        ''' <summary>
        ''' 0 USB serial, 1 TCP/IP, 2 and 3 USB disk.
        ''' </summary>
        Public limsdest As Byte = 0
        ''' <summary>
        ''' 0 none, 1 CSV, 2 XML.
        ''' </summary>
        Public limsformat As Byte = 0
        Public limsipaddress As IPAddress = IPAddress.Loopback
        Public limsoutputfields As Integer = &H7FFFFFFF
        ''' <summary>
        ''' Minutes, 0 = no limit.
        ''' </summary>
        Public multiduration As Integer = 0
        ''' <summary>
        ''' Seconds between multi readings.
        ''' </summary>
        Public multiinterval As Integer = 10
    End Class

    Public Class classservice
        Inherits classsettings

        ''' <summary>
        ''' In the order of the list MenuServiceTools shows.
        ''' </summary>
        Public Enum debugmodes As Byte
            off = 0
            reading = 1
            peltiercomm = 2
            peltiersd = 3
            softwaredev = 4
            usbactivesync = 5
        End Enum

        ''' <summary>
        ''' Batch id case: 0 lower only, 1 upper only, 2 both defaulting to lower, 3 both defaulting to
        ''' upper.
        ''' </summary>
        Public Enum batchcaseopts As Byte
            lowercaseonly = 0
            uppercaseonly = 1
            lowerbothcases = 2
        End Enum

        Public activesyncenabled As Byte = 0
        Public aromaserialoutput As Boolean = False
        Public autocalib As Byte = 0
        Public batchcaseopt As Byte = 0
        Public debugmode As debugmodes = debugmodes.off
        Public distriblang As Long = 0
        Public emulatedpol As Byte = 0
        Public fanmaxspeed As Integer = 100
        Public fanmode As Byte = 0
        Public maxcontroltemp As Single = 40
        Public mincontroltemp As Single = 15
        Public networkcomms As Boolean = False
        Public recordtempdata As Byte = 0
        Public setupwizard As Byte = 0
        Public startupgreeting As String = ""
        Public startuplock As Byte = 0
        Public statsmode As Byte = 0
        Public tecadjust As Double = 1
        Public usezebraprinter As Byte = 0

        ''' <summary>
        ''' Loads the service group on its own; power-up does this first, before the language.
        ''' </summary>
        Public Overloads Sub load(ByVal keepdbopen As Boolean, ByVal firstload As Boolean)
            SQL.DB_Open(True, CONFIGDB, CONFIGPASSWORD)
            MyBase.load()
            If Not keepdbopen Then SQL.DB_Open(False, "", "")
        End Sub

        ''' <summary>
        ''' ActiveSync over USB is allowed only when enabled: the CE USB function driver key is
        ''' pointed at serial (ActiveSync) or at the instrument's own USB class.
        ''' </summary>
        Public Sub activesyncenableupdateregistry()
            Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Drivers\USB\FunctionDrivers")
            If activesyncenabled = 1 Then
                rk.SetValue("DefaultClientDriver", "Serial_Class")
            Else
                rk.SetValue("DefaultClientDriver", "USB_Class")
            End If
            rk.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Export and filter options of a log (syslog or saved results). The name is the key prefix
    ''' of its rows.
    ''' </summary>
    Public Class classlogoptions
        Inherits classsettings

        Public Enum autoclearoptions As Byte
            none = 0
            clear = 1
        End Enum

        Public Enum enumformat As Byte
            csv = 0
            pdf = 1
        End Enum

        ''' <summary>
        ''' The same values as enumformat.
        ''' </summary>
        Public Enum formats As Byte
            csv = enumformat.csv
            pdf = enumformat.pdf
        End Enum

        ''' <summary>
        ''' 0 the USB disk, 1 the instrument's own storage (served by FTP).
        ''' </summary>
        Public Enum exportdest As Byte
            usb = 0
            user = 1
        End Enum

        Public ReadOnly name As String
        Public autoclear As Byte = 0
        Public destination As Byte = 0
        Public format As Byte = 0
        ''' <summary>
        ''' 0 none, 1 daily, 2 weekly, 3 monthly.
        ''' </summary>
        Public scheduled As Byte = 0
        Public lastexported As Date = Date.MinValue    'never exported, as the export screen reads it
        Public lastscheduled As Date = New Date(1900, 1, 1)
        Public filter As New classfilteroptions

        Public Sub New(ByVal name As String)
            Me.name = name
        End Sub

        Protected Overrides Function keyprefix() As String
            Return name
        End Function

        Protected Overrides Function defaults() As classsettings
            Return New classlogoptions(name)
        End Function

        ''' <summary>
        ''' Summary shown in the options menu: format and destination, in the words of the export
        ''' options screen (MenuDataSavedOptionsExport), e.g. "pdf > usb".
        ''' </summary>
        Public ReadOnly Property outputstr() As String
            Get
                Return {lang.values(173), lang.values(118)}(format) & " > " & {lang.values(117), lang.values(175)}(destination)
            End Get
        End Property

        Public ReadOnly Property scheduledexportrequired() As Boolean
            Get
                Return globals.scheduledexportrequired(scheduled, lastscheduled)
            End Get
        End Property

        Public Class classfilteroptions
            Inherits classsettings

            Public Enum sortorder As Byte
                newestfirst = 0
                oldestfirst = 1
            End Enum

            ''' <summary>
            ''' In the order shown: {"show all", "no", "yes"}.
            ''' </summary>
            Public Enum binaryoption As Byte
                all = 0
                no = 1
                yes = 2
            End Enum

            Public order As Byte = 0
            Public exported As binaryoption = binaryoption.all
            Public comment As binaryoption = binaryoption.all
            Public signedapprover As binaryoption = binaryoption.all
            Public signedreviewer As binaryoption = binaryoption.all
            Public signedsubmitter As binaryoption = binaryoption.all
            Public startdate As Date = Nothing
            Public enddate As Date = Nothing
            ''' <summary>
            ''' One bit per syslog type; all set passes every type.
            ''' </summary>
            Public type As Long = &HFF
            Public user As String = ""
            Public batch As String = ""
            Public method As String = ""

            ''' <summary>
            ''' The "not set" date: the filters test startdate/enddate against Nothing and 1900-01-01.
            ''' </summary>
            Public ReadOnly Property filterdate_clear() As Date
                Get
                    Return Nothing
                End Get
            End Property

            Public ReadOnly Property startdate_isset() As Boolean
                Get
                    Return startdate >= New Date(1900, 1, 1)
                End Get
            End Property

            Public ReadOnly Property enddate_isset() As Boolean
                Get
                    Return enddate >= New Date(1900, 1, 1)
                End Get
            End Property

            Public ReadOnly Property isfiltered() As Boolean
                Get
                    Return exported <> binaryoption.all Or comment <> binaryoption.all Or signedapprover <> binaryoption.all Or
                        signedreviewer <> binaryoption.all Or signedsubmitter <> binaryoption.all Or startdate_isset Or enddate_isset Or
                        (type And &HFF) <> &HFF Or user <> "" Or batch <> "" Or method <> ""
                End Get
            End Property

            ''' <summary>
            ''' The second argument is always True where it is called; all settings are compared.
            ''' </summary>
            Public Overloads Function different(ByVal other As classfilteroptions, ByVal all As Boolean) As Boolean
                Return MyBase.different(other)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Another name for classlogoptions as the syslog options (classconfig.classsyslogopts.formats).
    ''' </summary>
    Public Class classsyslogopts
        Inherits classlogoptions
        Public Sub New()
            MyBase.New("syslog")
        End Sub
    End Class

    Public Class classdatetime
        Inherits classsettings

        Public Enum enumsyncclockmode As Byte
            auto = 0
            sync_auto = 1
        End Enum

        ''' <summary>
        ''' Index 0 is the form stored calibration dates are written in, as convertdatestrtodate
        ''' reads them; the date formats offered follow, in the order of format.
        ''' </summary>
        Public ReadOnly dateformatstring() As String = {"dd/MM/yy", "dd/MM/yyyy", "MM/dd/yyyy", "yyyy/MM/dd"}
        Public format As Byte = 0
        Public summertime As Byte = 0
        Public localtimeoffset As TimeSpan = TimeSpan.Zero
        ''' <summary>
        ''' NTP server name or address, "" = none.
        ''' </summary>
        Public timeserver As String = ""

        Public ReadOnly Property currentdateformat() As String
            Get
                Return dateformatstring(format + 1)
            End Get
        End Property

        ''' <summary>
        ''' Reformats a stored date ("dd/MM/yy HH:mm", see dateformatstring(0)) in the current
        ''' format. Text that is no such date comes back unchanged.
        ''' </summary>
        Public Function datestrformat(ByVal stored As String) As String
            Dim d As Date
            If Date.TryParseExact(stored, dateformatstring(0) & " HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                Return d.ToString(currentdateformat & " HH:mm", CultureInfo.InvariantCulture)
            ElseIf Date.TryParseExact(stored, dateformatstring(0), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                Return d.ToString(currentdateformat, CultureInfo.InvariantCulture)
            End If
            Return stored
        End Function

        ''' <summary>
        ''' Local time is the time server's UTC plus localtimeoffset, plus an hour in summertime.
        ''' </summary>
        Private Function utcoffset() As TimeSpan
            Return localtimeoffset + TimeSpan.FromHours(summertime)
        End Function

        ''' <summary>
        ''' Sets the clock (UTC, through SetSystemTime) so that Now gives the local time newdate: the
        ''' clock keeps local time; offset and summertime are already in newdate.
        ''' </summary>
        Public Function setclockfromdate(ByVal newdate As Date) As Boolean
            Dim utc As Date = newdate.ToUniversalTime()
            Dim st As New Declare_RFM340_DLL.SYSTEMTIME
            st.Year = utc.Year
            st.Month = utc.Month
            st.DayOfWeek = utc.DayOfWeek
            st.Day = utc.Day
            st.Hour = utc.Hour
            st.Minute = utc.Minute
            st.Second = utc.Second
            st.Milliseconds = utc.Millisecond
            Try
                If SetSystemTime(st) = 0 Then Return False
            Catch ex As Exception
                Return False
            End Try
            ' Mono's form timers run on this clock, so one set back would wait as long: the home
            ' screen's one-second timer, which draws the time for every header, starts again.
            If measurementdisplayactive AndAlso frmMeasurementDisplay.timerBackgroundTasksOneSecond.Enabled Then
                frmMeasurementDisplay.timerBackgroundTasksOneSecond.Enabled = False
                frmMeasurementDisplay.timerBackgroundTasksOneSecond.Enabled = True
            End If
            Return True
        End Function

        ''' <summary>
        ''' Asks timeserver for the time (SNTP, UDP port 123) and sets the clock from it. networktime
        ''' receives the local time the server gave. False when no server is set, none answers
        ''' within 3 s, or the clock could not be set.
        ''' </summary>
        Public Function syncroniseclocktonetwork(ByVal mode As enumsyncclockmode, Optional ByRef networktime As Date = Nothing) As Boolean
            If timeserver = "" Then Return False
            Dim client As New UdpClient
            Try
                ' LI 0, version 3, mode 3 (client).
                Dim request(47) As Byte
                request(0) = &H1B
                client.Client.ReceiveTimeout = 3000
                client.Connect(timeserver, 123)
                client.Send(request, request.Length)
                Dim server As IPEndPoint = Nothing
                Dim reply() As Byte = client.Receive(server)
                ' Only a server reply (mode 4) with a transmit time counts.
                If reply.Length < 48 OrElse (reply(0) And 7) <> 4 Then Return False
                Dim seconds As ULong = 0, fraction As ULong = 0
                For i As Integer = 40 To 43
                    seconds = (seconds << 8) Or reply(i)
                    fraction = (fraction << 8) Or reply(i + 4)
                Next
                If seconds = 0 Then Return False
                ' The transmit time counts seconds since 1900-01-01 UTC, the fraction in 1/2^32 s.
                Dim utc As Date = New Date(1900, 1, 1).AddSeconds(seconds).AddMilliseconds(fraction * 1000.0 / 4294967296.0)
                networktime = utc + utcoffset()
                Return setclockfromdate(networktime)
            Catch ex As Exception
                Return False
            Finally
                client.Close()
            End Try
        End Function
    End Class

    Public Class classdisp
        Inherits classsettings

        Public Enum configurations As Byte
            user = 0
            factory = 1
        End Enum

        Public Enum headers As Byte
            notemperature = 0
            temperature_and_time = 1
        End Enum

        Public Enum ods As Byte
            AU = 0
            Abs = 1
        End Enum

        Public Enum readings As Byte
            od_conc_time_temp = 0
            conc = 3
        End Enum

        Public Enum temps As Byte
            C = 0
            F = 1
        End Enum

        ''' <summary>
        ''' Percent, 1 to 100.
        ''' </summary>
        Public backlight As Byte = 80
        Public configuration As Byte = configurations.user
        Public header As Byte = headers.temperature_and_time
        Public od As Byte = ods.AU
        Public temp As Byte = temps.C
        Public reading As Byte = readings.od_conc_time_temp
        Public remotedisp As Byte = 0
        ''' <summary>
        ''' The language loaded at power-up, "" = the default.
        ''' </summary>
        Public language As String = ""
    End Class

    Public Class classglp
        Inherits classsettings

        Public batch As Byte = classglpoptions.ignore
        Public loguser As Byte = classglpoptions.ignore
        Public rememberlast As Byte = 0
        Private _instrlocation As String = "-"
        Public sampleidcaption As String = "Sample ID:"

        ''' <summary>
        ''' The instrument's location, "-" or "" = none.
        ''' </summary>
        Public Property instrlocation() As String
            Get
                Return _instrlocation
            End Get
            Set(ByVal value As String)
                _instrlocation = value
            End Set
        End Property
    End Class

    Public Class classtemp
        Inherits classsettings

        ''' <summary>
        ''' classsystemsettings.classtemp.modes; by default a Peltier model controls the temperature.
        ''' </summary>
        Public mode As Byte = instrument.usepeltier
        ''' <summary>
        ''' °C, 0.2 to 0.5.
        ''' </summary>
        Public ticktol As Single = 0.2
        Public ticktolmax As Single = 0.5
        Public disablepresser As Byte = 0
    End Class

    Public Class classmaint
        Inherits classsettings

        Public Enum backupschedules As Byte
            none = 0
            daily = 1
            weekly = 2
            monthly = 3
        End Enum

        ''' <summary>
        ''' 0 the USB disk, 1 the instrument's own storage (\SDMemory\ADP400\User\Backups, served by FTP).
        ''' </summary>
        Public backupdestination As Byte = 0
        Public backupscheduled As Byte = backupschedules.none
        Public backuplast As Date = New Date(1900, 1, 1)
        Public backupreminder As Date = New Date(1900, 1, 1)

        ''' <summary>
        ''' Backups into the instrument's own storage run on schedule, by themselves.
        ''' </summary>
        Public ReadOnly Property scheduledexportrequired() As Boolean
            Get
                Return backupdestination = 1 And globals.scheduledexportrequired(backupscheduled, backuplast)
            End Get
        End Property

        ''' <summary>
        ''' Backs the databases up now to the chosen destination, then dates the next reminder and
        ''' says so. A USB backup with no disk, several disks or a failed copy says that instead
        ''' (as the Data menu's USB jobs do) and returns False.
        ''' </summary>
        Public Function backupnow(ByVal pic As PictureBox) As Boolean
            Dim ok As Boolean
            If backupdestination = 1 Then
                ok = backuptoftp(False, pic, Nothing)
            Else
                ok = usbdisk.backup()
                If Not ok Then
                    Dim m As String = lang.dialogsnext(227, 1)
                    If usbdisk.lastnoofusbdisks = 0 Then
                        m = lang.dialogsnext(218, 1)
                    ElseIf usbdisk.lastnoofusbdisks > 1 Then
                        m = lang.dialogsnext(224, 2)
                    End If
                    msgpopup.showdialog(lang.dialogs(9), m, lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False, False, False)
                End If
            End If
            If ok Then
                backuplast = Now
                config.calc_filterreminder(backupreminder, backuplast, backupscheduled)
                save()
                msgpopup.showdialog(lang.names(432), String.Format(lang.dialogsnext(600, 1), backuplast.ToString(config.datetime.currentdateformat())), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False, False, False)
            End If
            Return ok
        End Function

        ''' <summary>
        ''' Copies every file of Databases into \SDMemory\ADP400\User\Backups\yyMMdd_HHmmss
        ''' (with "_autobackup" for a scheduled one), where the FTP server offers it.
        ''' </summary>
        Public Function backuptoftp(ByVal autobackup As Boolean, ByVal pic1 As PictureBox, ByVal pic2 As PictureBox) As Boolean
            Dim folder As String = Now.ToString("yyMMdd_HHmmss") & If(autobackup, "_autobackup", "")
            Try
                Dim dest As DirectoryInfo = Directory.CreateDirectory("\SDMemory\ADP400\User\Backups\" & folder)
                For Each f As FileInfo In New DirectoryInfo("\SDMemory\ADP400\Databases\").GetFiles("*.*")
                    f.CopyTo(dest.FullName & "\" & f.Name)
                Next
            Catch ex As Exception
                Return False
            End Try
            syslog.add(classsyslog.types.LOGENTRY_INFO, "Backup completed. (\User\Backups\" & folder & ")")
            Return True
        End Function
    End Class

    Public Class classread
        Inherits classsettings

        ''' <summary>
        ''' 0 fast, 1 medium, 2 slow (optics.Av 6, 45, 90).
        ''' </summary>
        Public response As Byte = 1
        Public applcorrection As Byte = 0
        Public purityudequation As String = ""
        Public rfmipaddress As IPAddress = IPAddress.Loopback

        ''' <summary>
        ''' Seconds the reading buffer takes to fill at this response (30 s at Av 90).
        ''' </summary>
        Public ReadOnly Property responseinseconds() As Double
            Get
                Return {6, 45, 90}(response) / 3
            End Get
        End Property
    End Class

    Public Class classcalibconfig
        Inherits classsettings

        ''' <summary>
        ''' Days between span calibrations before a warning, 0 = off.
        ''' </summary>
        Public warningfreq As Integer = 0

        Public Function overdue(ByVal lastspan As Date) As Boolean
            Return warningfreq > 0 And Now > lastspan.AddDays(warningfreq)
        End Function
    End Class

    Public Class classserial
        Public baud As Long = 9600
        Public wordlen As Byte = 1
    End Class

    Public Class classnetwork
        ''' <summary>
        ''' The registry key of the Ethernet adapter's TCP/IP settings.
        ''' </summary>
        Public tcpipregkey As String = "Comm\ENET1\Parms\TcpIp"
    End Class

#End Region

End Class
