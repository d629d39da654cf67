Public Class classdatetimein
    Public title As String
    Public caption As String
    Public dateonly As Boolean
    Public min As Date
    Public max As Date
    Public action As DialogResult
    Public value As Date
    Public note As String

    ''' <summary>
    ''' Asks for a new date and time, starting from the current time, and on OK sets the clock and
    ''' logs the result; the logged previous time is taken before the dialog opens.
    ''' </summary>
    Sub setinstrumenttimedate()
        Dim newdate As Date = Now
        Dim previousdate As Date = Now
        Dim tmpdate As Date = Nothing
        ' newdate is passed by reference and changes only when the user confirms.
        Me.action = Me.showdialog(lang.names(38), lang.dialogs(16) & lang.dialogs(17), newdate, "", False)
        If Me.action = DialogResult.OK Then
            If config.datetime.setclockfromdate(newdate) Then
                syslog.add(classsyslog.types.configchange, "Clock set (previous time/date " & previousdate.ToString(config.datetime.dateformatstring(0) & " HH:mm:ss") & ")")
            Else
                ' If setting the clock fails, the error is logged and a popup is shown.
                syslog.add(classsyslog.types.configerror, "An error occurred whilst setting the clock.")
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(19, 1), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 9, False, False, False, False, False, False, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the form without resetting the fields, so it uses whatever the last call left in them.
    ''' </summary>
    Function showdialog() As DialogResult
        Return frmOBDAREX_DateTimeEntry.ShowDialog()
    End Function
    Function showdialog(ByVal _title As String, ByVal _caption As String, ByRef _value As Date, ByVal _note As String, ByVal _dateonly As Boolean) As DialogResult
        Me.title = _title
        Me.caption = _caption
        Me.value = _value
        Me.note = _note
        Me.dateonly = _dateonly
        ' The fields are set before the form opens.
        Dim ret As DialogResult = frmOBDAREX_DateTimeEntry.ShowDialog()
        ' A cancelled dialog leaves the caller's date unchanged.
        If ret = Windows.Forms.DialogResult.OK Then
            _value = Me.value
        End If
        Return ret
    End Function
    Public Enum actionresults As Byte
        quit = 0
        entered = 1
    End Enum
End Class
