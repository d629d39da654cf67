''' <summary>
''' Number entry driver. The caller fills title, caption, value, dform, note, minst and maxst, the
''' shared form frmOBDAREX_NumericalEntry reads them, and writes value and action back.
''' </summary>
Public Class classnumin

#Region "Enums..."

    ''' <summary>
    ''' quit is 0, so action reads as quit until a value is entered.
    ''' </summary>
    Public Enum actionresults As Byte
        quit = 0
        entered = 1
    End Enum

    ''' <summary>
    ''' Symbol soft key B offers. The entry screens step through negative, decimalpoint, exponent
    ''' and negativeexp with state + 1 and stop at blank. The other names are the start and end
    ''' states callers of the 10-argument showdialoglimitedrange pass.
    ''' </summary>
    Public Enum states As Integer
        plusminus = 0
        negative = 1
        decimalpoint = 2
        exponent = 3
        negativeexp = 4
        blank = 5
        value = negative
        shifted1numeric = negative
        necessary = negative
        standard = decimalpoint
        dp = decimalpoint
        parameter = decimalpoint
        number = exponent
        positivenumber = exponent
        precise = negativeexp
        alphaupper = negativeexp
        whole = blank
        onekeypress = blank
    End Enum

    ''' <summary>
    ''' dform codes: the upper nibble is the number of decimal places, 128 gives "G6" and 256 "E06"
    ''' (see frmOBDAREX_NumericalEntry Load and globals.dformToStringFormat).
    ''' </summary>
    Public Enum formats As Integer
        decimal1 = &H10
        decimal2 = &H20
    End Enum

    Public Enum dateformat As Integer
        normal = &H80
    End Enum

    Public Enum numformat As Integer
        floating = &H80
    End Enum

    Public Enum inputflag As Integer
        noenter = 0
    End Enum

#End Region

    Public title As String = ""
    Public caption As String = ""
    Public note As String = ""
    Public value As Double
    Public dform As Integer
    Public minst As states = states.negative
    Public maxst As states = states.negativeexp
    Public action As actionresults

    ''' <summary>
    ''' Shows the entry form once with the fields as the caller set them. The result is in action
    ''' and value.
    ''' </summary>
    Public Function showdialog() As DialogResult
        action = actionresults.quit
        Return frmOBDAREX_NumericalEntry.ShowDialog()
    End Function

    ''' <summary>
    ''' As showdialog, but a value outside min..max is refused with a message and the entry is
    ''' offered again with the previous value. The two flags are passed by callers for
    ''' resolution handling and are not used here.
    ''' </summary>
    Public Function showdialoglimitedrange(ByVal min As Double, ByVal max As Double, ByVal useresol As Boolean, ByVal flag As Boolean) As DialogResult
        Dim result As DialogResult
        Dim previous As Double = value
        Do
            result = showdialog()
            If action <> actionresults.entered Then Exit Do
            If value >= min And value <= max Then Exit Do
            ' Out of range: tell the user, restore the value shown and ask again.
            msgpopup.showdialog(lang.dialogs(9), "Value must be from " & min.ToString & " to " & max.ToString & ".", lang.keyrefsmuli(New Integer() {0, 0, 0, 16}), 3, False, False, False, False, False, False, False)
            value = previous
            action = actionresults.quit
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Sets every field of the entry, runs the limited range entry and copies an entered value
    ''' back into value. On quit, value is left as it was.
    ''' </summary>
    Public Function showdialoglimitedrange(ByVal title As String, ByVal caption As String, ByRef value As Double, ByVal dform As Integer, ByVal note As String,
                                           ByVal minst As states, ByVal maxst As states, ByVal min As Double, ByVal max As Double, ByVal flag As Boolean) As DialogResult
        Dim result As DialogResult
        Me.title = title
        Me.caption = caption
        Me.value = value
        Me.dform = dform
        Me.note = note
        Me.minst = minst
        Me.maxst = maxst
        result = showdialoglimitedrange(min, max, True, flag)
        If action = actionresults.entered Then value = Me.value
        Return result
    End Function

End Class
