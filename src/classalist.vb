' Holds a titled list of strings with a highlighted index, shows it through frmOBDAREX_ListDialog,
' and hands the chosen index back to the caller. The fill methods load items from tab-separated
' text, from consecutive lang.values entries or from a string array, and set title, curpos and
' allowhold before showing the dialog modally. drawlist paints up to ten items, in two columns of
' five, into an off-screen bitmap and then copies it onto the given Graphics. Most members read
' and write the fields of alist rather than Me, so that object's items, curpos and topitem are the
' shared state between filling, drawing and reading back the result.
Imports System.Drawing.Drawing2D

Imports System.Collections.ArrayList

Public Class classalist
    ''' <summary>
    ''' Off-screen buffer and its Graphics, created on the first drawlist call and reused after
    ''' that.
    ''' </summary>
    Dim bmlistbuff As Bitmap
    Dim glistbuff As Graphics

    Public title As String
    Public items As New System.Collections.ArrayList
    ''' <summary>
    ''' Zero-based index of the highlighted item; the autolist routines copy it back to the caller
    ''' only when the dialog returns OK.
    ''' </summary>
    Public curpos As Integer

    Public action As actionresult
    ''' <summary>
    ''' Values are distinct bits (1, 2, 4), so they can be combined; these routines only ever reset
    ''' action to none.
    ''' </summary>
    Enum actionresult As Byte
        none = 0
        quit = 1
        selected = 2
        held = 4
    End Enum

    ''' <summary>
    ''' Resets paging and cursor along with the items, so a reused list starts again on its first
    ''' page.
    ''' </summary>
    Public Sub clear(Optional ByVal _title As String = "")
        topitem = 0
        curpos = 0

        items.Clear()
        title = _title
    End Sub

    ''' <summary>
    ''' An empty _title keeps the current title and items. A non-empty _items replaces the items
    ''' whether or not a title is given, for example "A" &amp; Chr(9) &amp; "B" yields two items.
    ''' </summary>
    Function showdialog(Optional ByVal _title As String = "", Optional ByVal _items As String = "") As DialogResult
        alist.action = actionresult.none

        If _title <> "" Then
            'clear everything in there
            clear(_title)
        End If

        If _items <> "" Then
            'items given as a line with tabs between them. convert string to array items, then add each one to items array.

            Dim ar() As String
            Dim s As String

            ar = _items.Split(Chr(9))

            items.Clear()
            For Each s In ar
                items.Add(s)
            Next
        End If

        showdialog = frmOBDAREX_ListDialog.ShowDialog
    End Function

    ''' <summary>
    ''' Index of the first item drawn; drawlist snaps it to a multiple of five.
    ''' </summary>
    Public topitem As Integer
    ''' <summary>
    ''' autolist sets this to 0, and autolistfromarray sets it from its Boolean argument, which is
    ''' nonzero when True.
    ''' </summary>
    Public allowhold As Byte

    Friend Sub drawlist(ByVal g As Graphics)
        Dim colset As Byte = 0
        Dim d, u As Integer
        Dim cnt As Integer = 0

        Dim text As String

        Static firsttime As Boolean = True
        If firsttime Then
            ' Buffer size is fixed here on the first call, so later changes to screenheight,
            ' headerheight or footerheight do not resize it.
            bmlistbuff = New Bitmap(480, screenheight - headerheight - footerheight - 8)
            glistbuff = Graphics.FromImage(bmlistbuff)
            firsttime = False
        End If

        Cursor.Hide()

        'clear area
        glistbuff.FillRectangle(stdinvbrush, 0, 0, 480, bmlistbuff.Height)

        'if there are items then process
        If alist.items.Count > 0 Then
            'get top of this page
            d = alist.topitem \ 5 * 5 'start of page
            ' d is the start of the five-item page holding topitem and u is the last visible
            ' index. For example topitem 7 gives d=5 and u=14; a curpos of 17 then moves topitem
            ' to 15-5=10, which puts the cursor in the second column.
            u = d + 9 'to end of page
            If alist.curpos < d Or alist.curpos > u Then
                'if item not on current screen
                alist.topitem = (alist.curpos \ 5 * 5) - 5
                If alist.topitem < 0 Then alist.topitem = 0
            End If

            'draw the list
            Dim i As Integer
            Dim descriptionline As String
            Dim descriptionsize As SizeF
            Dim numbersize As SizeF
            Dim colour As System.Drawing.Color
            Dim font As Font
            Dim x, y, xp, yp, j As Integer

            'calculate last page
            Dim lastpage As Integer = alist.items.Count \ 5
            ' lastpage is the number of five-item pages, rounded up and at least 2; 23 items give
            ' 4+1=5.
            If alist.items.Count Mod 5 Then
                lastpage += 1
            End If
            If lastpage < 2 Then lastpage = 2

            'if not last page and all items displayed (less than one page) will cause problem
            'so adjust up to our top of page
            j = (alist.topitem \ 5) + 2
            ' j counts pages through the end of the right-hand column. With 23 items and topitem
            ' 20, j=6 exceeds 5, so topitem becomes 15 and items 15 to 22 fill the screen. Lists
            ' of ten items or fewer always end up with topitem 0.
            If j > lastpage Then
                alist.topitem = (lastpage - 2) * 5
            End If

            'cycle through and draw the items
            For i = alist.topitem To alist.items.Count - 1
                If cnt > 9 Then Exit For
                If cnt > 4 Then colset = 1 Else colset = 0
                ' The first five items go in the left column at x=20 and the next five at x=260,
                ' with rows 38 pixels apart; for example cnt 7 gives colset 1, xp 260 and yp
                ' 8+2*38=84.
                xp = 20 + (colset * 240)
                yp = 8 + ((cnt - (colset * 5)) * 38)

                '1. draw numbers
                If i < 10 Then
                    ' Only absolute indices 0 to 9 get a number: they are labelled 1. to 9., and
                    ' index 9 is labelled 0.
                    If i < 9 Then
                        text = (i + 1).ToString & "."
                    Else
                        text = "0."
                    End If
                    numbersize = glistbuff.MeasureString(text, stdsmallfont)
                    glistbuff.DrawString(text, stdsmallfont, stdbrushblack, xp, yp + 7)
                End If

                '2. draw descriptive text
                descriptionline = CStr(alist.items(i))

                'shorten with "..."
                descriptionsize = glistbuff.MeasureString(descriptionline, stdfont)
                ' Drops one character at a time until the text plus "..." is narrower than 180.
                ' This runs before the control prefix is removed, so those characters count toward
                ' the width.
                If descriptionsize.Width > 180 Then
                    Dim dotssize = glistbuff.MeasureString("...", stdfont)
                    Do
                        descriptionline = descriptionline.Substring(0, descriptionline.Length - 1)
                        descriptionsize = glistbuff.MeasureString(descriptionline, stdfont)
                    Loop Until descriptionsize.Width + dotssize.Width < 180
                    descriptionline += "..."
                End If

                colour = Color.Black
                font = stdfont

                ' A leading Chr(1) marks formatting. The text before Chr(2) holds flags, "i" for
                ' italic and "d" for flint grey, and the text after it is what is shown. Chr(1) &
                ' "d" & Chr(2) & "Off" draws "Off" in grey; with no Chr(2), only the Chr(1) is
                ' removed.
                If descriptionline <> "" AndAlso descriptionline.Substring(0, 1) = Chr(1) Then
                    'control character
                    If descriptionline.Contains(Chr(2)) Then
                        Dim s() As String = descriptionline.Split(Chr(2))

                        If s(0).Contains("i") Then font = stdfontitalic
                        If s(0).Contains("d") Then colour = COLOUR_PALETTE_FLINTGREY

                        If s.Count > 1 Then descriptionline = s(1) Else descriptionline = ""
                    Else
                        descriptionline = descriptionline.Substring(1)
                    End If
                End If
                ' The item is drawn highlighted when its index equals curpos.
                menus.HighLight_Menu_Text(glistbuff, i = alist.curpos, descriptionline, xp + 30, yp, colour, COLOUR_PALETTE_GOOSEGREY, font)

                cnt += 1
            Next

            'draw up and down arrows if necessary
            If alist.items.Count > 10 Then
                ' The up arrow at the lower left appears only when there are more than ten items
                ' and the view is not at the top.
                If alist.topitem > 0 Then
                    x = 10
                    y = bmlistbuff.Height - 20
                    glistbuff.FillPolygon(stdbrushblack, New Point() {New Point(x, y + 5), New System.Drawing.Point(x + 5, y), New System.Drawing.Point(x + 5, y + 10)})
                End If
            End If
            'draw the down arrow, if necessary
            If (alist.items.Count - 1 - alist.topitem) > 9 Then
                x = screenwidth - 15
                y = bmlistbuff.Height - 20
                glistbuff.FillPolygon(stdbrushblack, New Point() {New Point(x, y), New System.Drawing.Point(x + 5, y + 5), New System.Drawing.Point(x, y + 10)})
            End If
        End If

        ' The buffer is placed 4 pixels below the header.
        g.DrawImage(bmlistbuff, 0, headerheight + 4)
    End Sub


    ''' <summary>
    ''' Loads count consecutive lang.values entries starting at valuepos and opens the dialog on the
    ''' variable's current value. The chosen index is written back through ByRef only on OK, so
    ''' cancelling leaves the variable unchanged. The three overloads differ only in the variable's
    ''' type.
    ''' </summary>
    Friend Sub autolist(ByRef variable As Object, ByVal intitle As String, ByVal valuepos As Integer, ByVal count As Integer)
        alist.action = actionresult.none

        alist.items.Clear()
        For i = 0 To count - 1
            alist.items.Add(lang.values(valuepos + i))
        Next
        alist.title = intitle
        alist.curpos = CInt(variable)
        alist.allowhold = 0

        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos
    End Sub

    Friend Sub autolist(ByRef variable As Integer, ByVal intitle As String, ByVal valuepos As Integer, ByVal count As Integer)
        alist.action = actionresult.none

        alist.items.Clear()
        For i = 0 To count - 1
            alist.items.Add(lang.values(valuepos + i))
        Next
        alist.title = intitle
        alist.curpos = variable
        alist.allowhold = 0

        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos
    End Sub

    Friend Sub autolist(ByRef variable As Byte, ByVal intitle As String, ByVal valuepos As Integer, ByVal count As Integer)
        alist.action = actionresult.none

        alist.items.Clear()
        For i = 0 To count - 1
            alist.items.Add(lang.values(valuepos + i))
        Next
        alist.title = intitle
        alist.curpos = variable
        alist.allowhold = 0

        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos
    End Sub
    ''' <summary>
    ''' Same flow as autolist, but the items come from values, and allowhold is passed through
    ''' instead of being forced to 0.
    ''' </summary>
    Friend Sub autolistfromarray(ByRef variable As Object, ByVal intitle As String, ByVal values() As String, Optional ByVal allowhold As Boolean = False, Optional ByVal allowrfid As Boolean = False)
        alist.action = actionresult.none

        alist.items.Clear()
        For i = 0 To values.Length - 1
            alist.items.Add(values(i))
        Next
        alist.title = intitle
        alist.curpos = CInt(variable)
        alist.allowhold = allowhold

        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos
    End Sub

    Friend Sub autolistfromarray(ByRef variable As Integer, ByVal intitle As String, ByVal values() As String, Optional ByVal allowhold As Boolean = False)
        alist.action = actionresult.none

        alist.items.Clear()
        For i = 0 To values.Length - 1
            alist.items.Add(values(i))
        Next
        alist.title = intitle
        alist.curpos = variable
        alist.allowhold = allowhold

        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos
    End Sub

    Friend Sub autolistfromarray(ByRef variable As Byte, ByVal intitle As String, ByVal values() As String, Optional ByVal allowhold As Boolean = False)
        alist.action = actionresult.none

        alist.items.Clear()
        For i = 0 To values.Length - 1
            alist.items.Add(values(i))
        Next
        alist.title = intitle
        alist.curpos = variable
        alist.allowhold = allowhold

        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos
    End Sub


End Class
