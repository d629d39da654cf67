' Lets the user view and edit the protection settings held on the shared users object through a
' soft-key menu. These cover how users are selected, PIN length, keep-logged-in and
' remember-last-user times, password age and recycling limits, lockout, fast change and network
' authentication server details. Load snapshots the settings into originaluser, then setuptext
' builds the rows for the current selection type and menuupdate fills in their values. Every key,
' soft button and idle-timer event funnels into menuactions, which edits one setting and enforces
' the limits that depend on it. On quit it runs the network test, the user-reset confirmation and
' the change logging against the snapshot; if the form stays open it restores the saved menu state
' and rebuilds the rows, since the selection type decides which rows exist.
Imports ADP400.colourandconnect

Public Class MenuSetupUsersSettingsCustom

#Region "Variables"

    Dim presetmenuindex As Integer = 29

    ''' <summary>
    ''' Off-screen image for the title header; timerUpdateHeader_Tick redraws into it and reassigns
    ''' it to picboxHeaderInfo on every tick.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Key statistics for this form, keyed by the form's ToString text and written out in
    ''' menu_Closed.
    ''' </summary>
    Dim stats As New stats.classStatsForm(Me.ToString)

    'Persistant graphic object for this form and all controls on it.
    Dim g As Graphics = Me.CreateGraphics()

#End Region

#Region "Sub-Classes"
    ''' <summary>
    ''' Idle timer armed through menus.setupIdleExit and restarted by kickIdleExit on input; its
    ''' tick goes through menuactions like a key press.
    ''' </summary>
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer()

    ''' <summary>
    ''' Display text for each selection type, indexed directly by users.selectiontype, so only
    ''' values 0 to 4 can be shown; filled from lang.values in Load.
    ''' </summary>
    Dim userselectionoptions() As String = {"", "", "", "", ""}

#End Region ' Subclasses

    ''' <summary>
    ''' Snapshot of the protection settings taken at load; menuactions compares against it to decide
    ''' whether users must be reset and which changes to log.
    ''' </summary>
    Dim originaluser As New classusers

#Region "Form Handlers"

    Public Sub New()
        MyBase.New()

        '/ This call is required by the Windows Form Designer.
        InitializeComponent()

        '/ Add any initialization after the InitializeComponent() call.

    End Sub

    'Form Loads
    Private Sub MenuSetupUsersSettingsCustom_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g = Me.CreateGraphics()   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        BackColor = backgroundcolour

        ' The five strings must stay in this order, because position n is the text shown for
        ' selection type n by menuupdate and the selection list.
        stringarrayload(userselectionoptions, lang.values(77), lang.values(78), lang.values(184), lang.values(185), lang.values(186))

        'Create copy of settings to find differences later.
        users.copyprotectionsettings(originaluser)

        setuptext(True)

        'Create image header for quick service
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        ' Header redraw timer; menuactions stops it while a setting is edited and restarts it only
        ' when the form stays open.
        timerUpdateHeader.Enabled = True

        ' Progress panel used only while the network test runs during a quit.
        picTesting.Visible = False

        menus.setupIdleExit(timerIdleExit, 0)

    End Sub
#End Region

#Region "Setup Text"
    ''' <summary>
    ''' Rebuilds the rows for the current selection type: network authorisation gets six rows
    ''' (selected user, keep logged in, remember last user, domain, server IP, shared password),
    ''' every other type gets nine PIN and password rows. Row text is also the key menuactions
    ''' matches on, so row names must stay unique. Ends with menuupdate to fill in values and flags.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)

        'Framework menus.Array_App_Menu (common to all profiles)
        If init Then menus.clear(True)

        menus.item(0).setup(lang.names(151), 3, "") 'MENU_SETUPACC_SELECTEDUSER
        If users.selectiontype = classusers.selectiontypes.networkauthorisation Then
            menus.item(1).setup(lang.names(166), 3, "") 'MENU_SETUPACC_KEEPSLOGGEDIN
            menus.item(2).setup(lang.names(154), 3, "") 'MENU_SETUPACC_REMEMBERLASTUSER
            menus.item(3).setup(lang.names(429), 1, "") 'MENU_SETUPACC_DOMAINNAME with textbox
            menus.item(4).setup(lang.names(430), 1, "") ' with ipinput
            menus.item(5).setup(lang.names(431), 1, "") ' with txtbox
            ' Count marks how many items belong to this layout; items 6 to 8 from the nine-row
            ' layout are not counted here.
            menus.Count = 6
        Else
            menus.item(1).setup(lang.names(152), 3, "") 'MENU_SETUPACC_PINLENGTH
            menus.item(2).setup(lang.names(166), 3, "") 'MENU_SETUPACC_KEEPSLOGGEDIN
            menus.item(3).setup(lang.names(153), 3, "") 'MENU_SETUPACC_PASSWORDAGEMAX
            menus.item(4).setup(lang.names(154), 3, "") 'MENU_SETUPACC_REMEMBERLASTUSER
            menus.item(5).setup(lang.names(155), 3, "") 'MENU_SETUPACC_PINENTRYONLY
            menus.item(6).setup(lang.names(156), 3, "") 'MENU_SETUPACC_PASSWORDRECYCLING
            menus.item(7).setup(lang.names(157), 3, "") 'MENU_SETUPACC_PINBLOCK
            menus.item(8).setup(lang.names(158), 3, "") 'MENU_SETUPACC_FASTCHANGE
            menus.Count = 9
        End If

        labTitle.Font = stdfont

        Me.menuupdate()

    End Sub

    ''' <summary>
    ''' Copies the current settings from users into row values and sets row flags. Flag &amp;H4
    ''' marks a row read-only, because menuactions ignores edits on it, and &amp;H2 lets Left and
    ''' Right change the row. Two rows move between layouts, so their indexes are variables:
    ''' keep-logged-in is row 2 and remember-last-user row 4 in the PIN layout, rows 1 and 2 in the
    ''' network layout.
    ''' </summary>
    Sub menuupdate()


        Dim keepsloggedindex As Integer = 2
        Dim rememeberlastuserdefault As Integer = 4

        ' Flag 1 without &H2 means the selection row changes only through its list, never with
        ' Left and Right.
        menus.item(0).flags = 1 ' allwoedt ochange
        ' Example: selectiontype 1 shows userselectionoptions(1), the text loaded from
        ' lang.values(78).
        menus.item(0).value = userselectionoptions(users.selectiontype)

        If users.selectiontype = classusers.selectiontypes.networkauthorisation Then
            ' Runs before the index is reassigned, so this sets flags 3 on row 2, which in the
            ' network layout is remember last user.
            menus.item(keepsloggedindex).flags = 3

            keepsloggedindex = 1
            rememeberlastuserdefault = 2

            menus.item(3).value = users.netauthserverdomain.ToString
            menus.item(4).value = users.netauthserverip.ToString
            menus.item(5).value = users.netauthsharedpass

        Else

            '       pin length
            menus.item(1).value = users.pinlength.ToString

            'max number of days a password is valid, enter number of days or 0 for no limit
            If users.maxage = 0 Then
                ' Zero means no limit and shows lang.values(0) instead of a number.
                menus.item(3).value = lang.values(0)
            ElseIf users.maxage = 1 Then 'day singular
                ' Example: maxage 1 shows "1" with the singular unit lang.names(197), while maxage
                ' 30 shows "30" with the plural unit lang.names(198).
                menus.item(3).value = "1" & lang.names(197)
            Else ' days plural
                menus.item(3).value = users.maxage.ToString & lang.names(198)
            End If

            'Limit the use of PIN's with changing password
            menus.item(5).value = lang.values(CByte(2 + users.pinresetonly))

            'Number of previous passwords that may not be used again
            If users.prohibitrecycling = 0 Then
                ' Zero shows lang.values(0), as for the other limits; the two on/off rows 5 and 8
                ' instead add 2 to the 0 or 1 setting, showing lang.values(2) or lang.values(3).
                menus.item(6).value = lang.values(0)
            Else
                menus.item(6).value = users.prohibitrecycling.ToString
            End If

            'Fast change allows only one entry when changing password (instead of two: entry and confirmation)
            menus.item(8).value = lang.values(CByte(2 + users.fastchange))

            ' In PIN-only mode rows 4, 5 and 7 get &H4, so they display but cannot be edited;
            ' menuactions also forces their settings to zero.
            If users.selectiontype = classusers.selectiontypes.pinonly Then

                'Password change function is disabled if PIN is enabled
                menus.item(4).flags = menus.item(4).flags Or &H4
                menus.item(5).flags = menus.item(5).flags Or &H4
                menus.item(7).flags = menus.item(7).flags Or &H4

            End If

            If users.userlockout = 0 Then
                menus.item(7).value = lang.values(0)
            Else
                menus.item(7).value = users.userlockout.ToString
            End If

        End If


        ' A nonzero value shows the number followed by the unit text lang.names(205).
        If users.keeploggedin <> 0 Then
            menus.item(keepsloggedindex).value = users.keeploggedin.ToString & lang.names(205)
        Else ' for default user
            ' When the setting is 0 outside network mode and member 2 still holds
            ' users.disablingpin, the row shows a fixed 30 and is made read-only with &H4; the
            ' stored value stays 0.
            If users.selectiontype <> classusers.selectiontypes.networkauthorisation And users.member(2).pin = users.disablingpin Then
                menus.item(keepsloggedindex).value = "30" & lang.names(205)
                menus.item(keepsloggedindex).flags = menus.item(keepsloggedindex).flags Or &H4
            Else
                menus.item(keepsloggedindex).value = lang.values(0)
            End If
        End If

        ' Written to row 4 or row 2, depending on the layout chosen above.
        If users.rememberlastuser <> 0 Then
            menus.item(rememeberlastuserdefault).value = users.rememberlastuser.ToString & lang.names(206)
        Else
            menus.item(rememeberlastuserdefault).value = lang.values(0)
        End If

    End Sub

    ''' <summary>
    ''' Central handler for every menu event: key presses, soft buttons and the idle timer set
    ''' menus.action, then call this. Timers are stopped and the menu state backed up first, and
    ''' when the form stays open the backup is put back and the rows rebuilt at the end. Quitting is
    ''' where changes are checked, confirmed and logged against originaluser.
    ''' </summary>
    Public Sub menuactions()
        'Make back up of menu state, need to temporarily change it 
        Dim undo As New classmenu

        ' returntosetup True keeps the form open after a quit request; cancel True abandons the
        ' quit. Both are decided only in the quit branch.
        Dim returntosetup As Boolean = False
        Dim cancel As Boolean = False


        ' Stopped so they cannot fire while a dialog below is open; restarted at the end only when
        ' the form stays open.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        menus.backupto(undo)

        ' Rows flagged &H4 skip editing, but the PIN-only clamp and the quit handling below still
        ' run.
        If (menus.item(menus.curpos).flags And &H4) = 0 Then
            Dim prevmode As Byte = config.temp.mode

            If (menus.action And classmenu.menuaction.selected) Then

                ' Rows are matched by their displayed text, so each Case must use the same
                ' lang.names index that setuptext used for that row.
                Select Case menus.item(menus.curpos).name
                    Case lang.names(151) 'MENU_SETUPACC_SELECTEDUSER
                        ' Writes the chosen index into users.selectiontype; the lines after it
                        ' adjust dependent settings for the new type.
                        alist.autolistfromarray(users.selectiontype, menus.item(menus.curpos).name, userselectionoptions, False, False)
                        ' Conditions are tried in order: types 0 and 1 cap the PIN at 8, network
                        ' authorisation instead clears the lockout count, and other types of 2 or
                        ' more raise the PIN to at least 8. Example: moving from type 0 with a
                        ' 4-digit PIN to a type of 2 or more other than network authorisation sets
                        ' pinlength to 8.
                        If users.selectiontype <= 1 And users.pinlength > 8 Then
                            users.pinlength = 8
                        ElseIf users.selectiontype = classusers.selectiontypes.networkauthorisation Then
                            users.userlockout = 0
                        ElseIf users.selectiontype >= 2 And users.pinlength < 8 Then
                            users.pinlength = 8
                        End If

                    Case lang.names(152) 'MENU_SETUPACC_PINLENGTH
                        ' PIN length range depends on type: 3 to 8 for types 0 and 1, 8 to 24
                        ' otherwise; Left and Right below use the same bounds.
                        If users.selectiontype <= 1 Then
                            numin.showdialoglimitedrange(menus.item(menus.curpos).name, _
                                                        lang.names(101), _
                                                        users.pinlength, 12, _
                                                        "", _
                                                        classnumin.states.plusminus, _
                                                        classnumin.states.plusminus, _
                                                        3, 8, False)
                        Else
                            numin.showdialoglimitedrange(menus.item(menus.curpos).name, _
                                                        lang.names(101), _
                                                        users.pinlength, 12, _
                                                        "", _
                                                        classnumin.states.plusminus, _
                                                        classnumin.states.plusminus, _
                                                        8, 24, False)
                        End If

                    ' This dialog is configured through properties and writes back only when the
                    ' user entered a value; the range is 10 to 300.
                    Case lang.names(166) 'MENU_SETUPACC_KEEPSLOGGEDIN
                        numin.title = menus.item(menus.curpos).name
                        numin.caption = lang.names(101)
                        numin.dform = 12
                        numin.value = users.keeploggedin
                        numin.showdialoglimitedrange(10, 300, False, True)
                        If numin.action = classnumin.actionresults.entered Then
                            users.keeploggedin = numin.value
                        End If


                    ' Range 0 to 366, where zero is shown by menuupdate as no limit.
                    Case lang.names(153) 'MENU_SETUPACC_PASSWORDAGEMAX
                        numin.showdialoglimitedrange(menus.item(menus.curpos).name, _
                                                    lang.names(101), _
                                                    users.maxage, 12, _
                                                    lang.dialogs(665), _
                                                    classnumin.states.plusminus, _
                                                    classnumin.states.plusminus, _
                                                    0, 366, False)

                    ' Range 0 to 720; zero shows lang.values(0).
                    Case lang.names(154) 'MENU_SETUPACC_REMEMBERLASTUSER
                        numin.showdialoglimitedrange(menus.item(menus.curpos).name, _
                                                    lang.names(101), _
                                                    users.rememberlastuser, 12, _
                                                    lang.dialogs(665), _
                                                    classnumin.states.plusminus, _
                                                    classnumin.states.plusminus, _
                                                    0, 720, False)

                    Case lang.names(155) 'MENU_SETUPACC_PINENTRYONLY
                        ' Two-entry list giving 0 or 1, the same range the toggle below allows.
                        alist.autolist(users.pinresetonly, menus.item(menus.curpos).name, 2, 2)

                    Case lang.names(156) 'MENU_SETUPACC_PASSWORDRECYCLING
                        ' Range 0 to 15 remembered passwords; zero shows lang.values(0).
                        numin.showdialoglimitedrange(menus.item(menus.curpos).name, _
         lang.names(101), _
         users.prohibitrecycling, 12, _
         lang.dialogs(665), _
         classnumin.states.plusminus, _
         classnumin.states.plusminus, _
         0, 15, False)

                    Case lang.names(157) 'MENU_SETUPACC_PINBLOCK
                        ' Range 0 to 10; zero shows lang.values(0).
                        numin.showdialoglimitedrange(menus.item(menus.curpos).name, _
                                                    lang.names(101), _
                                                    users.userlockout, 12, _
                                                    lang.dialogs(665), _
                                                    classnumin.states.plusminus, _
                                                    classnumin.states.plusminus, _
                                                    0, 10, False)


                    Case lang.names(158) 'MENU_SETUPACC_FASTCHANGE
                        alist.autolist(users.fastchange, menus.item(menus.curpos).name, 2, 2)

                    Case lang.names(429) 'SOFT_SETUPACC_NETWORKNAME
                        ' The network rows take their title from menus.selecteditem rather than
                        ' the item at curpos.
                        alphain.title = menus.selecteditem.name
                        alphain.caption = lang.names(101)
                        ' Domain entry allows up to 20 characters, and mixed case is allowed.
                        alphain.maxtextlen = 20
                        alphain.allowcase = True
                        alphain.text = users.netauthserverdomain
                        alphain.showdialog()
                        If alphain.action = classalphain.alphainaction.enter Then users.netauthserverdomain = alphain.text
                        ' Reset after the dialog, so mixed-case entry does not carry over to the
                        ' next use of alphain.
                        alphain.allowcase = False

                    Case lang.names(430) 'SOFT_SETUPACC_NETWORKIP
                        ipaddressin.title = menus.selecteditem.name
                        ipaddressin.caption = lang.names(101)
                        ipaddressin.address = users.netauthserverip
                        ipaddressin.showdialog()
                        ' The address is written back only when the dialog ends with enter.
                        If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then users.netauthserverip = ipaddressin.address

                    Case lang.names(431) 'SOFT_SETUPACC_NETWORKPASS
                        alphain.title = menus.selecteditem.name
                        alphain.caption = lang.names(101)
                        alphain.text = users.netauthsharedpass
                        ' Same 20-character, mixed-case entry as the domain row; the text is
                        ' written back only on enter.
                        alphain.maxtextlen = 20
                        alphain.allowcase = True
                        alphain.showdialog()
                        If alphain.action = classalphain.alphainaction.enter Then users.netauthsharedpass = alphain.text
                        alphain.allowcase = False


                End Select
                ' Cleared so the quit check below and the next event do not see the selection
                ' again.
                menus.action = classmenu.menuaction.none

            ElseIf menus.action And classmenu.menuaction.increment Or menus.action And classmenu.menuaction.decrement Then

                Select Case menus.item(menus.curpos).name
                    Case lang.names(152) 'MENU_SETUPACC_PINLENGTH
                        If users.selectiontype <= 1 Then
                            ' incrementsetting steps by 1 inside the same ranges the dialog uses.
                            menus.incrementsetting(users.pinlength, 3, 8, 1, menus.action)
                        Else
                            menus.incrementsetting(users.pinlength, 8, 24, 1, menus.action)
                        End If

                    Case lang.names(166) 'MENU_SETUPACC_KEEPSLOGGEDIN
                        ' Left at 0 stays 0 and Left at 10 gives 0, so the setting turns off
                        ' instead of stopping at the 10 minimum; anything else moves in steps of
                        ' 10 between 10 and 300.
                        If users.keeploggedin = 0 And menus.action = classmenu.menuaction.left Then
                            users.keeploggedin = 0
                        ElseIf users.keeploggedin = 10 And menus.action = classmenu.menuaction.left Then
                            users.keeploggedin = 0
                        Else
                            menus.incrementsetting(users.keeploggedin, 10, 300, 10, menus.action) 'in 10s increments
                        End If

                    Case lang.names(153) 'MENU_SETUPACC_PASSWORDAGEMAX
                        ' togglesetting takes only the bounds, with no step argument.
                        menus.togglesetting(users.maxage, 0, 366, menus.action)

                    Case lang.names(154) 'MENU_SETUPACC_REMEMBERLASTUSER
                        menus.togglesetting(users.rememberlastuser, 0, 720, menus.action)

                    Case lang.names(155) 'MENU_SETUPACC_PINENTRYONLY
                        menus.togglesetting(users.pinresetonly, 0, 1, menus.action) '2 options


                    Case lang.names(156) 'MENU_SETUPACC_PASSWORDRECYCLING
                        menus.togglesetting(users.prohibitrecycling, 0, 15, menus.action)

                    Case lang.names(157) 'MENU_SETUPACC_PINBLOCK
                        menus.togglesetting(users.userlockout, 0, 10, menus.action)

                    Case lang.names(158) 'MENU_SETUPACC_FASTCHANGE
                        menus.togglesetting(users.fastchange, 0, 1, menus.action) '2 options

                End Select

                menus.action = classmenu.menuaction.none

            End If


        End If

        ' Applied after every action, read-only rows included, so PIN-only mode stores zero for
        ' these three settings whatever was loaded.
        If users.selectiontype = classusers.selectiontypes.pinonly Then
            'Password change disabled if PIN is enabled
            users.rememberlastuser = 0
            users.pinresetonly = 0
            users.userlockout = 0
        End If

        ' quittomeasurementdisplay is an enumeration; any nonzero value counts as a quit here.
        If menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay Then

            'Need to drop out of form 
            returntosetup = True

            ' In network mode the server is tested before the settings are accepted.
            If users.selectiontype = classusers.selectiontypes.networkauthorisation Then

                ' The progress panel stays visible while authenticate and waittoauthenticate block
                ' this handler.
                picTesting.Visible = True
                drawprogress(picTesting, PictureBoxWait, lang.names(120), lang.dialogs(624).TrimEnd("."c), "")
                'This doesn't use cache credential and changes have already been uploaded
                userauthenticator.authenticate("username", "password")
                userauthenticator.waittoauthenticate()
                picTesting.Visible = False

                'If testing network checked out, allow setting change
                If userauthenticator.result = classUserAuthenticator.enumUserAuthenticateResult.testedandpassed Or userauthenticator.result = classUserAuthenticator.enumUserAuthenticateResult.testedandfailed Then

                    ' Either tested result means the server answered. The user must confirm with
                    ' soft key 4; anything else cancels the quit and, unless heading to the
                    ' measurement display, keeps the form open.
                    If Not (msgpopup.showdialog(menus.title, _
                    lang.dialogsnext(627, 1) _
                   , _
                    lang.keyrefsmuli(1, 0, 0, 16), 5, False, False, False, False, False, False, False)) = actions.soft4 Then

                        cancel = True
                        menus.action = classmenu.menuaction.none

                        If menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then

                            returntosetup = False

                        End If

                    End If

                Else
                    'Show that network couldn't be tested.

                    If userauthenticator.result = classUserAuthenticator.enumUserAuthenticateResult.servernotoperational Then

                        ' Server not reachable: message only and the quit is cancelled.
                        ' returntosetup stays True, so the block further down runs the reversed
                        ' copyprotectionsettings call and the form stays open.
                        msgpopup.showdialog(menus.title, _
                                            lang.dialogsnext(625, 1) & " " & lang.dialogsnext(676, 1), _
                                            lang.keyrefsmuli(1, 0, 0, 16), 9, False, False, False, False, False, False, False)
                        ' cancel on the pin to network change
                        cancel = True
                        menus.action = classmenu.menuaction.none

                    Else

                        ' Any other result also cancels the quit, with returntosetup still True.
                        msgpopup.showdialog(menus.title, _
                                    lang.dialogsnext(678, 2) _
                                   , _
                                    lang.keyrefsmuli(1, 0, 0, 16), 9, False, False, False, False, False, False, False)
                        cancel = True
                        menus.action = classmenu.menuaction.none

                    End If

                End If


            End If


            If Not cancel Then

                Dim pin As String = ""

                ' Changing PIN length or selection type requires a confirmed user reset. Example:
                ' pinlength 4 changed to 6 takes this branch; changing only maxage goes to the
                ' else branch and closes the form.
                If (users.pinlength <> originaluser.pinlength) Or (users.selectiontype <> originaluser.selectiontype) Then

                    Dim result As actions = msgpopup.showdialog(menus.title, _
                            lang.dialogsnext(595, 4) _
                           , _
                            lang.keyrefsmuli(1, 0, 0, 16), 10, True, False, False, False, False, False, False)

                    ' Anything but soft key 4 leaves cancel False and returntosetup True, so the
                    ' end block keeps the form open.
                    If result = actions.soft4 Then

                        Dim defaultmember As New classusers.classmember
                        Dim defaultMemberHasName As Boolean = False

                        ' A default member is needed when switching into network authorisation or
                        ' when the domain changed; VB's And and Or evaluate every comparison here.
                        If (users.selectiontype = classusers.selectiontypes.networkauthorisation And originaluser.selectiontype <> classusers.selectiontypes.networkauthorisation) _
                        Or (users.netauthserverdomain <> originaluser.netauthserverdomain) Then
                            If msgpopup.showdialog(menus.title, lang.dialogsnext(668, 2), lang.keyrefsmuli(1, 0, 0, 16), 2, False, False, False, False, False, False, False) = actions.soft4 Then
                                ' Creates the candidate default member with user type 2's name; a
                                ' False return cancels the quit.
                                If users.createnewuser(defaultmember, False, False, users.usertype(2).name) Then

                                    ' Neither the new name nor the new actual name may match
                                    ' members 2, 3 or 4; any single match cancels.
                                    If defaultmember.name = users.member(2).name Or _
                             defaultmember.actualname = users.member(2).actualname Or _
                             defaultmember.name = users.member(3).name Or _
                             defaultmember.actualname = users.member(3).actualname Or _
                             defaultmember.name = users.member(4).name Or _
                             defaultmember.actualname = users.member(4).actualname Then

                                        msgpopup.showdialog(menus.title, _
                                            lang.dialogsnext(671, 1) _
                                           , _
                                            lang.keyrefsmuli(1, 0, 0, 16), 9, False, False, False, False, False, False, False)

                                        cancel = True
                                    End If

                                    If Not cancel Then
                                        ' The PIN typed here stays in pin for the network check
                                        ' and later for UpdateCachedPassword. Leaving without
                                        ' ENTER changes neither flag, and returntosetup is still
                                        ' True at this point, so the reset below is skipped.
                                        Dim passwordentryresult As classusers.enumpasswordentryresult = passwordEntry(pin, defaultmember.name, lang.dialogs(1), users.pinlength, globalheadercolour, False, True)
                                        If passwordentryresult = classusers.enumpasswordentryresult.ENTER Then

                                            'dont do the high security previous pin check because we already have enter the pin to reach this state
                                            defaultmember.pin = "-"

                                            ' Authenticates the new member against the network
                                            ' with the PIN just typed; waittoauthenticate blocks
                                            ' until a result is set.
                                            userauthenticator.authenticate(defaultmember.name, pin)
                                            userauthenticator.waittoauthenticate()
                                            If userauthenticator.result = classUserAuthenticator.enumUserAuthenticateResult.testedandpassed Then

                                                Dim msgresult As actions = msgpopup.showdialog(menus.title, _
                         lang.dialogsnext(674, 1), _
                         lang.keyrefsmuli(1, 0, 0, 16), 5, False, False, False, False, False, False, False)

                                                ' Confirmed: the new member is added after the
                                                ' reset, and maxage is cleared to 0.
                                                If msgresult = actions.soft4 Then
                                                    defaultMemberHasName = True
                                                    returntosetup = False

                                                    users.maxage = 0
                                                Else
                                                    cancel = True
                                                End If
                                            Else
                                                'Password and network could not be authenticated against the master user

                                                msgpopup.showdialog(menus.title, _
                lang.dialogs(673), _
                 lang.keyrefsmuli(1, 0, 0, 16), 9, False, False, False, False, False, False, False)

                                                'cancel on the pin to network change
                                                alist.action = classalist.actionresult.none
                                                cancel = True
                                            End If
                                        End If
                                    End If

                                Else
                                    cancel = True
                                End If
                            Else
                                cancel = True
                            End If
                        Else
                            ' No network switch is involved, so the user reset below goes ahead.
                            returntosetup = False
                        End If

                        ' Reached only when every confirmation passed and returntosetup was
                        ' cleared. All members are reset, then the new default member is added if
                        ' one was created.
                        If Not cancel And Not returntosetup Then

                            users.initialisemembers()

                            If defaultMemberHasName Then
                                'need to add in the new user
                                users.add(defaultmember)
                                ' and update the password on the network
                                userauthenticator.UpdateCachedPassword(defaultmember.name, pin)

                            End If

                            ' Since members were just reset, a logged-in member above index 2 is
                            ' replaced by logging in member 2 with an empty second argument.
                            If users.loggedin > 2 Then users.loginuser(2, "")

                            returntosetup = False

                            syslog.add(classsyslog.types.usersoption, "Pin length changed.  Users reset.")

                            ' Setting DialogResult on a modally shown form closes it once the
                            ' handler returns.
                            DialogResult = DialogResult.OK

                        End If

                    End If

                Else
                    ' No user reset is needed, so the quit goes ahead.
                    returntosetup = False
                    DialogResult = DialogResult.OK

                End If

            End If

            ' Form stays open: runs copyprotectionsettings with the two objects in the reverse
            ' order to Load, then clears the action so the end block restores the menu.
            If returntosetup Then
                'Make sure updated settings are written
                originaluser.copyprotectionsettings(users)
                menus.action = classmenu.menuaction.none
            End If

            ' Logs only while the quit is still in force or the measurement display is the target;
            ' each call picks one group of settings by its single True flag.
            If ((menus.action = classmenu.menuaction.quit) Or menus.quittomeasurementdisplay) Then

                'compare origional to new.
                If users.protectionsettingsdifferent(originaluser, True, False, False, False) Then
                    syslog.add(classsyslog.types.usersoption, "User protection settings changed.")
                End If
                If users.protectionsettingsdifferent(originaluser, False, True, False, False) Then
                    syslog.add(classsyslog.types.usersoption, "User network authentication domain changed to '" & users.netauthserverdomain & "'.")
                End If
                If users.protectionsettingsdifferent(originaluser, False, False, False, True) Then
                    syslog.add(classsyslog.types.usersoption, "User network authentication password changed.")
                End If
                If users.protectionsettingsdifferent(originaluser, False, False, True, False) Then
                    syslog.add(classsyslog.types.usersoption, "User network authentication server IP changed to '" & users.netauthserverip.ToString & "'.")
                End If

            End If


        End If

        ' Quitting to the measurement display overrides any cancel: the action becomes quit and
        ' the form closes.
        If menus.quittomeasurementdisplay <> classmenu.enumquittomeasdisplay.no Then
            menus.action = classmenu.menuaction.quit
            DialogResult = DialogResult.OK
        End If

        ' Form stays open: the backed-up menu state is restored and the rows rebuilt, because the
        ' selection type may change the layout. The menu is then redrawn with g and both timers
        ' rearmed.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(undo)

            'Changed menu structure as result of changes. (ie limited what is available)
            setuptext(False)

            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

            menus.drawmenu(g)

            timerUpdateHeader.Enabled = True

            menus.setupIdleExit(timerIdleExit, 0)

        End If

    End Sub
#End Region

#Region "Menu Soft Handlers"
    ''' <summary>
    ''' Character keys go to the menu object first; menuactions runs only if that left a nonzero
    ''' action.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        stats.recordkeypress(e, Global.ADP400.stats.statskeyheld.notheld)

        menus.kickIdleExit(timerIdleExit)


        menus.Menu_KeyPress(sender, e)
        If menus.action Then menuactions()
    End Sub

    ''' <summary>
    ''' Key down only gives the pressed look and kicks the idle timer; the matching action fires on
    ''' key up.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        menus.kickIdleExit(timerIdleExit)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    'Used to group the character entered
    Public buttonheld As Boolean

    ''' <summary>
    ''' When buttonheld is True, this key-up is ignored once and the flag cleared, so that release
    ''' produces no action.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If buttonheld = False Then

            stats.recordkey(e.KeyCode, Global.ADP400.stats.statskeyheld.notheld)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)

                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, Nothing)

                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, Nothing)

                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)

                Case Keys.Left
                    ' Left and Right act only on rows with flag &H2, which menuupdate sets.
                    If menus.item(menus.curpos).flags And &H2 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If menus.item(menus.curpos).flags And &H2 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Full redraw on paint using the event's Graphics rather than the persistent g.
    ''' </summary>
    Private Sub MenuSetupUsersSettingsCustom_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(BackColor)

        drawmenuframe(e.Graphics, True)

        'draw menu
        menus.drawmenu(e.Graphics)

    End Sub

    ''' <summary>
    ''' Disposes g, the persistent Graphics recreated in Load, after saving the stats.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        'Save Name-Value Pair to file on exit
        stats.save()
        g.Dispose()
    End Sub

#End Region

#Region "Button Handlers"
    'Normal Delegates for the side bar menu - Mouse Up
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft key A (F1 or Escape) requests quit; all quit checks happen in menuactions.
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)

        ' Up and down only move the cursor and redraw, without going through menuactions.
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)

        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft key D (F4 or Enter) selects the current row.
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' Pressed look only; the action runs in MouseUp, which menu_KeyUp also calls with a Nothing
    ''' event argument.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown

        menus.kickIdleExit(timerIdleExit)

        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN

    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Button labels come from lang.keyrefs 1, 6, 7 and 8 for buttons A to D.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN

    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN

    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown

        menus.kickIdleExit(timerIdleExit)

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN

    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

#End Region

#Region "Timer Handlers"

    ''' <summary>
    ''' Reassigning Image after drawing makes the picture box show the updated bitmap.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' menus.actionIdleExit runs first, then menuactions handles whatever action is now set, along
    ''' the same path as a key press.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub


#End Region

End Class
