Public Class classmenu
    ''' <summary>
    ''' Each value is a single bit, so actions are tested with And, as togglesetting and
    ''' incrementsetting do.
    ''' </summary>
    Public Enum menuaction As Integer
        none = 0
        quit = 1
        selected = 2
        left = 4
        right = 8
        dma = 16
        timeout = 32
        forcetimeout = 64
        dateselect = 128
        timeselect = 256
        numinentry = 512
        listselect = 1024
        ' Names the forms test but no key handler sets: the keys set left, right or quit for them.
        hotquit = quit
        keycansel = quit
        levelup = quit
        down = left
        dec = left
        decrease = left
        decrement = left
        minus = left
        autodown = left
        up = right
        inc = right
        increase = right
        increment = right
        plus = right
        autoup = right
    End Enum

    ' Item flag bits (structuremenuitem.flags), as drawn by showmenu: 1 has a value, 2 left/right
    ' change it, 4 greyed (select and left/right ignored).
    Public Const MENUFLAG_BOOLEAN As Integer = 2
    Public Const MENUFLAG_GREYED As Integer = 4
    Public Enum menuflags As Integer
        novalue = 4
        left = 2
        canchange = 2
        editable = 2
        pdl = 2
        [readonly] = 2
        disabled = 4
        greyed = 4
        inactive = 4
    End Enum
    Public Enum menuitemflags As Integer
        hasvalue = 1
        iflShow = 1
        callableswitchable = 2
        iflActionable = 2
        numeric = 2
        onoff = 2
        roleft = 2
        roright = 2
        disabled = 4
        notnavigable = 4
        unavailable = 4
    End Enum
    Public Enum menuitemflag As Integer
        autoinc = 2
        active = 4
    End Enum
    Public Enum flagtype As Integer
        toggleable = 2
    End Enum
    Public Enum flagvalues As Integer
        showmultiple = 2
        submenu = 4
    End Enum
    Public Enum menufl As Integer
        left_right_edit = 2
        noenter = 4
    End Enum


    Public Enum enumquittomeasdisplay As Byte      'Flags whether this menu leads to the main measurement display or not. When exit from a menu happens Form_Main checks this to see if it is to exit to the display
        no
        homepress
        idleexit

    End Enum

    Public action As menuaction
    Public title As String
    Public curpos As Integer
    Public toppos As Integer
    Public count As Integer
    ''' <summary>
    ''' Thirteen slots (0 to 12). presetmenu, the copy methods and number-key selection use at most
    ''' the first ten.
    ''' </summary>
    Public item(12) As structuremenuitem
    Public dma As String
    Public quittomeasurementdisplay As enumquittomeasdisplay = enumquittomeasdisplay.no

    Dim bmmenubuff As Bitmap
    Dim gmenubuff As Graphics

    ''' <summary>
    ''' Reads the current item of the shared menus instance, not of this object.
    ''' </summary>
    Public Function selecteditem() As structuremenuitem
        selecteditem = menus.item(menus.curpos)
    End Function


    '-------------------------------------------------------------------
    '	Sub Name: drawmenu
    '	Purpose: To draw the menu on the screen
    '-------------------------------------------------------------------
    Friend Sub drawmenu(ByVal g As Graphics)
        Dim Index As Byte
        Dim menuitem As Byte
        Dim menuname As String
        Dim menuvalue As String
        Dim numberstring As String
        Dim YPosition As Integer

        Dim menucenter As Integer
        Dim menuspacing As Integer
        Dim sizeno As SizeF
        Dim sizename As SizeF
        Dim sizevalue As SizeF
        Dim sourceXstart As Integer
        Dim displayXstart As Integer
        Dim displayYstart As Integer


        ' The buffer bitmap and its Graphics are created on the first call only and reused
        ' afterwards. Their size is fixed by screenheight, headerheight and footerheight as they
        ' stand at that first call.
        Static drawlines As Boolean = True

        menuspacing = 37
        menucenter = 8
        If drawlines Then
            bmmenubuff = New Bitmap(480, screenheight - headerheight - footerheight - 8)
            gmenubuff = Graphics.FromImage(bmmenubuff)
            drawlines = False
        End If

        Cursor.Hide()

        'Clear the screen, including lines draw previously.
        gmenubuff.Clear(COLOUR_PALETTE_GOOSEGREY)

        ' With fewer than five items everything fits, so drawing starts at item 0 whatever toppos
        ' holds.
        If menus.count < 5 Then
            menuitem = 0
        Else
            menuitem = menus.toppos
        End If

        ' Clamps curpos in case count shrank since the last move. With count 0 this sets -1 and no
        ' row is highlighted.
        If menus.curpos >= menus.count Then
            menus.curpos = menus.count - 1
        End If

        Index = 0

        ' At most five rows are drawn. Rows start 37 pixels apart from y 8, so row 4 starts at y
        ' 156.
        Do While Index < 5 And menuitem < menus.count


            menuname = menus.item(menuitem).name
            menuvalue = menus.item(menuitem).value
            'Y starting position of the next row of the menu.
            YPosition = menucenter + Index * menuspacing

            'If the display number is lower than 10, show a . after the number
            If menuitem < 10 Then
                ' Only the first ten items get a number label. Item 9 shows "0." because key 0
                ' selects it in Menu_KeyPress.
                If menuitem < 9 Then
                    numberstring = (menuitem + 1).ToString & "."
                Else
                    numberstring = "0."
                End If
                sizeno = g.MeasureString(numberstring, stdsmallfont)
                gmenubuff.DrawString(numberstring, stdsmallfont, New SolidBrush(Color.Black), 60, YPosition + 7)
            End If

            sizename = gmenubuff.MeasureString(menuname, stdfontbold)

            'Decide which colour to display the grey dashed lines in.
            Dim greydash As Color
            ' Flag bit 4 draws the item in flint grey instead of black.
            If menus.item(menuitem).flags And 4 Then
                greydash = COLOUR_PALETTE_FLINTGREY
            Else
                greydash = Color.Black
            End If

            'This applies to menus with flag value
            If menus.item(menuitem).flags And 1 Then
                ' Reached only for items with flag bit 1, which have a value drawn beside the
                ' name.
                Dim sizeofvalue As SizeF
                sizeofvalue = gmenubuff.MeasureString(menuvalue, stdfont)

                'Shorten menu text if required.
                If sizeofvalue.Width + sizename.Width > 305 Then

                    ' Name and value together must stay under 305 pixels. The value loses
                    ' characters from its end until five are left, then the name is cut instead.
                    ' The loop counts the width of the "..." appended afterwards.
                    Dim sizeoftrimmedthreedots As SizeF
                    sizeoftrimmedthreedots = gmenubuff.MeasureString("...", stdfont)

                    Do
                        If menuvalue.Length > 5 Then            'keep at least this many letters in the value
                            menuvalue = menuvalue.Substring(0, menuvalue.Length - 1)
                            sizeofvalue = gmenubuff.MeasureString(menuvalue, stdfont)

                        Else                                'if all available letters are gone start trimming off the menu name
                            menuname = menuname.Substring(0, menuname.Length - 1)
                            sizename = gmenubuff.MeasureString(menuname, stdfontbold)

                        End If
                    Loop Until (sizeofvalue.Width + sizeoftrimmedthreedots.Width + sizename.Width) < 305

                    'Shorten the menu
                    menuvalue = menuvalue & "..."

                End If               'End of menu text shortening

                sizevalue = gmenubuff.MeasureString(menuvalue, stdfont)
                ' Values are right-aligned to x 400, while names start at x 85.
                sourceXstart = 400 - sizevalue.Width

                Dim dashpen As Pen = New Pen(greydash)
                dashpen.DashStyle = Drawing2D.DashStyle.Dash
                ' The dashed leader runs from 10 pixels after the name to 10 pixels before the
                ' value, 4 pixels above the bottom of the name's text line.
                gmenubuff.DrawLine(dashpen, 85 + CInt(sizename.Width) + 10, YPosition + CInt(sizename.Height) - 4, sourceXstart - 10, YPosition + CInt(sizename.Height) - 4)

                ' The flags pass through as SelectionOption, where bit 2 adds the arrow pair to
                ' the highlighted value.
                HighLight_Menu_Value(gmenubuff, menuitem = menus.curpos, menuvalue, sourceXstart, YPosition, greydash, globals.backgroundcolour, globals.stdfont, menus.item(menuitem).flags)
            End If


            'Menu text, menu colour, dashed lines and highlights

            HighLight_Menu_Text(gmenubuff, menuitem = menus.curpos, menuname, 85, YPosition, greydash, globals.backgroundcolour, stdfontbold)

            Index = Index + 1

            'Move to the next row.
            menuitem = menuitem + 1

        Loop

        Dim shapePoints() As Point

        ' The top marker shows that items are hidden above the window.
        If menus.toppos > 0 Then
            displayXstart = 20
            displayYstart = 10

            shapePoints = {New Point(displayXstart + 5, displayYstart), New Point(displayXstart, displayYstart + 5), New Point(displayXstart + 10, displayYstart + 5)}

            gmenubuff.FillPolygon(stdbrushblack, shapePoints)
        End If

        ' The bottom marker shows that more than five items remain from toppos onward.
        If (menus.count - menus.toppos) > 5 Then
            displayXstart = 20
            displayYstart = bmmenubuff.Height - 15

            shapePoints = {New Point(displayXstart, displayYstart), New Point(displayXstart + 10, displayYstart), New Point(displayXstart + 5, displayYstart + 5)}

            gmenubuff.FillPolygon(stdbrushblack, shapePoints)
        End If

        ' The buffer is drawn 4 pixels below the header in one call, so each frame reaches the
        ' screen whole.
        g.DrawImage(bmmenubuff, 0, globals.headerheight + 4)

    End Sub

    '-------------------------------------------------------------------
    '	Sub Name: Presetmenu
    '	Purpose: Sets the menu to a Predefined state.
    '-------------------------------------------------------------------
    Public Sub presetmenu(ByVal menuno As Integer, ByRef labtitle As Label, Optional resetpreservepos As Boolean = True)
        ' TYPE 1 - sets the menu values
        Dim x As Integer

        ' In a menusetup row, column 0 is the title index and column 1 the item count. Name
        ' indexes take columns 2 to 11 and flags start at column 12, so ten items fit before the
        ' flag columns.
        globals.menus.title = lang.titles(lang.menusetup(menuno, 0))
        globals.menus.count = lang.menusetup(menuno, 1)

        For x = 0 To globals.menus.count - 1
            globals.menus.item(x).name = lang.names(lang.menusetup(menuno, 2 + x))
            globals.menus.item(x).flags = lang.menusetup(menuno, 12 + x)
        Next x

        ' Passing False keeps toppos and curpos, so the same menu can be rebuilt without moving
        ' the highlight.
        If resetpreservepos Then
            menus.toppos = 0
            menus.curpos = 0
        End If
        ' Any pending action is cleared so the new menu does not act on a key pressed in the
        ' previous one.
        menus.action = menuaction.none

        labtitle.Text = menus.title

    End Sub

    '#######################################################################
    '
    'Purpose: To highlight menu text when selected.
    'Inputs: g = Graphic Object
    'HighLight = Whether to highlight or not
    'Text = The text to be highlighted
    'XStart = The Xstart position to highlight.
    'Ystart = The Ystart position to highlight.
    'FontDetail = The fonttype to be used to draw text.
    '
    '#######################################################################

    Public Sub HighLight_Menu_Text(ByVal g As Graphics, ByVal HighLight As Boolean, ByVal Text As String,
                                   ByVal XStart As Integer, ByVal YStart As Integer,
                                   ByVal Forecolor As Color, ByVal Backcolor As Color, ByVal FontDetails As Font)
        Dim destBackcolor As Pen
        Dim destBackBrush As SolidBrush

        Dim destText As SolidBrush

        Dim graphic As Graphics = g

        destBackcolor = New Pen(Backcolor)
        destBackBrush = New SolidBrush(Backcolor)
        destText = New SolidBrush(Forecolor)

        ' When highlighted, the colours invert: the box is filled in Forecolor and the text is
        ' drawn in white.
        If HighLight Then
            destBackcolor = New Pen(Forecolor)
            destBackBrush = New SolidBrush(Forecolor)
            destText = New SolidBrush(Color.White)
        End If


        With graphic

            If HighLight Then

                Dim siz As SizeF
                'Measures the size of the string
                siz = .MeasureString(Text, FontDetails)

                ' Empty text measures zero high, and 24 keeps the highlight box a visible size.
                If siz.Height = 0 Then
                    siz.Height = 24
                End If

                Dim lenwidth As Integer = siz.Width
                Dim lenheight As Integer = siz.Height + 2

                Dim Originx As Integer, Originy As Integer
                Dim x1L As Integer, x1 As Integer
                Dim x2 As Integer, x2R As Integer
                Dim y1T As Integer, y1 As Integer
                Dim y2 As Integer, y2B As Integer

                ' The box is a rounded rectangle made of four 8-pixel corner circles plus two
                ' overlapping rectangles, padded 5 pixels on each side. For text 100 wide at
                ' XStart 85 it spans x 80 to 190.
                Originx = XStart - 5
                x1L = Originx + 4
                x1 = Originx + lenwidth + 10 - 8
                x2 = x1 + 4
                x2R = Originx + lenwidth + 10

                Originy = YStart
                y1T = Originy + 4
                y1 = Originy + lenheight - 8
                y2 = y1 + 4
                y2B = Originy + lenheight

                .DrawEllipse(destBackcolor, Originx, Originy, 8, 8)       'TL
                .FillEllipse(destBackBrush, Originx, Originy, 8, 8)
                .DrawEllipse(destBackcolor, x1, Originy, 8, 8)       'TR
                .FillEllipse(destBackBrush, x1, Originy, 8, 8)
                .DrawEllipse(destBackcolor, Originx, y1, 8, 8)       'BL
                .FillEllipse(destBackBrush, Originx, y1, 8, 8)
                .DrawEllipse(destBackcolor, x1, y1, 8, 8)       'BR
                .FillEllipse(destBackBrush, x1, y1, 8, 8)

                .DrawLine(destBackcolor, x1L, Originy, x2, Originy)  'TH
                .DrawLine(destBackcolor, x2R, y1T, x2R, y2)  'RU
                .DrawLine(destBackcolor, x1L, y2B, x2, y2B)  'BH
                .DrawLine(destBackcolor, Originx, y1T, Originx, y2)  'LU

                .FillRectangle(destBackBrush, x1L, Originy + 1, lenwidth + 10 - 8, lenheight - 1)
                .FillRectangle(destBackBrush, Originx + 1, y1T, lenwidth + 10 - 1, lenheight - 8)
            End If
            'Draws the string
            .DrawString(Text, FontDetails, destText, XStart, YStart)
        End With
        graphic = Nothing
        destBackcolor = Nothing
        destBackBrush = Nothing
    End Sub

    '#######################################################################
    '
    'Purpose: To highlight menu value when menu item is selected.
    'Inputs: g = Graphic Object
    'HighLight = Whether to highlight or not
    'Text = The text to be highlighted
    'XStart = The Xstart position to highlight.
    'Ystart = The Ystart position to highlight.
    'FontDetail = The fonttype to be used to draw text.
    ' Forecolor = The fore colour to be used as highlight
    'Backcolor = The back colour to be used as highlight
    'SelectionOption - Show the arrows or not
    '
    '#######################################################################

    Friend Sub HighLight_Menu_Value(ByVal g As Graphics, ByVal Highlight As Boolean, ByVal Text As String,
                              ByVal XStart As Integer, ByVal YStart As Integer,
                              ByVal Forecolor As Color, ByVal Backcolor As Color, ByVal FontDetails As Font, ByVal SelectionOption As Integer)
        Dim destBackcolor As Pen
        Dim destBackBrush As SolidBrush

        Dim destText As SolidBrush

        Dim graphic As Graphics = g

        ' Unlike the name highlight, the value is not inverted. The box is outlined in Forecolor
        ' and filled with Backcolor, and the text keeps Forecolor.
        destBackcolor = New Pen(Forecolor)
        destBackBrush = New SolidBrush(Backcolor)
        destText = New SolidBrush(Forecolor)

        With graphic
            Dim siz As SizeF
            'Measures the size of the string
            siz = .MeasureString(Text, FontDetails)

            Dim lenwidth As Integer = siz.Width
            Dim lenheight As Integer = siz.Height + 2

            Dim Originx As Integer, Originy As Integer
            Dim x1L As Integer, x1 As Integer
            Dim x2 As Integer, x2R As Integer
            Dim y1T As Integer, y1 As Integer
            Dim y2 As Integer, y2B As Integer


            Originx = XStart - 5

            If Highlight Then

                x1L = Originx + 4
                ' This box is 15 pixels wider than the name's, leaving room for the arrows to the
                ' right of the divider at Originx + lenwidth + 10.
                x1 = Originx + lenwidth + 25 - 8
                x2 = x1 + 4
                x2R = Originx + lenwidth + 25

                Originy = YStart
                y1T = Originy + 4
                y1 = Originy + lenheight - 8
                y2 = y1 + 4
                y2B = Originy + lenheight

                .DrawEllipse(destBackcolor, Originx, Originy, 8, 8)       'TL
                .DrawEllipse(destBackcolor, x1, Originy, 8, 8)       'TR
                .DrawEllipse(destBackcolor, Originx, y1, 8, 8)       'BL
                .DrawEllipse(destBackcolor, x1, y1, 8, 8)       'BR

                .DrawLine(destBackcolor, x1L, Originy, x2, Originy)  'TH
                .DrawLine(destBackcolor, x2R, y1T, x2R, y2)  'RU
                .DrawLine(destBackcolor, x1L, y2B, x2, y2B)  'BH
                .DrawLine(destBackcolor, Originx, y1T, Originx, y2)  'LU

                .FillRectangle(destBackBrush, x1L, Originy + 1, lenwidth + 25 - 8, lenheight - 1)
                .FillRectangle(destBackBrush, Originx + 1, y1T, lenwidth + 25 - 1, lenheight - 8)

                Dim startarrow As Integer
                Dim arrowyPosition As Integer
                Dim uppoint As Point
                Dim leftpoint As Point
                Dim downpoint As Point
                Dim shapePoints() As Point

                startarrow = Originx + lenwidth + 10

                'Shows the Up and Down arrows
                .DrawLine(destBackcolor, startarrow, Originy, startarrow, y2B)  'BL

                If SelectionOption And 2 Then
                    ' The two triangles are centred on the upper and lower quarters of the box,
                    ' each 8 pixels tall and 6 wide. With lenheight 26 they centre at YStart + 7
                    ' and YStart + 19.
                    arrowyPosition = YStart + lenheight \ 4 + 1

                    startarrow = startarrow + 2 + 3

                    uppoint = New Point(startarrow, arrowyPosition - 4)
                    leftpoint = New Point(startarrow + 6, arrowyPosition)
                    downpoint = New Point(startarrow, arrowyPosition + 4)
                    shapePoints = {uppoint, leftpoint, downpoint}

                    'The up arrow
                    .FillPolygon(New SolidBrush(Forecolor), shapePoints)

                    arrowyPosition = YStart + lenheight - lenheight \ 4 - 1

                    'The down arrow
                    uppoint = New Point(startarrow + 6, arrowyPosition - 4)
                    leftpoint = New Point(startarrow, arrowyPosition)
                    downpoint = New Point(startarrow + 6, arrowyPosition + 4)
                    shapePoints = {uppoint, leftpoint, downpoint}

                    .FillPolygon(New SolidBrush(Forecolor), shapePoints)
                End If


            End If

            'Draws the string
            .DrawString(Text, FontDetails, destText, Originx + 5, YStart)
        End With
        graphic = Nothing
        destBackcolor = Nothing
        destBackBrush = Nothing
    End Sub
    Public Sub Menu_KeyPress(sender As Object, e As KeyPressEventArgs)
        Static dmabuffer As String = ""
        Static dmapoint As Byte = 0

        If (menus.dma <> "") Then
            dmabuffer = dmabuffer & e.KeyChar
            If (dmabuffer.Length > 4) Then dmabuffer = dmabuffer.Substring(1, dmabuffer.Length - 1)
            ' dmapoint counts how many characters of the hidden sequence have matched so far, and
            ' it keeps its value between key presses. A matching key is marked handled, so it does
            ' not also act as a number-key selection below. Any mismatch restarts matching from
            ' the first character.
            If e.KeyChar = menus.dma.Substring(dmapoint, 1) Then
                e.Handled = True
                menus.action = menuaction.none
                dmapoint += 1
                If (dmapoint = menus.dma.Length) Then
                    dmapoint = 0
                    ' The dma action is raised only when the last character matches. The counter
                    ' restarts so the sequence can be entered again.
                    menus.action = menuaction.dma
                End If
            Else
                dmapoint = 0
            End If
        End If

        If (e.KeyChar >= "0") And (e.KeyChar <= "9") And (Not (e.Handled)) Then
            Dim pos As Byte
            ' Keys 1 to 9 select items 0 to 8, and key 0 selects item 9, matching the "1." to "0."
            ' labels drawn by drawmenu. A digit beyond count leaves curpos unchanged and sets no
            ' action.
            pos = Asc(e.KeyChar) - 48    'just ascii values
            If (pos = 0) Then pos = 10      '0 means 10
            pos = pos - 1
            If ((pos) < menus.count) Then
                menus.curpos = pos
                ' Scrolls the five-row window just enough to show the chosen item, keeping toppos
                ' <= curpos <= toppos + 4. Pressing 7 with toppos 0 gives toppos 2.
                If (menus.curpos < menus.toppos) Then
                    menus.toppos = menus.curpos
                ElseIf (menus.curpos > menus.toppos + 4) Then
                    menus.toppos = menus.curpos - 4
                End If
                menus.action = menuaction.selected
            Else
                menus.action = menuaction.none
            End If

        End If


    End Sub
    Public Sub Menu_Up()
        If (menus.curpos > 0) Then
            menus.curpos = menus.curpos - 1
        Else
            ' Moving up from the first item wraps to the last one and shows the last five items.
            menus.curpos = menus.count - 1
            If (menus.count > 5) Then
                menus.toppos = menus.count - 5
            Else
                menus.toppos = 0
            End If
            If (menus.toppos < 0) Then menus.toppos = 0
        End If
        ' Otherwise the window scrolls by one row only when the highlight leaves its top.
        If (menus.curpos < menus.toppos) Then
            menus.toppos = menus.toppos - 1
        End If
    End Sub
    Public Sub Menu_Down()
        If (menus.curpos < menus.count - 1) Then
            menus.curpos = menus.curpos + 1
        Else
            ' Moving down from the last item wraps to the first one and resets the window.
            menus.curpos = 0
            menus.toppos = 0
        End If
        ' curpos leaves the window by at most one row per call, so scrolling one row is enough.
        If (menus.curpos > menus.toppos + 4) Then
            menus.toppos = menus.toppos + 1
        End If

    End Sub

    Public Sub backupto(ByRef targetclass As classmenu)
        Dim index As Byte

        targetclass.title = title
        targetclass.curpos = curpos
        targetclass.toppos = toppos
        targetclass.action = action
        targetclass.count = count
        ' Only items 0 to 9 are copied, matching the ten items a menu can hold.
        ' quittomeasurementdisplay is not copied.
        For index = 0 To 9
            targetclass.item(index) = item(index)
        Next index
        targetclass.dma = dma
    End Sub
    Public Sub restorefrom(ByRef sourceclass As classmenu)
        Dim index As Byte

        title = sourceclass.title
        curpos = sourceclass.curpos
        toppos = sourceclass.toppos
        ' The action is reset rather than copied, so restoring a menu does not repeat the action
        ' that left it.
        action = menuaction.none
        count = sourceclass.count
        For index = 0 To 9
            item(index) = sourceclass.item(index)
        Next index
        dma = sourceclass.dma
    End Sub

    Public Sub clear(Optional resetpreservepos As Boolean = True)
        Dim index As structuremenuitem

        ' Passing False keeps the scroll position and highlight.
        If resetpreservepos Then
            menus.toppos = 0
            menus.curpos = 0
        End If
        ' An empty dma turns off the hidden key sequence in Menu_KeyPress.
        menus.dma = ""
        menus.count = 0
        For Each index In menus.item
            index.name = ""
            index.flags = 0
        Next
        menus.action = menuaction.none

    End Sub

    '-------------------------------------------------------------------
    '	Sub Name: setting
    '	Purpose: to toggle menu setting.
    '	Parameters: variable - variable to toggle
    '		   min, max: toggle range
    '		   action: increase/decrease/option selected
    '-------------------------------------------------------------------
    Public Sub togglesetting(ByRef variable As VariantType, ByVal min As VariantType, ByVal max As VariantType, ByVal action As Integer)
        Dim newvariable As Integer

        newvariable = variable

        ' Only the left bit decreases. Any other action, including none, increases. This is the
        ' reverse of incrementsetting, where only the right bit increases.
        If (action And menuaction.left) Then    'decrease variable
            newvariable = newvariable - 1
        Else                                    '(action & MENU_ACTION_RIGHT) - increment variable
            newvariable = newvariable + 1
        End If
        ' Wraps rather than clamps. With min 0 and max 2, stepping right from 2 gives 0 and
        ' stepping left from 0 gives 2.
        If (newvariable > max) Then
            newvariable = min
        ElseIf (newvariable < min) Then
            newvariable = max
        End If
        variable = newvariable
    End Sub

    '-------------------------------------------------------------------
    '	Sub Name: increment setting
    '	Purpose: to increment/decrement menu setting.
    '	Parameters: variable - variable to increment/decrement
    '		   min, max: range
    '		   change: amount to increment/decrement
    '		   action - increment/decrement
    '-------------------------------------------------------------------
    Public Sub incrementsetting(ByRef variable As VariantType, ByVal min As VariantType, ByVal max As VariantType, ByVal change As VariantType, ByVal action As Integer)
        Dim newvariable As Integer

        newvariable = variable

        ' Values off the step grid snap to it first. With change 5, 12 goes to 15 on right and to
        ' 10 on left, while 15 goes to 20 or 10. Change must not be zero, since Mod by zero
        ' throws.
        If (newvariable Mod change = 0) Then
            ' New increment/decrement
            If (action And menuaction.right) Then  'increase
                newvariable = newvariable + change
            Else                    'decrease
                newvariable = newvariable - change
            End If
        Else
            ' Changing to multiple of change
            newvariable = (newvariable \ change) * change
            If (action And menuaction.right) Then   'increase
                newvariable = newvariable + change
            End If
        End If
        ' Range check and set
        If (newvariable > max) Then
            ' Clamps at the ends instead of wrapping, unlike togglesetting.
            newvariable = max
        ElseIf (newvariable < min) Then
            newvariable = min
        End If

        variable = newvariable
    End Sub
    '-------------------------------------------------------------------
    '	Sub Name: setupIdleExit
    '	Purpose: Sets the idle timer up given the current settings
    '	Parameters: timerobject = timer object to set up, optionally specialcfrtimeout = the number of ms of idletimeout if this is a cfr user (normally omitted)
    '	Pre-conditions: called with the timer to set up and idletimeout in users
    '-------------------------------------------------------------------
    Public Sub setupIdleExit(ByRef timerobject As Timer, Optional specialcfrtimeoutms As Integer = 0)
        ' Setting up the timer also cancels any pending quit, so an old exit request is not acted
        ' on.
        menus.quittomeasurementdisplay = enumquittomeasdisplay.no
        ' CFR-level users always get an idle timer, one minute unless a timeout in ms is given.
        ' Other users get keeploggedin seconds, and 0 turns the timer off.
        If (users.protectionlevel = classusers.protectionlevels.cfr) Then
            If specialcfrtimeoutms = 0 Then
                timerobject.Interval = 1000 * 60    '1 minute in milliseconds
            Else
                timerobject.Interval = specialcfrtimeoutms
            End If
            timerobject.Enabled = True
        Else
            If (users.keeploggedin > 0) Then
                timerobject.Interval = users.keeploggedin * 1000   'idleexittimeout in seconds (milliseconds in timer object)
                timerobject.Enabled = True
            Else
                ' A disabled timer is not set up, which kickIdleExit checks for.
                timerobject.Enabled = False
            End If
        End If

    End Sub

    '-------------------------------------------------------------------
    '	Sub Name: kickIdleExit
    '	Purpose: This interrupts the idleexit timer (if enabled) and starts it again
    '	Parameters: timerobject = timer object to kick
    '	Pre-conditions: called when the user does anything, type in a char, presses a function key
    '-------------------------------------------------------------------
    Public Sub kickIdleExit(ByRef timerobject As Timer)
        ' don't do that if we are already on our way to measure
        If (menus.quittomeasurementdisplay = enumquittomeasdisplay.no) Then
            If (users.keeploggedin > 0) Or (users.protectionlevel = classusers.protectionlevels.cfr) Then
                ' A disabled timer was never set up or was turned off, so it is set
                ' up here before the restart.
                If Not timerobject.Enabled Then Call setupIdleExit(timerobject)
                ' Disabling and re-enabling restarts the countdown from the full interval.
                timerobject.Enabled = False
                timerobject.Enabled = True
            End If
        End If
    End Sub

    '-------------------------------------------------------------------
    '	Sub Name: actionIdleExit
    '	Purpose: Sets the machine up to give the idle exit
    '	Parameters: none
    '	Pre-conditions: Must be called when the user has been idle too long
    '-------------------------------------------------------------------
    Public Sub actionIdleExit()
        'get here in form_main via the idletimer once timer expires to idleexittimeout minutes
        menus.quittomeasurementdisplay = enumquittomeasdisplay.idleexit
    End Sub


End Class
