' Runs the measurement screen's method selection and its method-editing access check, and provides
' one set of read/write helpers for several kinds of link. methodSelection shows the method list
' and applies the choice: a changed temperature setpoint, cleared buffer timers, or a hand-off to
' methodselectedtoedit when an entry is held. The edit routine sets alist.action back to held so
' that the selection loop opens again afterwards. Each serialinterface_ routine dispatches on its
' port argument: a SerialPort instance, or one of the strings "TCP" or "USBSERIAL", with any other
' string going to the USBComms routines. Numeric input routines parse a carriage-return-terminated
' line read by serialinterface_inputstring.
Imports System.IO.Ports
Imports System.Threading

Partial Public Class frmMeasurementDisplay
    Inherits System.Windows.Forms.Form


#Region "Functions"



    '*****************************************************************************************************************************
    '*****************************************************************************************************************************
    '*****************************************************************************************************************************
    '*****************************************************************************************************************************
    '*****************************************************************************************************************************

    Private Sub methodSelection()
        '
        ' This function will run the code to select a method
        '
        Dim everythingloaded As Boolean = True
        Dim methodrestoretemp As Boolean = False
        ' The temperature and index of the method selected on entry are kept, so that after a new
        ' choice the code can tell whether the setpoint or the selected method actually changed.
        Dim methodsettemp As Single = methods.items(methods.selected).settemp
        Dim selectedorig As Byte = methods.selected

        Dim close As Boolean = False

        ' With methods switched off there is no list: the first method is edited directly and the
        ' routine returns.
        If methods.usemethods = False Then
            methodtoedit = methods.items(0)
            MenuSetupMethodItem.titletype = 0
            MenuSetupMethodItem.allowdelete = False
            MenuSetupMethodItem.allowadvanced = True
            MenuSetupMethodItem.ShowDialog()
            Exit Sub
        End If

        ' Repeats for as long as the user holds an entry to edit it, rebuilding the list each time
        ' so that edits are reflected.
        Do
            alist.title = lang.dialogs(79)
            alist.curpos = 0
            alist.items.Clear()
            alist.action = classalist.actionresult.none
            Dim i As Integer
            ' The first hidenom*2 methods are never listed. For example, hidenom = 1 starts the
            ' list at index 2.
            For i = methods.hidenom * 2 To methods.items.Count - 1
                ' Inactive methods are still listed when the protection level is below 4.
                If (methods.items(i).active) Or (users.protectionlevel < 4) Then
                    alist.items.Add(methods.items(i).name)
                    ' Places the cursor on the currently selected method. If none matches, the
                    ' cursor stays at 0.
                    If methods.selectedmethod.name = methods.items(i).name Then
                        alist.curpos = alist.items.Count - 1
                    End If
                End If
            Next
            ' A selectmeth of 0 uses the list dialog, which lets an entry be held. Any other value
            ' uses selection by number.
            If methods.selectmeth = 0 Then
                alist.allowhold = True
                frmOBDAREX_ListDialog.ShowDialog()
                alist.allowhold = False
            Else
                frmMethodSelectByNo.ShowDialog()
            End If

            If alist.action <> classalist.actionresult.quit Then
                If alist.action = classalist.actionresult.selected Then
                    ' The list holds only names, so the chosen name is mapped back to its index in
                    ' methods.items.
                    methods.selected = methods.returnmethodindex(alist.items(alist.curpos).ToString, False)
                    If methods.items(methods.selected).name <> "span" Then
                        ' The setpoint moves only when temperature mode is on and the new method's
                        ' temperature differs from the one selected on entry. For example, 25.0
                        ' then 30.0 calls changepeltiersetpoint(30.0). A method named "span" never
                        ' changes it.
                        If (methods.items(methods.selected).settemp <> methodsettemp) And (config.temp.mode) Then
                            changepeltiersetpoint(methods.items(methods.selected).settemp)
                        End If
                    End If
                    ' Buffer timers are cleared only when a different method index ends up
                    ' selected.
                    If methods.selected <> selectedorig Then
                        pol.clearbuffertimers()
                    End If
                ElseIf alist.action = classalist.actionresult.held Then
                    methodselectedtoedit(alist.items(alist.curpos).ToString, False)
                End If
            End If
            ' A quit request from a nested menu forces the action to quit, which ends the loop
            ' even after an edit set it to held.
            If menus.quittomeasurementdisplay Then
                alist.action = classalist.actionresult.quit
            End If
        Loop Until alist.action <> classalist.actionresult.held
    End Sub

    Private Sub methodselectedtoedit(ByVal nameofmethodselected As String, ByVal allowlogin As Boolean)
        '
        'This needs to check whether the org method user is higher than the current user
        'if they are higher then ask for a higher admin level to be logged in
        '
        Dim sendingmessages As Boolean = True
        Dim [continue] As Boolean = False
        Dim loggedin As Boolean = False

        ' With nobody logged in, a login prompt is always allowed.
        If users.loggedin = 0 Then
            allowlogin = True
        End If

        ' Access is granted when the logged-in user's rights, masked with 68, give a nonzero
        ' result.
        If (users.loggedin > 0) And (users.member(users.loggedin).rights And 68) Then
            [continue] = True
        ElseIf allowlogin Then
            ' When member 2's pin equals users.disablingpin, the login step is skipped and editing
            ' proceeds without any rights check.
            If users.member(2).pin <> users.disablingpin Then
                frm_UIPasswordEntry.buttonheld = True
                Dim text As String = lang.names(138) + nameofmethodselected
                ' Shortens the prompt text with "..." so that it fits a width of 250 in the given
                ' font and graphics.
                trimstring(gform, stdfont, text, "...", 250)
                Dim loginack As Byte = users.login(text, COLOUR_HEADER_WARNING, "")
                ' A nonzero login result means someone logged in. That user's rights are then
                ' checked with the same mask before editing is allowed.
                If loginack <> 0 Then
                    If (users.member(users.loggedin).rights() And 68) Then
                        [continue] = True
                        loggedin = True
                    Else
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) + lang.dialogs(129), lang.keyrefsmuli(New Integer() {lang.langitem.oklower, 0, 0, 0}), 8, False, False, False, False, False, False, False)
                    End If
                End If
            Else
                [continue] = True
            End If
        Else
            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) + lang.dialogs(129), lang.keyrefsmuli(New Integer() {lang.langitem.oklower, 0, 0, 0}), 8, False, False, False, False, False, False, False)
        End If

        If [continue] Then
            ' The editor works on methodtoedit, a copy, so the stored method is changed only
            ' through methods.edit below.
            methods.copycontents(methods.items(methods.findindex(nameofmethodselected)), methodtoedit)
            MenuSetupMethodItem.titletype = 1
            MenuSetupMethodItem.allowdelete = False
            MenuSetupMethodItem.allowadvanced = True
            ' The button-held flag passes to the editor only when no login happened in this call.
            MenuSetupMethodItem.buttonheld = Not loggedin
            methods.selected = methods.findindex(nameofmethodselected)
            MenuSetupMethodItem.ShowDialog()
            MenuSetupMethodItem.buttonheld = False
            ' The stored method is looked up by the copy's current name. It is written back and
            ' logged only if the comparison reports a difference.
            If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False, True) Then
                methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
                syslog.add(classsyslog.types.events, "Method " + methodtoedit.name + " altered. (" + methodtoedit.summary(True) + ")")
            End If
            ' Setting alist.action to held makes methodSelection loop and show the list again,
            ' unless a quit to the measurement display was requested.
            If menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
                alist.action = classalist.actionresult.held
            End If
            sendingmessages = False
        End If
    End Sub

#End Region
#Region "Serial interface wrap-up"


    Public Function serialinterface_readbyte(ByRef port As Object) As Byte
        Dim str As String

        If TypeOf (port) Is System.IO.Ports.SerialPort Then
            Dim portComport As SerialPort = port
            ' Blocks, polling every 50 ms, until at least one byte is waiting. There is no
            ' timeout.
            While portComport.BytesToRead = 0
                Thread.Sleep(50)
            End While
            Return portComport.ReadByte
        Else
            str = CType(port, String)
            If str = "TCP" Then
                Return TCPReadByte()
            ElseIf str = "USBSERIAL" Then
                Dim retval As Byte()
                Dim result As FT_STATUS
                ' A one-byte buffer is filled by the FTDI read, and its first byte is returned.
                Dim byteout(0) As Byte
                byteout(0) = 0
                retval = byteout
                result = ftdi.commreadbyte(ftdi_com_handle, retval)
                Return retval(0)
            Else
                Return USBCommsReadByte()
            End If
        End If
    End Function

    Public Function serialinterface_writeline(ByRef port As Object, ByVal outstring As String) As Boolean
        Dim str As String

        If TypeOf (port) Is System.IO.Ports.SerialPort Then
            Dim portComport As SerialPort = port
            ' SerialPort.WriteLine appends the port's own NewLine setting. Exceptions from it are
            ' not caught here, so they reach the caller.
            portComport.WriteLine(outstring)
            serialinterface_writeline = True
        Else
            str = CType(port, String)
            If str = "TCP" Then
                serialinterface_writeline = TCPWriteLine(outstring)
            ElseIf str = "USBSERIAL" Then
                ' For the FTDI link the line ending is appended explicitly as vbNewLine. Success
                ' means the driver returned FT_OK.
                serialinterface_writeline = (ftdi.commwrite(ftdi_com_handle, (outstring + vbNewLine)) = FT_STATUS.FT_OK)
            Else
                serialinterface_writeline = USBCommsWriteLine(outstring)
            End If
        End If
    End Function

    Public Function serialinterface_write(ByRef port As Object, ByVal outstring As String) As Boolean
        Dim noerror As Boolean = True
        Dim str As String

        If TypeOf (port) Is System.IO.Ports.SerialPort Then
            Dim portComport As SerialPort = port
            ' Any exception from the serial write is turned into a False return instead of
            ' propagating.
            Try
                portComport.Write(outstring)
            Catch ex As Exception
                noerror = False
            End Try
        Else
            str = CType(port, String)
            If str = "TCP" Then
                noerror = TCPWrite(outstring)
            ElseIf str = "USBSERIAL" Then
                noerror = (ftdi.commwrite(ftdi_com_handle, outstring) = FT_STATUS.FT_OK)
            Else
                noerror = USBCommsWrite(outstring)
            End If
        End If

        Return noerror
    End Function

    ''' <summary>
    ''' Byte and short input share the integer path, so all three accept the same range.
    ''' </summary>
    Public Sub serialinterface_inputbyte(ByRef port As Object, ByRef inshort As Integer)
        serialinterface_inputinteger(port, inshort)
    End Sub

    Public Sub serialinterface_inputshort(ByRef port As Object, ByRef inshort As Integer)
        serialinterface_inputinteger(port, inshort)
    End Sub
    Public Sub serialinterface_inputinteger(ByRef port As Object, ByRef ininteger As Integer)
        Dim s As String = ""
        serialinterface_inputstring(port, s)
        Try
            ' Convert.ToInt16 accepts only -32768 to 32767. For example, "42" gives 42, while
            ' "abc" or "40000" throws and the result becomes 0.
            ininteger = Convert.ToInt16(s)
        Catch ex As Exception
            ininteger = 0
        End Try
    End Sub
    Public Sub serialinterface_inputsingle(ByRef port As Object, ByRef insingle As Single)
        Dim s As String = ""
        serialinterface_inputstring(port, s)
        Try
            ' Text that fails to parse as a Single leaves 0. Parsing follows the current culture's
            ' number format.
            insingle = Convert.ToSingle(s)
        Catch ex As Exception
            insingle = 0
        End Try
    End Sub
    Public Sub serialinterface_inputdouble(ByRef port As Object, ByRef indouble As Double)
        Dim s As String = ""
        serialinterface_inputstring(port, s)
        Try
            indouble = Convert.ToDouble(s)
        Catch ex As Exception
            indouble = 0
        End Try
    End Sub

    Public Sub serialinterface_inputstring(ByRef port As Object, ByRef instring As String)
        ' Every branch reads bytes until a carriage return (13), which is not stored. It then
        ' waits about 100 ms and discards at most one further byte, such as a following line feed.
        instring = ""
        Dim inbyte As Byte
        Dim str As String

        If TypeOf (port) Is System.IO.Ports.SerialPort Then
            Dim portComport As SerialPort = port
            Do

                While portComport.BytesToRead = 0
                    Thread.Sleep(50)
                End While

                inbyte = portComport.ReadByte
                If inbyte <> 13 Then
                    ' Each byte is converted with Chr, so bytes above 127 map through the system
                    ' code page.
                    instring = instring & Chr(inbyte)
                End If

            Loop Until inbyte = 13

            Dim s As New Stopwatch
            s.Reset()
            s.Start()

            ' A busy wait of just over 100 ms, giving a trailing byte time to arrive before the
            ' single check below.
            Do
            Loop Until s.ElapsedMilliseconds > 100

            If portComport.BytesToRead > 0 Then
                inbyte = portComport.ReadByte
            End If
        ElseIf TypeOf (port) Is String Then
            str = CType(port, String)
            If str = "TCP" Then
                Do
                    ' Spins without sleeping until the TCP link reports data.
                    While Not TCPDataAvailable()
                    End While

                    inbyte = TCPReadByte()
                    If inbyte <> 13 Then
                        instring = instring & Chr(inbyte)
                    End If

                Loop Until inbyte = 13

                Dim s As New Stopwatch
                s.Reset()
                s.Start()

                Do
                Loop Until s.ElapsedMilliseconds > 100

                If TCPDataAvailable() Then
                    inbyte = TCPReadByte()
                End If


            ElseIf str = "USBSERIAL" Then
                Dim i As Integer
                Dim retval As Byte()
                Dim byteout(0) As Byte


                i = 0
                byteout(0) = 0
                retval = byteout
                Do
                    Do
                        ' Asks the FTDI driver how many bytes are queued, sleeping 50 ms between
                        ' queries, until at least one is reported.
                        ftdi.commdatatoread(ftdi_com_handle, i)
                        Thread.Sleep(50)
                    Loop Until i > 0

                    ftdi.commreadbyte(ftdi_com_handle, retval)
                    inbyte = retval(0)
                    If inbyte <> 13 Then
                        instring = instring & Chr(inbyte)
                    End If

                Loop Until inbyte = 13

                ' Here the 100 ms pause uses Thread.Sleep rather than a stopwatch. The queue is
                ' then checked once for a trailing byte.
                Thread.Sleep(100)
                i = 0
                ftdi.commdatatoread(ftdi_com_handle, i)
                If i > 0 Then
                    inbyte = ftdi.commreadbyte(ftdi_com_handle, retval)
                End If

            Else

                Do
                    ' Like the TCP branch, this spins without sleeping until data is available.
                    While Not USBCommsDataAvailable()
                    End While

                    inbyte = USBCommsReadByte()
                    If inbyte <> 13 Then
                        instring = instring & Chr(inbyte)
                    End If

                Loop Until inbyte = 13

                Dim s As New Stopwatch
                s.Reset()
                s.Start()

                Do
                Loop Until s.ElapsedMilliseconds > 100

                If USBCommsDataAvailable() Then
                    inbyte = USBCommsReadByte()
                End If
            End If
        End If
    End Sub

    Public Function serialinterface_dataavailable(ByRef port As Object) As Boolean
        Dim str As String
        Dim i As Integer

        ' Reports only whether at least one byte is waiting, not whether a full line has arrived.
        ' A port that is neither a SerialPort nor a string returns False.
        If TypeOf (port) Is System.IO.Ports.SerialPort Then
            Dim serialportcom As SerialPort = port
            serialinterface_dataavailable = (serialportcom.BytesToRead <> 0)
        ElseIf TypeOf (port) Is String Then
            str = CType(port, String)
            If str = "TCP" Then
                serialinterface_dataavailable = TCPDataAvailable()
            ElseIf str = "USBSERIAL" Then
                i = 0
                ' The FTDI driver writes the queued byte count into i, which starts at 0.
                ftdi.commdatatoread(ftdi_com_handle, i)
                serialinterface_dataavailable = (i > 0)
            Else
                serialinterface_dataavailable = USBCommsDataAvailable()
            End If
        Else
        End If
    End Function


#End Region

End Class
