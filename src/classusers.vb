''' <summary>
''' Keeps the instrument's user accounts, user types and login policy, saves them to the CONFIG
''' database, and runs the interactive login, PIN change and new-user dialogs. Members and types
''' live in two lists. Members point to their type by name, and a member's list index is the value
''' held in loggedin and lastloggedin. initialisemembers puts the built-in accounts at fixed
''' indices, and other methods rely on them: 0 unknown user, 1 engineer, 2 administrator, 3
''' calibrator, 4 operator. Each database write opens the database, writes, then closes it again.
''' Many methods work on the instance reached through users rather than Me, so they assume that
''' instance is the one being used. login gathers a name and a PIN, checks them locally or through
''' userauthenticator, and then records the result through loginuser or logoutuser.
''' </summary>
Public Class classusers
#Region "Variables"
    ''' <summary>
    ''' Entries are matched to members by name (classmember.rights, returnApprovalLevel,
    ''' removetype). loadfromdatabase overwrites the name, rights and approval of the first two
    ''' entries with fixed values, so only entries from index 2 on keep what was stored.
    ''' </summary>
    Public usertype As New List(Of classusertype) 'global usertypes for users and user groups e.g "engineer","administrator","calibrator","operator"
    ''' <summary>
    ''' The order is significant, because an index into this list is the user pointer. add appends,
    ''' so existing indices stay put. remove shifts later members down by one and adjusts loggedin
    ''' and lastloggedin to match.
    ''' </summary>
    Public member As New List(Of classmember)
    ''' <summary>
    ''' setpresetprotectionlevel turns this value into the policy fields below. createnewuser and
    ''' enterpin compare it by order, for example below cfr and at least high.
    ''' </summary>
    Public protectionlevel As protectionlevels 'settings protection levels low (minimum)...high(maximum)
    ''' <summary>
    ''' login tests this as a Boolean, so any mode except pinonly (value 0) first asks for a user
    ''' name. enterpin and changepin compare it by order against userpin to choose between numeric
    ''' PIN entry and text password entry.
    ''' </summary>
    Public selectiontype As selectiontypes 'how to select the user
    ''' <summary>
    ''' This is the digit count for PIN entry and the minimum length for passwords. disablingpin is
    ''' pinlength zeros. createpin pads to it, so it must be at least 3 there: a negative count
    ''' makes the String constructor throw.
    ''' </summary>
    Public pinlength As Byte
    ''' <summary>
    ''' login compares the whole days since lastpinchange with this value. 0 turns the check off,
    ''' and indices 0 and 1 are never checked.
    ''' </summary>
    Public maxage As Integer 'days
    ''' <summary>
    ''' login fills in the last user's name when this is above 0 and the minutes since timeloggedin
    ''' are within it.
    ''' </summary>
    Public rememberlastuser As Integer 'minutes
    ''' <summary>
    ''' changepin checks the first prohibitrecycling slots of prevpins, plus the current PIN,
    ''' against a new PIN.
    ''' </summary>
    Public prohibitrecycling As Byte 'prohibit recycling of up to x pins
    ''' <summary>
    ''' When nonzero, login deactivates a member whose failedlogin count reaches this value. find,
    ''' findtagid and the name search in login still return such inactive members, so the lockout
    ''' message can be shown.
    ''' </summary>
    Public userlockout As Byte '0 = disable, else enable with limit of fail attempt logins
    ''' <summary>
    ''' login passes this on as the change button flag and as ignorepin. Network authorisation
    ''' forces both to False.
    ''' </summary>
    Public fastchange As Byte
    Public pinresetonly As Byte 'reset only (e.g changed by engineer) e.g does not accept a duplicate pin
    ''' <summary>
    ''' The timeout itself is not applied in this class. setpresetprotectionlevel sets it to 0 while
    ''' the administrator holds the disabling PIN, and changepin sets it back to 30 when that PIN is
    ''' changed.
    ''' </summary>
    Public keeploggedin As Integer 'minutes

    Public showloggeduser As Byte = 1

    ''' <summary>
    ''' loginuser stores the previous value with CByte, so indices above 255 would overflow there.
    ''' logoutuser sets this to 0, and remove lowers it when an earlier member is removed.
    ''' </summary>
    Public loggedin As Integer '0 = unknown user, >0 = pointer to user# in dataset
    ''' <summary>
    ''' It is updated whenever a nonzero user logs in or logs out. login uses it to pre-fill the
    ''' name.
    ''' </summary>
    Public lastloggedin As Integer
    ''' <summary>
    ''' It is stamped both at login and at logout. login measures rememberlastuser from it.
    ''' </summary>
    Public timeloggedin As DateTime
    ''' <summary>
    ''' login clears it at the start of every attempt. It is set only by findtagid, when the tag
    ''' matches its built-in list while the engineer has no tag of their own.
    ''' </summary>
    Public factoryengineerloggedin As Boolean = False

    ''' <summary>
    ''' initialise resets these three network settings to the same defaults. loadfromdatabase and
    ''' savesettingtodatabase keep them under their own config lookups.
    ''' </summary>
    Public netauthserverip As New System.Net.IPAddress(New Byte() {192, 168, 1, 192})
    Public netauthserverdomain As String = "LDAP://global"
    Public netauthsharedpass As String = "password"

    ''' <summary>
    ''' drawlogged uses this to choose between the login message, the logout message and the default
    ''' message.
    ''' </summary>
    Public Enum drawlogged_result
        unknown
        loggedin
        loggedout
    End Enum
#End Region

#Region "Subroutines and Functions"
    ''' <summary>
    ''' QUIT is 0, so login's test If tempenum treats only QUIT as an abort. ENTER and CHANGE both
    ''' go on to check the password.
    ''' </summary>
    Public Enum enumpasswordentryresult As Byte
        QUIT
        ENTER
        CHANGE
    End Enum
    ''' <summary>
    ''' These are bit flags kept in one byte: types combine them with Or and tests use And. For
    ''' example, the operator type from initialiseusertypes is READ Or CHANGEMETHOD Or ZERO = 1 + 2
    ''' + 8 = 11.
    ''' </summary>
    Public Enum enumrights As Byte
        NONE = 0
        READ = 1
        CHANGEMETHOD = 2
        EDITMETHOD = 4
        ZERO = 8
        SPAN = 16
        DATA = 32
        SETUP = 64
        MAINTENANCE = 128
        ' The main menu opens Setup on either: rights are stored as one byte, and Setup serves users
        ' with SETUP and users with EDITMETHOD only.
        LOCKOUT = SETUP
        ''' <summary>
        ''' This shares value 4 with EDITMETHOD, so any type allowed to edit methods also passes a
        ''' test for ADCREADOUT.
        ''' </summary>
        ADCREADOUT = EDITMETHOD
        ''' <summary>
        ''' All eight bits together make 255, the full byte that output writes with Convert.ToByte.
        ''' </summary>
        ALL = enumrights.READ Or enumrights.CHANGEMETHOD Or enumrights.EDITMETHOD Or _
             enumrights.ZERO Or enumrights.SPAN Or enumrights.DATA Or enumrights.SETUP Or enumrights.MAINTENANCE
    End Enum
    ''' <summary>
    ''' Each value equals the matching enumrights bit, so values convert between the two enums with
    ''' no mapping.
    ''' </summary>
    Public Enum rightsandvalues As Byte
        read = enumrights.READ
        methodselect = enumrights.CHANGEMETHOD
        methodedit = enumrights.EDITMETHOD
        zero = enumrights.ZERO
        span = enumrights.SPAN
        datavault = enumrights.DATA
        setup = enumrights.SETUP
        maintenance = enumrights.MAINTENANCE
    End Enum
    ''' <summary>
    ''' These are plain levels 0 to 3, not flags. approvalstring uses the value directly as an index
    ''' into its word list.
    ''' </summary>
    Public Enum enumapprovals As Byte
        NONE = 0
        SUBMITTER = 1
        REVIEWER = 2
        APPROVER = 3
    End Enum
    ''' <summary>
    ''' Holds one row of the usertypes table. output turns it into SQL text, and different and
    ''' copycontents let an edited copy be compared with, and written back to, the list entry.
    ''' </summary>
    Public Class classusertype
        Public i As Long
        Public name As String
        Public active As Byte = 1
        Public rights As enumrights
        Public approval As enumapprovals
        ''' <summary>
        ''' With includefieldnames it builds an assignment list for Edit_Table; without it, a value
        ''' list in the column order i,name,active,rights,approval that addtype passes to
        ''' Add_To_Table. For example, i 3, active 1, rights ALL and approval APPROVER give
        ''' i=3,name='…',active=1,rights=255,approval=3, with the name passed through
        ''' SQL.FormatString. includename False leaves out the name field.
        ''' </summary>
        Public Function output(ByVal includefieldnames As Boolean, Optional ByVal includename As Boolean = True) As String
            Dim tempstring As String = ""
            If includefieldnames Then
                tempstring = "i=" + i.ToString + ","
                If includename Then tempstring = tempstring + "name='" + SQL.FormatString(name) + "',"
                tempstring = tempstring + "active=" + Convert.ToByte(active).ToString + ","
                tempstring = tempstring + "rights=" + Convert.ToByte(rights).ToString + ","
                tempstring = tempstring + "approval=" + Convert.ToByte(approval).ToString
            Else
                tempstring = tempstring + i.ToString + ","
                If includename Then tempstring = tempstring + "'" + SQL.FormatString(name) + "',"
                tempstring = tempstring + Convert.ToByte(active).ToString + ","
                tempstring = tempstring + Convert.ToByte(rights).ToString + ","
                tempstring = tempstring + Convert.ToByte(approval).ToString
            End If
            Return tempstring
        End Function
        ''' <summary>
        ''' This writes into the fields of the object passed in, so dest must already exist, and
        ''' anything else holding that object sees the new values.
        ''' </summary>
        Public Sub copycontents(ByRef dest As classusertype)
            dest.i = Me.i
            dest.name = Me.name
            dest.active = Me.active
            dest.rights = Me.rights
            dest.approval = Me.approval
        End Sub
        ''' <summary>
        ''' ignorenamechange lets a change made only to the name count as no difference. Any other
        ''' field that differs returns True.
        ''' </summary>
        Public Function different(ByRef comparedto As classusertype, Optional ByVal ignorenamechange As Boolean = False) As Boolean
            Dim result As Boolean = False
            If i <> comparedto.i Then result = True
            If active <> comparedto.active Then result = True
            If name <> comparedto.name And Not ignorenamechange Then result = True
            If rights <> comparedto.rights Then result = True
            If approval <> comparedto.approval Then result = True
            Return result
        End Function
        ''' <summary>
        ''' This updates the usertypes row whose i column matches this object. keepdbopen True
        ''' leaves the connection open for a caller that will write again. The result is always
        ''' True.
        ''' </summary>
        Public Function save(Optional ByVal keepdbopen As Boolean = False) As Boolean
            DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
            Edit_Table("usertypes", output(True), "i='" + i.ToString + "'")
            If keepdbopen = False Then DB_Open(False, "", "")
            Return True
        End Function
        ''' <summary>
        ''' A new type starts active, with no rights, at the submitter level.
        ''' </summary>
        Public Sub New()
            name = ""
            active = 1
            approval = enumapprovals.SUBMITTER
            rights = enumrights.NONE
        End Sub
        Public Function approvalstring() As String
            Dim abbrev As String = "none,submitter,reviewer,approver"
            Dim bits As String() = abbrev.Split(",".ToCharArray)
            ' For example, approval 2 returns "reviewer". Because the enum is a Byte, values above
            ' 3 are the only other case, and they give "error".
            If approval <= 3 Then Return bits(approval) Else Return "error"
        End Function
    End Class
    ''' <summary>
    ''' Holds one row of the users table. Rights and approval level are not stored on the member;
    ''' they are looked up by name in the global type list each time.
    ''' </summary>
    Public Class classmember
        Public i As Long
        Public name As String
        Public actualname As String
        Public usertype As String
        Public pin As String
        Public tagid As String
        Public active As Byte 'display user in lists etc
        ''' <summary>
        ''' Slot 0 is the most recent earlier PIN. output, copycontents and different use only slots
        ''' 0 to 14, and loadfromdatabase re-creates the array with 16 slots.
        ''' </summary>
        Public prevpins(20) As String 'highest pin first
        Public dob As DateTime
        Public lastpinchange As DateTime
        ''' <summary>
        ''' As a Byte this caps at 255, and login stops counting there.
        ''' </summary>
        Public failedlogin As Byte
        ''' <summary>
        ''' login stamps this with the date and time when a lockout deactivates the member.
        ''' </summary>
        Public lockedoutinfo As String
        ''' <summary>
        ''' Searches users.usertype for the first type whose name equals this member's usertype and
        ''' returns its rights, or NONE if none matches. For example, usertype "operator" returns 11
        ''' with the default types. Because the lookup is by name, renaming a type cuts its members
        ''' off from its rights.
        ''' </summary>
        Public Function rights() As enumrights
            rights = enumrights.NONE
            For Each user As classusertype In users.usertype
                If usertype = user.name Then
                    rights = user.rights
                    Exit For
                End If
            Next
        End Function
        Public Sub New()
            tagid = ""
            lockedoutinfo = ""
            active = 1
        End Sub
        ''' <summary>
        ''' The two modes match classusertype.output. The value-list order (name … lockedoutinfo, i)
        ''' must match the column list in add. The earlier PINs go into one quoted field, separated
        ''' by tabs.
        ''' </summary>
        Public Function output(ByVal includefieldnames As Boolean, Optional ByVal includename As Boolean = True) As String
            Dim tempstring As String = ""
            Dim count As Byte
            If includefieldnames Then
                If includename Then tempstring = "name='" + SQL.FormatString(name) + "',"
                tempstring = tempstring + "actualname='" + SQL.FormatString(actualname) + "',"
                tempstring = tempstring + "usertype='" + SQL.FormatString(usertype) + "',"
                tempstring = tempstring + "pin='" + SQL.FormatString(pin) + "',"
                tempstring = tempstring + "tagid='" + tagid + "',"
                tempstring = tempstring + "active=" + active.ToString + ","
                tempstring = tempstring + "prevpins='"
                ' Slots equal to vbNullString are skipped, and in VB that covers both Nothing and
                ' empty strings. Every PIN that is kept is followed by a tab.
                For count = 0 To 14
                    If prevpins(count) <> vbNullString Then tempstring = tempstring + SQL.FormatString(prevpins(count).ToString) + vbTab
                Next
                ' TrimEnd removes the tab after the last kept PIN. For example, slots "1234" and
                ' "5678" give prevpins='1234<tab>5678'.
                If prevpins(0) <> vbNullString Then tempstring = tempstring.TrimEnd(vbTab.ToCharArray)
                tempstring = tempstring + "',"
                tempstring = tempstring + "dob='" + SQL.FormatDateAsString(dob) + "',"
                tempstring = tempstring + "lastpinchange='" + SQL.FormatDateAsString(lastpinchange) + "',"
                tempstring = tempstring + "failedlogins=" + failedlogin.ToString + ","
                tempstring = tempstring + "lockedoutinfo='" + lockedoutinfo + "',"
                tempstring = tempstring + "i=" + i.ToString + ","
            Else
                If includename Then tempstring = "'" + SQL.FormatString(name) + "',"
                tempstring = tempstring + "'" + SQL.FormatString(actualname) + "',"
                tempstring = tempstring + "'" + SQL.FormatString(usertype) + "',"
                tempstring = tempstring + "'" + SQL.FormatString(pin) + "',"
                tempstring = tempstring + "'" + tagid + "',"
                tempstring = tempstring + active.ToString + ","
                tempstring = tempstring + "'"
                For count = 0 To 14
                    If prevpins(count) <> vbNullString Then tempstring = tempstring + SQL.FormatString(prevpins(count).ToString) + vbTab
                Next
                If prevpins(0) <> vbNullString Then tempstring = tempstring.TrimEnd(vbTab.ToCharArray)
                tempstring = tempstring + "',"
                tempstring = tempstring + "'" + SQL.FormatDateAsString(dob) + "',"
                tempstring = tempstring + "'" + SQL.FormatDateAsString(lastpinchange) + "',"
                tempstring = tempstring + failedlogin.ToString + ","
                tempstring = tempstring + "'" + lockedoutinfo + "',"
                tempstring = tempstring + i.ToString + ","
            End If
            ' Both branches end every field with a comma, so this removes the last one.
            tempstring = tempstring.Substring(0, tempstring.Length - 1)
            Return tempstring
        End Function
        ''' <summary>
        ''' failedlogin and lockedoutinfo are not copied, so the counters already in dest stay as
        ''' they are.
        ''' </summary>
        Public Sub copycontents(ByRef dest As classmember)
            Dim count As Integer
            dest.name = name
            dest.actualname = actualname
            dest.pin = pin
            For count = 0 To 14
                dest.prevpins(count) = Me.prevpins(count)
            Next
            dest.tagid = tagid
            dest.dob = dob
            dest.usertype = usertype
            dest.lastpinchange = lastpinchange
            dest.active = Me.active
            dest.i = i
        End Sub
        ''' <summary>
        ''' failedlogin and lockedoutinfo are not compared, so edit writes nothing when only those
        ''' two fields differ.
        ''' </summary>
        Public Function different(ByRef comparedto As classmember) As Boolean
            Dim result As Boolean = False
            Dim count As Integer
            If name <> comparedto.name Then result = True
            If actualname <> comparedto.actualname Then result = True
            If pin <> comparedto.pin Then result = True
            For count = 0 To 14
                If prevpins(count) <> comparedto.prevpins(count) Then result = True
            Next
            If tagid <> comparedto.tagid Then result = True
            If usertype <> comparedto.usertype Then result = True
            If dob <> comparedto.dob Then result = True
            If lastpinchange <> comparedto.lastpinchange Then result = True
            If i <> comparedto.i Then result = True
            If active <> comparedto.active Then result = True
            Return result
        End Function
        ''' <summary>
        ''' After the row is updated, the network account is brought into line: an active member
        ''' whose type holds DATA has the name and PIN set and the FTP service refreshed. An
        ''' inactive member's network account is deleted. An active member without DATA causes no
        ''' network call at all.
        ''' </summary>
        Public Function save(Optional ByVal keepdbopen As Boolean = False) As Boolean
            DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
            Edit_Table("users", output(True), "i='" + i.ToString + "'")
            If keepdbopen = False Then DB_Open(False, "", "")
            If active = 1 Then
                If rights() And enumrights.DATA Then
                    NTLMSetUserInfo(name, pin)
                    users.refreshftpservice()
                End If
            Else
                NTLMDeleteUser(name)
            End If
            Return True
        End Function
        ''' <summary>
        ''' The first type whose name matches decides the level. A member whose type name matches
        ''' nothing gets NONE.
        ''' </summary>
        Public Function returnApprovalLevel() As enumapprovals
            Dim index As Integer = -1
            For count As Integer = 0 To users.usertype.Count - 1
                If users.usertype(count).name = Me.usertype Then
                    index = count
                    Exit For
                End If
            Next
            If index > -1 Then
                Return users.usertype(index).approval
            Else
                Return enumapprovals.NONE
            End If
        End Function
    End Class
    ''' <summary>
    ''' Resets the whole user setup to factory defaults and saves the settings.
    ''' </summary>
    Public Sub initialise()
        netauthserverdomain = "LDAP://global"
        netauthserverip = New System.Net.IPAddress(New Byte() {192, 168, 1, 192})
        netauthsharedpass = "password"
        protectionlevel = protectionlevels.low
        ' This runs before initialisemembers and reads member(2), so the list must already hold at
        ' least three members, for example from loadfromdatabase. The pinlength it sets is what
        ' createpin uses next.
        setpresetprotectionlevel()
        ' add checks rights against the type list as it is at this point, which
        ' initialiseusertypes has not yet rebuilt.
        initialisemembers()
        initialiseusertypes()
        users.logoutuser()
        users.savesettingtodatabase()
    End Sub
    ''' <summary>
    ''' Creates the built-in accounts in a fixed order, so each lands at the index the rest of the
    ''' class expects (0 to 4). add gives each one a new i, the current time for dob and
    ''' lastpinchange, and a zero failure count.
    ''' </summary>
    Public Sub initialisemembers()
        removeall()
        Dim member As New classmember
        member.name = "unknown user"
        member.actualname = "Unknown user"
        member.usertype = "none"
        member.pin = ""
        add(member)

        member = New classmember
        member.name = "engineer"
        member.actualname = "Engineer"
        member.usertype = "engineer"
        member.pin = "*4191"
        add(member)

        member = New classmember
        member.name = "administrator"
        member.actualname = "Administrator"
        member.usertype = "administrator"
        ' With the low preset's pinlength 3 this is "000", which is exactly disablingpin. The
        ' administrator therefore starts with pinsdisabled True. In complex-password mode
        ' createpin returns "".
        member.pin = createpin("000")
        add(member)
        ' This is called whether or not add made the same call, which add skips in network
        ' authorisation mode.
        NTLMSetUserInfo("administrator", member.pin) 'network users

        member = New classmember
        member.name = "calibrator"
        member.actualname = "Calibrator"
        member.pin = createpin("355")
        member.usertype = "calibrator"
        If protectionlevel = protectionlevels.cfr Or protectionlevel = protectionlevels.basic Then
            'cfr - dont make temptation for user with 355 to get to menu calibration without elevated privilages 
            'basic - quicker to just elevate him once only
            member.active = 0
        End If
        add(member)

        member = New classmember
        member.name = "operator"
        member.actualname = "Operator"
        member.pin = createpin("123")
        member.usertype = "operator"
        If protectionlevel = protectionlevels.cfr Then
            member.active = 0
        End If
        add(member)
        ' Refreshes the FTP service once more after all accounts are added.
        refreshftpservice()
    End Sub
    ''' <summary>
    ''' Blanks the PIN of every member from index 2 on; the unknown user and the engineer are left
    ''' alone. Each save opens and closes the database and updates the network account. A blank PIN
    ''' makes login ask for a new PIN on that user's next login.
    ''' </summary>
    Public Sub resetallpins()
        For count As Integer = 2 To member.Count - 1
            member(count).pin = ""
            member(count).save()
        Next
    End Sub
    ''' <summary>
    ''' Pads a three-digit default with leading zeros to pinlength. For example, pinlength 4 and
    ''' "123" give "0123". Complex-password mode gets "", so those users must set a password at
    ''' their first login.
    ''' </summary>
    Private Function createpin(ByVal pin3digits As String) As String
        If selectiontype = selectiontypes.usercomplexpassword Then Return ""
        Return New String("0"c, pinlength - 3) + pin3digits
    End Function
    ''' <summary>
    ''' Rebuilds the default types in the same order as the members that use them, so list positions
    ''' 0 to 4 match the member indices. selectusertype offers only positions 2 onward.
    ''' </summary>
    Public Sub initialiseusertypes()
        removeallusertypes()
        'name rights approval
        Dim newtype As New classusertype
        newtype.name = "none" : newtype.rights = enumrights.NONE : newtype.approval = enumapprovals.NONE
        addtype(newtype)

        newtype = New classusertype
        newtype.name = "engineer" : newtype.rights = enumrights.ALL : newtype.approval = enumapprovals.NONE
        addtype(newtype)

        newtype = New classusertype
        newtype.name = "administrator" : newtype.rights = enumrights.ALL : newtype.approval = enumapprovals.APPROVER
        addtype(newtype)

        newtype = New classusertype
        ' 255 with SETUP (64) and MAINTENANCE (128) cleared leaves 63.
        newtype.name = "calibrator" : newtype.rights = enumrights.ALL And Not (enumrights.SETUP Or enumrights.MAINTENANCE) : newtype.approval = enumapprovals.REVIEWER
        addtype(newtype)

        newtype = New classusertype
        newtype.name = "operator" : newtype.rights = enumrights.READ Or enumrights.CHANGEMETHOD Or enumrights.ZERO : newtype.approval = enumapprovals.SUBMITTER
        addtype(newtype)
    End Sub
    ''' <summary>
    ''' Copies the ten policy fields, the same fields settingsdifferent compares. The network fields
    ''' are not included; copyprotectionsettings copies those as well.
    ''' </summary>
    Public Sub copysettings(ByRef dest As classusers)
        dest.protectionlevel = Me.protectionlevel
        dest.selectiontype = Me.selectiontype
        dest.pinlength = Me.pinlength
        dest.maxage = Me.maxage
        dest.rememberlastuser = Me.rememberlastuser
        dest.prohibitrecycling = Me.prohibitrecycling
        dest.userlockout = Me.userlockout
        dest.fastchange = Me.fastchange
        dest.pinresetonly = Me.pinresetonly
        dest.keeploggedin = Me.keeploggedin
    End Sub
    Public Function settingsdifferent(ByRef comparedto As classusers) As Boolean
        Dim result As Boolean = False
        If Me.protectionlevel <> comparedto.protectionlevel Then result = True
        If Me.selectiontype <> comparedto.selectiontype Then result = True
        If pinlength <> comparedto.pinlength Then result = True
        If maxage <> comparedto.maxage Then result = True
        If rememberlastuser <> comparedto.rememberlastuser Then result = True
        If prohibitrecycling <> comparedto.prohibitrecycling Then result = True
        If userlockout <> comparedto.userlockout Then result = True
        If fastchange <> comparedto.fastchange Then result = True
        If pinresetonly <> comparedto.pinresetonly Then result = True
        If keeploggedin <> comparedto.keeploggedin Then result = True
        Return result
    End Function
    ''' <summary>
    ''' Runs one interactive login: an optional name or tag step, a PIN or password step, then the
    ''' checks for network authentication, lockout and expiry. It then calls loginuser for the
    ''' accepted user, or for index 0 on failure or abort. It returns True only when a user is
    ''' accepted, or when a tag was read and the PIN step was skipped.
    ''' </summary>
    Public Function login(ByVal title As String, ByVal headercolour As Color, Optional ByVal caption As String = "") As Boolean
        Dim enteredpass As String
        Dim rfidused As Boolean
        Dim previoususerstring As String = ""
        Dim searchresult As Integer
        Dim popupresult As Integer
        Dim changeselected As Boolean = False
        Dim tempenum As enumpasswordentryresult
        Dim loginsucceed As Boolean
        Dim timesinceloggout As TimeSpan
        Dim count As Integer
        Dim searchstring As String = ""
        Dim pinonly As Boolean
        Dim found As Boolean
        Dim strb As System.Text.StringBuilder
        Dim ignorepin As Boolean
        Dim cachedpass As String
        Dim cachedfound As String
        Dim popupstring As String
        Dim userlockedout As Boolean
        ' This is cleared first, so only a findtagid call made during this attempt can set it.
        factoryengineerloggedin = False

        'enter return user id by matching pin
        enteredpass = ""
        loginsucceed = True
        searchresult = 0
        popupresult = 0
        ' Any selection type except pinonly asks for the user name first. pinonly goes straight to
        ' the PIN and finds the user from it later.
        If users.selectiontype Then
            'find the last user
            timesinceloggout = Now.Subtract(users.timeloggedin)
            'if user change not selected, put the last user in the display textbox
            If users.rememberlastuser > 0 And timesinceloggout.Minutes <= users.rememberlastuser And users.lastloggedin > 0 Then
                alphain.text = users.member(users.lastloggedin).name
            Else
                alphain.text = ""
            End If

            alphain.title = title
            If caption = "" Then
                alphain.caption = lang.names(160) + ":"
            Else
                alphain.caption = caption
            End If

            pinonly = users.fastchange

            If users.selectiontype = selectiontypes.networkauthorisation Then pinonly = False

            alphain.maxtextlen = 24
            alphain.allowcase = False
            alphain.lcase = True

            ' The change button offered here is the fastchange setting, unless network
            ' authorisation turned it off above.
            alphain.showchange = pinonly
            If users.selectiontype = selectiontypes.networkauthorisation Then
                If EthernetConnected() Then
                    userauthenticator.testconnection()
                    userauthenticator.waittotestconnection()
                    If userauthenticator.status = classUserAuthenticator.enumuserauthprogress.connected Then
                        alphain.shownetworkicon = classalphain.enumnetworkicon.white
                    Else
                        alphain.shownetworkicon = classalphain.enumnetworkicon.whiteslashed
                    End If
                Else
                    alphain.shownetworkicon = classalphain.enumnetworkicon.greyslashed
                End If
            End If
            ' Tags are accepted only while this dialog is open, and the change and network-icon
            ' settings are cleared afterwards, because alphain is shared with every other text
            ' prompt.
            alphain.allowrfid = True
            alphain.showdialog()
            alphain.allowrfid = False
            alphain.showchange = False
            alphain.shownetworkicon = classalphain.enumnetworkicon.none
            ' The change button still needs the name looked up. changeselected is remembered and
            ' later makes tempenum CHANGE.
            If alphain.action = classalphain.alphainaction.change Then
                changeselected = True
                alphain.action = classalphain.alphainaction.enter
            End If
            If alphain.action = classalphain.alphainaction.enter Then
                searchstring = alphain.text
                found = False
                ' The search starts at 1 so the unknown user cannot be picked by name, and it
                ' stops at the first usable match. An inactive member matches only when lockout is
                ' on and its failure count has reached the limit, so a locked-out name still leads
                ' to the lockout message.
                count = 1
                rfidused = alphain.loggedinrfid
                'check if the user name matches the database
                While (count < users.member.Count) And Not found
                    If searchstring = users.member(count).name Then
                        If users.member(count).active Then
                            'found, next
                            found = True
                        Else
                            If (users.userlockout > 0) And (users.member(count).failedlogin >= users.userlockout) Then
                                found = True
                            Else
                                count += 1
                            End If
                        End If
                    Else
                        count += 1
                    End If
                End While
                ' A tag read by the dialog bypasses the PIN step. A locked-out member is turned
                ' away by pushing count past the end of the list, and an active member is logged
                ' in at once.
                If alphain.loggedinrfid Then
                    If count < users.member.Count Then
                        If users.userlockout > 0 And (users.member(count).failedlogin >= users.userlockout) Then
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(195, 1), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False)
                            count = users.member.Count
                            users.logoutuser()
                        ElseIf users.member(count).active Then
                            users.loginuser(count, " (ID Tag used)")
                        End If
                    End If
                End If
                ' searchresult 1 records that the user is known; the password check adds 2 to it.
                ' A rejected name sets count to 0, the unknown user.
                If count < users.member.Count Then
                    searchresult = 1 'user accepted
                Else
                    count = 0   'user rejected
                End If
            Else
                ' Quitting the name dialog skips the PIN step. loginsucceed then becomes False at
                ' the end, since no tag was read.
                popupresult = -1
            End If
        Else
            ' In pinonly mode the user is unknown until find matches the PIN, so count starts at 0
            ' with searchresult already 1.
            searchresult = 1
            count = 0
        End If

        If popupresult = 0 And Not rfidused Then
            ' A known user with a blank PIN (from add, resetallpins or createpin) must choose one
            ' before going on. The new PIN then counts as the entered one and the attempt carries
            ' on as ENTER. Network authorisation is left out because its passwords are checked by
            ' the server.
            If count > 0 And users.member(count).pin = "" And users.selectiontype <> selectiontypes.networkauthorisation Then
                strb = New System.Text.StringBuilder
                strb.AppendFormat(lang.dialogs(147) + lang.dialogs(148), users.member(count).name)
                msgpopup.showdialog(lang.dialogs(9), strb.ToString, ",,," + lang.keyrefs(16), 2, False, False, False, False, False, False, False)
                frm_UIPasswordEntry.allowrfid = False
                If changepin(count, False) Then
                    enteredpass = users.member(count).pin
                    tempenum = enumpasswordentryresult.ENTER
                Else
                    tempenum = enumpasswordentryresult.QUIT
                End If
            Else
                ' Network authorisation always gets a full password entry, whatever fastchange is.
                ignorepin = users.fastchange

                If users.selectiontype = selectiontypes.networkauthorisation Then ignorepin = False

                tempenum = passwordEntry(enteredpass, title, lang.dialogs(1), users.pinlength, globalheadercolour, ignorepin, True)
                ' The change button pressed in the name dialog takes priority over whatever the
                ' PIN dialog returned.
                If changeselected Then tempenum = enumpasswordentryresult.CHANGE
            End If
            ' Only QUIT (0) goes to the abort branch.
            If tempenum Then
                ' find skips index 3 unless instrument.cfrenabled, and returns 0 when no active or
                ' locked-out member holds the PIN.
                If users.selectiontype = selectiontypes.pinonly Then
                    'second check on pin entry
                    count = find(enteredpass, instrument.cfrenabled)
                End If
                ' Every known member except the engineer (index 1) is checked against the server.
                ' A pass caches the password and sets searchresult to 3. A fail leaves
                ' searchresult at 1, so the failure branch below counts the attempt. Any other
                ' result falls back to the cached password.
                If count <> 1 And users.selectiontype = selectiontypes.networkauthorisation And count > 0 Then
                    'user name and password then check network access by attempting to logon to server
                    userauthenticator.authenticate(users.member(count).name, enteredpass)
                    userauthenticator.waittoauthenticate()
                    If userauthenticator.result = classUserAuthenticator.enumUserAuthenticateResult.testedandpassed Then
                        userauthenticator.updatecachedpassword(users.member(count).name, enteredpass)
                        searchresult = 3
                    ElseIf userauthenticator.result = classUserAuthenticator.enumUserAuthenticateResult.testedandfailed Then
                        loginsucceed = False
                    Else
                        'check cache for password for a networking authentication attempt that failed because network down
                        cachedpass = ""
                        cachedfound = userauthenticator.getcachedpassword(users.member(count).name, cachedpass, True)
                        If cachedfound AndAlso enteredpass = cachedpass Then
                            searchresult = 3
                            previoususerstring = " (cached password)"
                        Else
                            loginsucceed = False
                        End If
                    End If
                Else
                    ' 1 for a known user plus 2 for a matching PIN gives 3. count 0 never reaches
                    ' 3, so the unknown user's blank PIN is never accepted.
                    If count > 0 And users.member(count).pin = enteredpass Then searchresult = searchresult + 2
                End If
                ' A result of 3 means both the user and the password were accepted. A locked-out
                ' member matched by the name search still gets the lockout message here, even with
                ' the right PIN.
                If searchresult = 3 Then
                    'found user and password
                    'locked out user
                    If users.userlockout > 0 And (users.member(count).failedlogin >= users.userlockout) Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(195, 1), lang.keyrefs(1) + ",,,", 5, False, False, False, False, False, False, False) ' locked out message
                        loginsucceed = False
                    Else
                        ' The change path logs in without checking expiry, because the PIN is
                        ' changed straight after, at the block guarded by loggedin > 1.
                        If tempenum = enumpasswordentryresult.CHANGE Then
                            users.loginuser(count, previoususerstring)
                        Else
                            'check if password has expired
                            timesinceloggout = Now.Subtract(users.member(count).lastpinchange)
                            ' For example, with maxage 120 and the last change 121 days ago, the
                            ' user is asked. Only a popup result of 8 leads to changepin, and the
                            ' login goes ahead only if that change succeeds.
                            If users.maxage = 0 Or timesinceloggout.Days <= users.maxage Or count < 2 Then
                                users.loginuser(count, "")
                            Else
                                If msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(197, 1), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False) = 8 Then
                                    'password expired, change it before login
                                    If changepin(count, False) Then
                                        users.loginuser(count, "")
                                    Else
                                        loginsucceed = False
                                    End If
                                Else
                                    loginsucceed = False
                                End If
                            End If
                        End If
                    End If
                Else
                    'unknown user, reject login
                    userlockedout = False
                    ' Failures are counted only for indices above 2, so the unknown user, the
                    ' engineer and the administrator are never locked out. The counter stops at
                    ' 255 because it is a Byte.
                    If count > 2 And users.userlockout > 0 Then
                        If users.member(count).failedlogin < 255 Then users.member(count).failedlogin = users.member(count).failedlogin + 1
                        ' The lockout happens once, on the failure that makes the count equal the
                        ' limit. For example, with userlockout 5 it happens on the fifth failure.
                        ' Later failures keep counting while the member stays inactive.
                        If users.member(count).failedlogin = users.userlockout And users.member(count).active = 1 Then
                            users.member(count).active = 0
                            users.member(count).lockedoutinfo = Now.ToString(config.datetime.currentdateformat() + " HH:mm:ss")
                            users.member(count).save()
                            userlockedout = True
                        End If
                    End If
                    If count > 0 Then
                        If users.userlockout > 0 Then
                            popupstring = "User " + users.member(count).name + " failed to login. (Attempt " + users.member(count).failedlogin.ToString + ")"
                        Else
                            popupstring = "User " + users.member(count).name + " failed to login."
                        End If
                    Else
                        popupstring = "User '" + searchstring + "' failed to login."
                    End If
                    ' In pinonly mode searchstring is never set, so a failure on an unknown PIN is
                    ' logged with an empty quoted name.
                    syslog.add(classsyslog.types.userchange, popupstring)
                    If userlockedout Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(195, 1), lang.keyrefs(1) + ",,,", 5, False, False, False, False, False, False, False) ' locked out message
                        syslog.add(classsyslog.types.userchange, "User " + users.member(count).name + " locked out.")
                    Else
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(144, 2), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False)
                    End If
                    ' A failed attempt also ends any current session, because index 0 becomes the
                    ' logged-in user.
                    count = 0 ' set user unknown
                    users.loginuser(count, "")
                    loginsucceed = False
                End If
                ' The unknown user and the engineer (0 and 1) are left out. changepin is called
                ' with showpinchanged True, so the user sees confirmation.
                If users.loggedin > 1 And tempenum = enumpasswordentryresult.CHANGE Then
                    'user selected change password
                    changepin(users.loggedin, True)
                End If
            Else
                'abort login procedure
                count = 0
                ' The abort path also logs in index 0.
                users.loginuser(count, "")
                loginsucceed = False
            End If
        Else
            ' When a tag was read, the PIN step above was skipped and loginsucceed keeps its
            ' starting value of True.
            If Not rfidused Then loginsucceed = False
        End If

        Return loginsucceed
    End Function
    ''' <summary>
    ''' Inserts a new member row and appends the member to the end of the list. The database
    ''' connection is closed before the network account is set.
    ''' </summary>
    Public Function add(ByRef newmember As classmember) As Boolean
        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
        ' The next i is the largest stored i plus 1.
        newmember.i = Max("users", "i", "") + 1
        newmember.dob = Now()
        newmember.lastpinchange = Now()
        newmember.failedlogin = 0
        newmember.lockedoutinfo = ""
        ' This column order must match classmember.output(False).
        Add_To_Table("users", "name,actualname,usertype,pin,tagid,active,prevpins,dob,lastpinchange,failedlogins,lockedoutinfo,i", newmember.output(False))
        DB_Open(False, "", "")
        users.member.Add(newmember)
        ' VB's And is bitwise here, and True acts as -1. The test is nonzero only when active is
        ' 1, the type holds DATA (32), and the mode is not network authorisation.
        If newmember.active = 1 And newmember.rights And enumrights.DATA And Not selectiontype = selectiontypes.networkauthorisation Then
            NTLMSetUserInfo(newmember.name, newmember.pin)
            users.refreshftpservice()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Removes a member by name from the list, the database, the network account and the password
    ''' cache.
    ''' </summary>
    Public Function remove(ByVal username As String) As Boolean
        ' findname with cfrenabled False skips index 3 and returns -1 for a name it does not find.
        ' The name must therefore exist at another index, or the next line's lookup throws.
        Dim searchresult As Integer = users.findname(username, False)
        Dim id As Integer = users.member(searchresult).i
        ' Removing a member below the logged-in one shifts that user down by one, so both pointers
        ' are lowered. Removing the logged-in member logs them out and clears lastloggedin.
        If searchresult < users.loggedin Then
            users.loggedin = users.loggedin - 1
            users.lastloggedin = users.lastloggedin - 1
        ElseIf searchresult = users.loggedin Then
            users.logoutuser()
            users.lastloggedin = 0
        End If
        ' Rights are read before the member leaves the list, while its type lookup still works.
        If users.member(searchresult).rights And enumrights.DATA Then NTLMDeleteUser(users.member(searchresult).name)
        users.member.Remove(users.member(searchresult))
        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
        Remove_From_Table("users", "i", id.ToString)
        DB_Open(False, "", "")
        ' Also clears any cached network password for the name, so a removed user cannot log in
        ' from the cache.
        userauthenticator.clearsinglecached(username)
        Return True
    End Function
    ''' <summary>
    ''' Clears the member list, the users table and every cached network password. initialisemembers
    ''' relies on this before it re-adds the built-in accounts.
    ''' </summary>
    Public Function removeall() As Boolean
        users.member.Clear()
        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
        Delete_All("users")
        DB_Open(False, "", "")
        userauthenticator.clearallcached()
        Return True
    End Function
    ''' <summary>
    ''' The next i is the largest stored i plus 1. The column list matches
    ''' classusertype.output(False).
    ''' </summary>
    Public Function addtype(ByRef newtype As classusertype) As Boolean
        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
        newtype.i = Max("usertypes", "i", "") + 1
        Add_To_Table("usertypes", "i,name,active,rights,approval", newtype.output(False))
        DB_Open(False, "", "")
        users.usertype.Add(newtype)
        Return True
    End Function
    ''' <summary>
    ''' Removes the type at userindex from the list and the database, unless any member still uses
    ''' its name. It returns False and changes nothing when the type is in use.
    ''' </summary>
    Public Function removetype(ByVal userindex As Integer) As Boolean
        'remove only if the name is not used
        Dim result As Boolean = False
        Dim id As Integer
        For count As Integer = 0 To users.member.Count - 1
            If users.member(count).usertype = users.usertype(userindex).name Then result = True
        Next
        If result = False Then
            id = users.usertype(userindex).i
            users.usertype.Remove(users.usertype(userindex))
            DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
            Remove_From_Table("usertypes", "i", id.ToString)
            DB_Open(False, "", "")
            Return True
        Else
            Return False
        End If
    End Function
    Public Function removeallusertypes() As Boolean
        users.usertype.Clear()
        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
        Delete_All("usertypes")
        DB_Open(False, "", "")
        Return True
    End Function
    ''' <summary>
    ''' Rebuilds both lists and the settings from the database. Rows 0 and 1 of each table are
    ''' replaced by built-in definitions, whatever is stored in them.
    ''' </summary>
    Public Function loadfromdatabase() As Boolean
        'load records then settings from the database
        Dim width As Integer ' number of fields returned
        Dim temptext As String = ""
        Dim count As Integer
        Dim length As Integer ' number of strings returned
        Dim result As Integer
        Dim ptr As Integer
        ' The buffer holds up to 21 columns and 506 rows.
        Dim tempstring(20, 505) As String
        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
        users.usertype.Clear()
        users.member.Clear()
        ' Column 0 is read as i, and the remaining columns are read by position. The tables must
        ' therefore keep their columns in the order that output writes them, with i first.
        result = Get_Table("usertypes", tempstring, width, length, "i", "*", "")
        If result Then
            count = 0
            Do While count < length
                'name, rights, approval
                Dim user As New classusertype
                user.i = tempstring(0, count)
                ' Type row 0 is named "norights", not "none". Member 0's type "none" then matches
                ' no type, and its rights come out as NONE through the default in rights.
                If count = 0 Then
                    user.name = "norights" : user.rights = enumrights.NONE : user.approval = enumapprovals.NONE
                ElseIf count = 1 Then
                    user.name = "engineer" : user.rights = enumrights.ALL : user.approval = enumapprovals.NONE
                Else
                    user.name = tempstring(1, count)
                    user.rights = Convert.ToByte(tempstring(2, count))
                    user.approval = Convert.ToByte(tempstring(3, count))
                End If
                users.usertype.Add(user)
                count = count + 1
            Loop
        End If

        result = Get_Table("users", tempstring, width, length, "i", "*", "")
        If result Then
            count = 0
            Do While count < length
                Dim user As New classusers.classmember
                user.i = tempstring(0, count)
                If count = 0 Then
                    user.name = "unknown user"
                    user.actualname = "Unknown user"
                    user.pin = ""
                    user.usertype = "none"
                ElseIf count = 1 Then
                    user.name = "engineer"
                    user.actualname = "Engineer"
                    user.pin = "*4191"
                    user.usertype = "engineer"
                    ' The engineer row's stored tag is the only stored value kept for that row.
                    ' save is called with keepdbopen True so the connection opened above stays
                    ' open for the rest of the load.
                    If tempstring(5, count) <> "" Then
                        'engineer tagid loading R&D patch
                        user.dob = DateTime.Now
                        user.lastpinchange = DateTime.Now
                        user.save(True)
                        user.tagid = tempstring(5, count)
                    End If
                Else
                    user.name = tempstring(1, count)
                    user.actualname = tempstring(2, count)
                    user.usertype = tempstring(3, count)
                    user.pin = tempstring(4, count)
                    user.tagid = tempstring(5, count)
                    user.active = tempstring(6, count)
                    Dim pinstring As String = tempstring(7, count)
                    Dim bits As String() = pinstring.Split(vbTab.ToCharArray)
                    ' The array is recreated with 16 slots. An empty field splits into one empty
                    ' string, which is stored in slot 0.
                    ReDim user.prevpins(15)
                    For ptr = 0 To bits.Count - 1
                        user.prevpins(ptr) = bits(ptr)
                    Next
                    ' A blank date becomes the current time; otherwise the text is converted to
                    ' DateTime.
                    If tempstring(8, count) <> "" Then
                        user.dob = tempstring(8, count)
                    Else
                        user.dob = DateTime.Now
                    End If
                    If tempstring(9, count) <> "" Then
                        user.lastpinchange = tempstring(9, count)
                    Else
                        user.lastpinchange = DateTime.Now
                    End If
                    user.failedlogin = tempstring(10, count)
                    user.lockedoutinfo = tempstring(11, count)
                End If
                ' A stored single space is read as no tag.
                If user.tagid = " " Then user.tagid = ""
                ' The administrator's network account is set again from the stored PIN on every
                ' load.
                If user.name = "administrator" Then
                    NTLMSetUserInfo("administrator", user.pin)
                End If
                users.member.Add(user)
                count = count + 1
            Loop
        End If

        ' The protection level and selection type are read as raw bytes. The remaining settings
        ' are loaded in a chain that starts from the selection-type result: after the first failed
        ' read, every later setting keeps its current value.
        result = Get_Text_Generic("value", "config", "lookup='users_protectionlevel'", temptext)
        If result Then users.protectionlevel = Convert.ToByte(temptext)

        result = Get_Text_Generic("value", "config", "lookup='users_selectiontype'", temptext)
        If result Then users.selectiontype = Convert.ToByte(temptext)

        If result Then result = config.Load_Config_Item("users_pinlength", users.pinlength, users.pinlength.ToString)
        If result Then result = config.Load_Config_Item("users_maxage", users.maxage, users.maxage.ToString)
        If result Then result = config.Load_Config_Item("users_rememberlastuser", users.rememberlastuser, users.rememberlastuser.ToString)
        If result Then result = config.Load_Config_Item("users_prohibitrecycling", users.prohibitrecycling, users.prohibitrecycling.ToString)
        If result Then result = config.Load_Config_Item("users_userlockout", users.userlockout, users.userlockout.ToString)
        If result Then result = config.Load_Config_Item("users_fastchange", users.fastchange, users.fastchange.ToString)
        If result Then result = config.Load_Config_Item("users_pinresetonly", users.pinresetonly, users.pinresetonly.ToString)
        If result Then result = config.Load_Config_Item("users_keeploggedin", users.keeploggedin, users.keeploggedin.ToString)
        'default network protection settings
        If result Then result = config.Load_Config_Item("users_netauthserverdomain", users.netauthserverdomain, users.netauthserverdomain)
        If result Then result = config.Load_Config_Item("users_netauthserverip", users.netauthserverip, users.netauthserverip.ToString)
        If result Then result = config.Load_Config_Item("users_netauthsharedpass", users.netauthsharedpass, users.netauthsharedpass)
        DB_Open(False, "", "")
        Return result
    End Function
    ''' <summary>
    ''' Writes each policy and network setting to its lookup row in the config table. The text
    ''' settings are passed as quoted literals and the numeric ones without quotes.
    ''' </summary>
    Public Function savesettingtodatabase() As Boolean
        Dim result As Boolean
        DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
        result = Set_Text_Generic("value", "config", "lookup='users_protectionlevel'", Convert.ToByte(users.protectionlevel).ToString)
        result = Set_Text_Generic("value", "config", "lookup='users_selectiontype'", Convert.ToByte(users.selectiontype).ToString)
        result = Set_Text_Generic("value", "config", "lookup='users_pinlength'", users.pinlength.ToString)
        result = Set_Text_Generic("value", "config", "lookup='users_maxage'", users.maxage.ToString)
        result = Set_Text_Generic("value", "config", "lookup='users_rememberlastuser'", users.rememberlastuser.ToString)
        result = Set_Text_Generic("value", "config", "lookup='users_prohibitrecycling'", users.prohibitrecycling.ToString)
        result = Set_Text_Generic("value", "config", "lookup='users_userlockout'", users.userlockout.ToString)
        result = Set_Text_Generic("value", "config", "lookup='users_fastchange'", users.fastchange.ToString)
        result = Set_Text_Generic("value", "config", "lookup='users_pinresetonly'", users.pinresetonly.ToString)
        result = Set_Text_Generic("value", "config", "lookup='users_keeploggedin'", users.keeploggedin.ToString)
        'default network protection settings
        result = Set_Text_Generic("value", "config", "lookup='users_netauthserverdomain'", "'" + SQL.FormatString(users.netauthserverdomain) + "'")
        result = Set_Text_Generic("value", "config", "lookup='users_netauthserverip'", "'" + users.netauthserverip.ToString + "'")
        result = Set_Text_Generic("value", "config", "lookup='users_netauthsharedpass'", "'" + SQL.FormatString(users.netauthsharedpass) + "'")
        DB_Open(False, "", "")
    End Function
    ''' <summary>
    ''' Fills in the policy fields for the current protectionlevel, stricter at each level. It moves
    ''' from PIN-only to user and PIN to complex password, then adds a 120-day expiry, a ban on the
    ''' last 10 PINs, and lockout after 5 failures. A level that matches no branch leaves the fields
    ''' as they are.
    ''' </summary>
    Public Sub setpresetprotectionlevel()
        If protectionlevel = protectionlevels.basic Then
            selectiontype = selectiontypes.pinonly             'selectiontype
            pinlength = 3                           'pinlength
            keeploggedin = 0                        '  keep logged in for number of mins 0 = disable
            maxage = 0                              '  pass age > maxage then new pass, 0 means disable
            rememberlastuser = 0                    '  enable after logging out user going back on screen will save username shot, in mins
            prohibitrecycling = 0                   '  cant recycle last x user pins
            userlockout = 0                         '  0 = no account disable on failed login
            fastchange = 0                          'Just push in the pin without reentry
            pinresetonly = 0                         'can select the same pin already used
        ElseIf protectionlevel = protectionlevels.low Then
            selectiontype = selectiontypes.pinonly             'selectiontype
            pinlength = 3                           'pinlength
            keeploggedin = 30                        '  keep logged in for number of mins 0 = disable
            maxage = 0                              '  pass age > maxage then new pass, 0 means disable
            rememberlastuser = 0                    '  enable after logging out user going back on screen will save username shot, in mins
            prohibitrecycling = 0                   '  cant recycle last x user pins
            userlockout = 0                         '  0 = no account disable on failed login
            fastchange = 0                          'Just push in the pin without reentry
            pinresetonly = 0                         'can select the same pin already used
        ElseIf protectionlevel = protectionlevels.med Then
            selectiontype = selectiontypes.userpin             'selectiontype
            pinlength = 4                           'pinlength
            keeploggedin = 30                        '  keep logged in for number of mins 0 = disable
            maxage = 0                              '  pass age > maxage then new pass, 0 means disable
            rememberlastuser = 10                    '  enable after logging out user going back on screen will save username shot, in mins
            prohibitrecycling = 0                   '  cant recycle last x user pins
            userlockout = 0                         '  0 = no account disable on failed login
            fastchange = 0                          'Just push in the pin with user entry
            pinresetonly = 0                         'can select the same pin already used
        ElseIf protectionlevel = protectionlevels.high Then
            selectiontype = selectiontypes.userpin             'selectiontype
            pinlength = 4                           'pinlength
            keeploggedin = 0                        '  keep logged in for number of mins 0 = disable
            maxage = 120                              '  pass age > maxage then new pass, 0 means disable
            rememberlastuser = 10                    '  enable after logging out user going back on screen will save username shot, in mins
            prohibitrecycling = 10                   '  cant recycle last x user pins
            userlockout = 5                         '  0 = no account disable on failed login
            fastchange = 1                          'Just push in the pin with user entry
            pinresetonly = 1                         'cant select the same pin already used
        ElseIf protectionlevel = protectionlevels.cfr Then
            selectiontype = selectiontypes.usercomplexpassword             'selectiontype
            pinlength = 8                           'pinlength
            keeploggedin = 0                        '  keep logged in for number of mins 0 = disable
            maxage = 120                              '  pass age > maxage then new pass, 0 means disable
            rememberlastuser = 10                   '  enable after logging out user going back on screen will save username shot, in mins
            prohibitrecycling = 10                   '  cant recycle last x user pins
            userlockout = 5                         '  0 = no account disable on failed login
            fastchange = 1                          'Just push in the pin with user entry
            pinresetonly = 1                         'cant select the same pin already used
        End If
        ' This needs at least three members. For example, with pinlength 4 an administrator PIN of
        ' "0000" forces keeploggedin to 0.
        If member(2).pin = disablingpin() Then keeploggedin = 0
    End Sub
    ''' <summary>
    ''' testpin is a member index, not a PIN. The loop compares member(testpin).pin only with
    ''' indices 2 and 4, skipping 3.
    ''' </summary>
    Public Function checkpinuniqueness(ByVal testpin As Byte, Optional ByVal showcalibpin As Boolean = False) As Boolean
        Dim uniquesofar As Boolean = True
        ' Trace: count 2 is compared unless it is testpin. count 3 is stepped over to 4, 4 is
        ' compared, and then 5 ends the loop.
        Dim count As Byte = 2 'start with user 2
        Do
            If count = 3 Then count = count + 1
            If count <> testpin Then
                If users.member(count).pin = users.member(testpin).pin Then
                    uniquesofar = False
                End If
            End If
            count = count + 1
        Loop While count <= 4
        Return uniquesofar
    End Function
    ''' <summary>
    ''' Returns the first member whose PIN equals the one given and that is active or locked out. It
    ''' returns 0 when none matches, which is the same as the unknown user's index.
    ''' </summary>
    Public Function find(ByVal pin As String, Optional ByVal cfrenabled As Boolean = False) As Integer
        'loop to look for matching pin
        '   return a new pointer
        For index As Integer = 0 To member.Count - 1
            ' Index 3 is the calibrator slot created by initialisemembers.
            If index = 3 And Not (cfrenabled) Then Continue For 'cant find the calibration user if not in cfr mode
            If member(index).pin = pin Then
                If users.member(index).active Then
                    Return index
                Else
                    'return user if user is locked out
                    If (users.userlockout > 0) And users.member(index).failedlogin >= users.userlockout Then Return index
                End If
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' No early exit, so a repeated name returns the last index that holds it. It returns -1 when
    ''' none matches, and it ignores whether the member is active.
    ''' </summary>
    Public Function findname(ByVal name As String, Optional ByVal cfrenabled As Boolean = False) As Integer
        'loop to look for matching name
        '   return a new pointer
        Dim index As Integer = -1
        For count As Integer = 0 To member.Count - 1
            If count = 3 And Not (cfrenabled) Then Continue For 'cant find the calibration user if not in cfr mode
            If member(count).name = name Then
                index = count
            End If
        Next
        Return index
    End Function
    ''' <summary>
    ''' Works like findname but on actualname: the last match wins, -1 means none, and index 3 is
    ''' skipped unless cfrenabled.
    ''' </summary>
    Public Function findactual(ByVal actualname As String, Optional ByVal cfrenabled As Boolean = False) As Integer
        'loop to look for matching actual name
        '   return a new pointer
        Dim index As Integer = -1

        For count As Integer = 0 To member.Count - 1
            If count = 3 And Not (cfrenabled) Then Continue For ' cant find the calibration user if not in cfr mode
            If member(count).actualname = actualname Then
                index = count
            End If
        Next
        Return index
    End Function
    ''' <summary>
    ''' Asks for a new PIN for the member at userindex and applies the uniqueness and history rules.
    ''' On acceptance it moves the old PIN into the history, saves, and shows a message. It returns
    ''' True (255) only when the PIN was changed. Cancelling inside enterpin returns False with no
    ''' message.
    ''' </summary>
    Public Function changepin(ByRef userindex As Integer, Optional ByVal showpinchanged As Boolean = False) As Boolean
        Dim enteredpin As String
        Dim count As Byte
        Dim tempstring As String
        Dim result As Byte = 0
        enteredpin = ""
        Dim displaystring As String = lang.names(59)
        ' The modes above userpin use text passwords, so the prompt uses the password wording.
        If selectiontype > selectiontypes.userpin Then displaystring = lang.names(414)
        If enterpin(enteredpin, userindex, displaystring, False) Then
            If selectiontype = selectiontypes.pinonly Then
                ' In pinonly mode a PIN is what identifies a user, so a PIN held by any other
                ' member is refused.
                If duplicatepin(enteredpin, userindex) = 0 Then
                    result = 255 ' a password gets entered
                Else
                    tempstring = msgpopup.showdialog(lang.dialogs(9), lang.dialogs(5), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False) 'reject new pass
                    result = 0 ' don't change a password
                End If
            Else
                result = 255
            End If
            If result Then
                ' This branch does nothing, so the administrator (index 2) choosing the disabling
                ' PIN skips the history checks while result stays set.
                If prohibitrecycling And userindex = 2 And enteredpin = disablingpin() Then
                    'the user cant disable protection on a user-based protection level

                ElseIf prohibitrecycling Then
                    'else if prohibit recycling, need to reject recently used pins
                    count = 0
                    ' For example, with prohibitrecycling 10, slots 0 to 9 are checked. The loop
                    ' stops as soon as one match clears result.
                    Do While count < prohibitrecycling And result
                        If users.member(userindex).prevpins(count) = enteredpin Then
                            result = 0 ' dont change a password
                        End If
                        count = count + 1
                    Loop
                    ' The current PIN also counts as recently used.
                    If member(userindex).pin = enteredpin Then result = 0 ' dont change a password
                End If
            End If
            If result Then
                'change password only if enter returned 1 again

                If member(userindex).pin <> "" Then
                    ' This shifts the history from the end: 14←13, and so on down to 1←0. Nothing
                    ' is overwritten before it is copied, and the old slot 14 falls off. A blank
                    ' current PIN is not put into the history.
                    count = 1
                    Do
                        member(userindex).prevpins(15 - count) = member(userindex).prevpins(14 - count)
                        count = count + 1
                    Loop While count <= 14
                    member(userindex).prevpins(0) = member(userindex).pin
                End If

                'enable keep logged in when the disabling pin of user 2 is changed
                If userindex = 2 And member(userindex).pin = disablingpin() And enteredpin <> disablingpin() And protectionlevel Then
                    keeploggedin = 30
                    savesettingtodatabase()
                End If

                member(userindex).pin = enteredpin
                ' Resetting lastpinchange restarts the expiry period, and resetting failedlogin
                ' clears progress toward lockout.
                member(userindex).lastpinchange = DateTime.Now
                member(userindex).failedlogin = 0
                member(userindex).save()
                syslog.add(classsyslog.types.usersetup, "User " + member(userindex).name + " PIN changed.")
                ' Which message appears for the all-zeros PIN depends on the index: 4, 2 or 3.
                ' Other indices get no message.
                If member(userindex).pin = disablingpin() Then
                    If userindex = 4 Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(124) + lang.dialogs(126), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False)
                    ElseIf userindex = 2 Then ' pass disabling OK for user index 2
                        'password disabled
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(124) + lang.dialogs(125), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False)
                    ElseIf userindex = 3 Then
                        'calibration information
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(124) + lang.dialogs(297), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False)
                    End If
                ElseIf showpinchanged Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(633), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False)
                End If
            Else
                ' This shows only when the duplicate or history checks refused the new PIN.
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(199, 2), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False) ' pass not changed

            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Applies an edited copy of the member at memberindex. It always returns True, even when
    ''' nothing differed.
    ''' </summary>
    Public Function edit(ByRef newmember As classusers.classmember, ByVal memberindex As Integer) As Boolean
        'if users are the same then exit with no action
        If newmember.different(member(memberindex)) Then
            ' The row is matched on the list member's i, which is read before copycontents
            ' overwrites it with the copy's i.
            DB_Open(True, "\SDMemory\ADP400\Databases\CONFIG.SDF", "<db-password>")
            Edit_Table("users", newmember.output(True), "i=" + member(memberindex).i.ToString)
            DB_Open(False, "", "")
            ' The existing list object is updated in place, so references held elsewhere, such as
            ' loggedinuser's result, see the change.
            newmember.copycontents(member(memberindex))
        End If
        Return True
    End Function
    ''' <summary>
    ''' Asks for a PIN or password and then asks for it again to confirm. entered is set, and the
    ''' return is -1, only when both entries match. Otherwise the return is 0 and entered is left
    ''' alone. The inner loop repeats the first entry, for example after a duplicate PIN the user
    ''' chose to retry. The outer loop repeats the whole sequence until notquit is set.
    ''' </summary>
    Public Function enterpin(ByRef entered As String, ByVal ignoreuser As Integer, ByRef title As String, Optional ByVal showchange As Boolean = False) As Integer
        'this function enters a pin
        'It checks if pin is unique
        'confirm the pin
        'stores the confirmed pin in the calling function

        ' result = 0 if quit at any time

        Dim pass2 As String
        ' uniquestatus -1 means go on and 0 means stop this pass. option_validpin 0 ends the inner
        ' loop. notquit True ends the outer loop.
        Dim uniquestatus As Integer
        Dim searcheduser As Integer
        Dim notquit As Boolean
        Dim popupresult As Integer
        Dim option_validpin As Integer
        ' Trailing spaces are kept so they count as part of a password. The alphain settings
        ' changed in this method are restored at the end.
        alphain.trimtrailingspaces = False

        Do

            enterpin = 0 ' default option if cancelled return 0
            option_validpin = -1
            uniquestatus = -1
            notquit = False
            Dim passfirst As String = ""
            While option_validpin <> 0

                ' pinonly and userpin use the numeric PIN form, and every later mode uses alphain
                ' text entry.
                If selectiontype <= selectiontypes.userpin Then
                    frm_UIPasswordEntry.title = title
                    frm_UIPasswordEntry.pinlen = users.pinlength
                    frm_UIPasswordEntry.caption = lang.dialogs(123)
                    frm_UIPasswordEntry.allowoverride = False
                    frm_UIPasswordEntry.allowrfid = False
                    frm_UIPasswordEntry.showchange = showchange
                    frm_UIPasswordEntry.ShowDialog()
                    passfirst = frm_UIPasswordEntry.enteredpin
                    If frm_UIPasswordEntry.result <> passwordentryresult.enter Then
                        uniquestatus = 0
                        notquit = True
                    End If
                Else 'greater than pin so select classalphain 
                    'entry loop (for complex password)
                    Do
                        'password entry loop
                        alphain.title = title
                        alphain.maxtextlen = 24
                        If protectionlevel = protectionlevels.cfr Then
                            alphain.entrytype = classalphain.enumentrytypes.hide
                        Else
                            alphain.entrytype = classalphain.enumentrytypes.reveallastchr
                        End If
                        alphain.caption = lang.names(416) + ":"  'pass is label 1 for password
                        alphain.allowrfid = False
                        alphain.lcase = True
                        alphain.allowcase = True
                        alphain.showchange = showchange
                        alphain.text = ""

                        alphain.showdialog()
                        ' The prompt repeats until the user quits or enters at least pinlength
                        ' characters. Each entry that is too short shows the minimum length.
                        If alphain.action = classalphain.alphainaction.enter And alphain.text.Length < pinlength Then
                            Dim strb As New Text.StringBuilder
                            strb.AppendFormat(lang.dialogsnext(631, 1), {pinlength.ToString})
                            msgpopup.showdialog(alphain.title, strb.ToString, lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 5, False, False, False, False, False, False, False)
                        End If
                    Loop While Not ((alphain.action = classalphain.alphainaction.enter And alphain.text.Length >= pinlength) Or alphain.action = classalphain.alphainaction.quit)

                    'check entry if loop existing due to quit action then action quit
                    If alphain.action <> classalphain.alphainaction.enter Then
                        uniquestatus = 0
                        notquit = True
                    Else
                        passfirst = alphain.text
                        ' A password that fails the complexity rules sets uniquestatus 0 without
                        ' notquit, so the inner loop ends and the outer loop asks again from the
                        ' start.
                        If selectiontype = selectiontypes.usercomplexpassword Then
                            If Not ispasswordcomplex(passfirst) Then
                                msgpopup.showdialog(alphain.title, lang.dialogsnext(634, 2), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 5, False, False, False, False, False, False, False)
                                uniquestatus = 0
                            End If
                        ElseIf selectiontype = selectiontypes.userpassword Then
                            If passfirst.Length < users.pinlength Then
                                Dim strb As New Text.StringBuilder
                                strb.AppendFormat(lang.dialogsnext(631, 1), {pinlength.ToString})
                                msgpopup.showdialog(alphain.title, strb.ToString, lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 5, False, False, False, False, False, False, False)
                                uniquestatus = 0
                            End If
                        End If
                    End If

                End If

                ' In pinonly mode a popup result of 8 asks for another PIN. Any other result gives
                ' up with notquit set.
                If uniquestatus Then
                    If selectiontype = selectiontypes.pinonly Then
                        searcheduser = duplicatepin(passfirst, ignoreuser)

                        If searcheduser Then
                            'pin rejected due to matching pin with existing user
                            popupresult = msgpopup.showdialog(lang.dialogs(9), lang.dialogs(5), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False) 'reject new pass
                            If popupresult = 8 Then
                                'allow user to enter another pin
                                option_validpin = -1
                            Else
                                option_validpin = 0
                                uniquestatus = 0
                                notquit = True
                            End If
                        Else
                            option_validpin = 0
                            uniquestatus = -1
                        End If
                    Else
                        'accept a valid pin if not pin only
                        option_validpin = 0
                        uniquestatus = -1
                    End If
                Else
                    option_validpin = 0
                    uniquestatus = 0
                End If

            End While

            ' The second entry uses the same kind of form as the first. Quitting it ends the
            ' method with 0.
            If uniquestatus Then
                'change password only if enter returned 1 again
                If selectiontype <= selectiontypes.userpin Then
                    frm_UIPasswordEntry.caption = lang.names(84)
                    frm_UIPasswordEntry.ShowDialog()
                    pass2 = frm_UIPasswordEntry.enteredpin
                    If frm_UIPasswordEntry.result <> passwordentryresult.enter Then
                        uniquestatus = 0
                        notquit = True
                    End If
                Else
                    alphain.caption = lang.names(417) + ":"  'relabel for pass confirm
                    alphain.text = ""
                    alphain.showdialog()
                    pass2 = alphain.text
                    If alphain.action <> classalphain.alphainaction.enter Then
                        uniquestatus = 0
                        notquit = True
                    End If
                End If

                If uniquestatus Then
                    ' For example, "1234" followed by "1243" brings up the mismatch popup. A
                    ' result of 8 starts over, and anything else gives up.
                    If passfirst = pass2 Then
                        entered = pass2
                        notquit = True
                        enterpin = -1
                    Else
                        'popup reject message for not matching before reentering pin via while loop
                        If msgpopup.showdialog(lang.dialogs(9), lang.dialogs(6), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 5, False, False, False, False, False, False, False) <> 8 Then notquit = True
                        enterpin = 0
                    End If
                End If
            Else
                'failed first password entry, allow reentry via while loop
                enterpin = 0
            End If
        Loop While notquit = False
        ' These shared alphain settings go back to their usual values for other prompts.
        alphain.allowcase = False
        alphain.trimtrailingspaces = True
        alphain.entrytype = classalphain.enumentrytypes.show

    End Function
    ''' <summary>
    ''' These characters are the ones ispasswordcomplex accepts as special.
    ''' </summary>
    Public Function complexcharacters() As String
        Return ";,./<>#@*+?-%£$=_!:""'(){}[]^&:"
    End Function
    ''' <summary>
    ''' A password passes when it has at least pinlength characters and at least one each of ASCII
    ''' uppercase, ASCII lowercase, a digit, and a character from complexcharacters. For example,
    ''' with pinlength 8, "Abc12345" fails for lack of a special character and "Abc1234!" passes.
    ''' Other characters are allowed but do not count toward any class.
    ''' </summary>
    Public Function ispasswordcomplex(ByVal password As String) As Boolean
        Dim result As Boolean = True
        Dim special As String = complexcharacters()
        If password.Length < pinlength Then
            result = False
        End If
        If result Then
            Dim chr As String
            Dim uppercase, lowercase, numeric, extra As Boolean
            uppercase = False
            lowercase = False
            numeric = False
            extra = False
            For count As Integer = 0 To password.Length - 1
                chr = password.Substring(count, 1)
                If Asc(chr) >= 65 And Asc(chr) <= 90 Then
                    uppercase = True
                ElseIf Asc(chr) >= 97 And Asc(chr) <= 122 Then
                    lowercase = True
                ElseIf Asc(chr) >= 48 And Asc(chr) <= 57 Then
                    numeric = True
                ElseIf special.Contains(chr) Then
                    extra = True
                End If
            Next
            result = lowercase And uppercase And numeric And extra
        End If
        Return result
    End Function
    ''' <summary>
    ''' Starts at index 1, so the unknown user's blank PIN never counts as a duplicate. Inactive
    ''' members and the engineer are still compared. Passing member.Count as ignoreuser, as
    ''' createnewuser does, leaves no member out.
    ''' </summary>
    Public Function duplicatepin(ByVal newpin As String, ByVal ignoreuser As Integer) As Integer
        'this function checks to see if a new password (to be defined) is the same as an old one
        ' for each user so far defined to make it unique.

        'it returns 0 if passwords are unique (user 0 with null pin is ignored)
        'It returns -1 if a duplicate password is found

        Dim count As Integer
        Dim duplicateresult As Integer = 0
        For count = 1 To member.Count - 1
            If newpin = member(count).pin And count <> ignoreuser Then
                duplicateresult = -1
            End If
        Next
        Return duplicateresult
    End Function
    ''' <summary>
    ''' Unlike duplicatepin, this starts at index 0, so "unknown user" is also a taken name.
    ''' </summary>
    Public Function duplicatename(ByVal newname As String, ByVal ignoreuser As Integer) As Integer
        'this function checks to see if a new username is the same as an old 

        'it returns 0 if names are unique
        'It returns -1 if a duplicate name is found

        Dim count As Integer
        Dim duplicateresult As Integer = 0
        For count = 0 To member.Count - 1
            If newname = member(count).name And count <> ignoreuser Then
                duplicateresult = -1
            End If
        Next
        Return duplicateresult
    End Function
    ''' <summary>
    ''' The same check as duplicatename, on actualname.
    ''' </summary>
    Public Function duplicateactualname(ByVal newname As String, ByVal ignoreuser As Integer) As Integer
        'this function checks to see if a new actual name is the same as an old 

        'it returns 0 if names are unique
        'It returns -1 if a duplicate name is found

        Dim count As Integer
        Dim duplicateresult As Integer = 0
        For count = 0 To member.Count - 1
            If newname = member(count).actualname And count <> ignoreuser Then
                duplicateresult = -1
            End If
        Next
        Return duplicateresult
    End Function
    ''' <summary>
    ''' Uses 255 rather than -1 for a duplicate, because the result is a Byte.
    ''' </summary>
    Public Function duplicateusertypename(ByVal newname As String, ByVal ignoreuser As Integer) As Integer
        'this function checks to see if a new user type name is the same as an old 

        'it returns 0 if names are unique
        'It returns 255 if a duplicate name is found

        Dim count As Byte = 0
        Dim duplicateresult As Byte = 0
        Do While count < usertype.Count
            If newname = usertype(count).name And count <> ignoreuser Then
                duplicateresult = 255
            End If
            count = count + 1
        Loop
        Return duplicateresult
    End Function
    ''' <summary>
    ''' Draws a centred message box for the login state. The box holds a user icon and text, and
    ''' drawing is followed by a one-second pause. Both named messages take the name at the current
    ''' loggedin index.
    ''' </summary>
    Public Sub drawlogged(ByRef g As Graphics, ByVal loggedin As drawlogged_result)
        Dim containerstring As Text.StringBuilder = New Text.StringBuilder
        If loggedin = drawlogged_result.loggedin Then
            containerstring.AppendFormat(lang.dialogs(163), {member(users.loggedin).name})
        ElseIf loggedin = drawlogged_result.loggedout Then
            containerstring.AppendFormat(lang.dialogs(162), {member(users.loggedin).name})
        Else
            containerstring.Append(lang.dialogs(159))
        End If
        Dim stringsize As SizeF = g.MeasureString(containerstring.ToString, stdfont)
        ' 30 pixels are added for the 14-pixel icon and its spacing. For example, a 200×16 message
        ' gives a box 238 wide, starting 119 pixels left of centre.
        stringsize.Width = stringsize.Width + 30
        g.FillRectangle(stdinvbrush, CType(screenwidth / 2 - stringsize.Width / 2 - 4, Integer), CType(screenheight / 2 - stringsize.Height / 2 - 4, Integer), CType(stringsize.Width + 8, Integer), CType(stringsize.Height + 8, Integer))
        g.DrawRectangle(stdpen, CType(screenwidth / 2 - stringsize.Width / 2 - 4, Integer), CType(screenheight / 2 - stringsize.Height / 2 - 4, Integer), CType(stringsize.Width + 8, Integer), CType(stringsize.Height + 8, Integer))
        ' The icon's vertical offset in the sprite sheet depends on the background colour.
        Dim sourcerect As New Rectangle(0, loginiconoffset(backgroundcolour), 14, 20)
        Dim scaledrect As New Rectangle(CType(screenwidth / 2 - stringsize.Width / 2 + 2, Integer), CType(screenheight / 2 - stringsize.Height / 2 + 3, Integer), 14, 20)
        g.DrawImage(My.Resources.bm_usericons, scaledrect, sourcerect, GraphicsUnit.Pixel)
        g.DrawString(containerstring.ToString, stdfont, stdbrushblack, CType(screenwidth / 2 - stringsize.Width / 2 + 26, Single), CType(screenheight / 2 - stringsize.Height / 2, Single))
        DozeMS(1000)
    End Sub
    ''' <summary>
    ''' For example, pinlength 4 gives "0000". Network authorisation returns "".
    ''' </summary>
    Public Function disablingpin() As String
        Dim result As String = New String("0"c, users.pinlength)
        If selectiontype = selectiontypes.networkauthorisation Then result = ""
        Return result
    End Function
    ''' <summary>
    ''' True when the administrator slot (index 2) holds the disabling PIN.
    ''' </summary>
    Public Function pinsdisabled() As Boolean
        'a function for checking if the user protection mode has been enabled.
        'if true then the system can negoiate the extra user selection screen else proceed via the dip switch selection of users
        If member.Count >= 2 Then
            Return member(2).pin = disablingpin()
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sets foundat to the matching member's index plus 1 and returns True when a tag is found. The
    ''' last matching member wins, and an inactive member counts only when ignoreinactive is False
    ''' or it is locked out. While the engineer (index 1) has no tag, a tag from the built-in list
    ''' gives foundat 2, which is what the loop would give for index 1, and sets
    ''' factoryengineerloggedin.
    ''' </summary>
    Public Function findtagid(ByVal testtagid As String, ByRef foundat As Integer, Optional ByVal ignoreinactive As Boolean = True) As Boolean
        Dim count As Integer
        Dim enginnersuser() As String
        ReDim enginnersuser(30)
        enginnersuser(0) = "001547634C"
        enginnersuser(1) = "001547634E"
        enginnersuser(2) = "001547635B"
        enginnersuser(3) = "0015476365"
        enginnersuser(4) = "001547637A"
        enginnersuser(5) = "0015476352"
        enginnersuser(6) = "0015476354"
        enginnersuser(7) = "0015476366"
        enginnersuser(8) = "0015476343"
        enginnersuser(9) = "0015476374"
        enginnersuser(10) = "0015476373"
        enginnersuser(11) = "0F00B3C990"
        enginnersuser(12) = "0015476361"
        enginnersuser(13) = "0015476383"
        enginnersuser(14) = "001547636B"
        enginnersuser(15) = "001547636C"
        enginnersuser(16) = "05004671B9"
        enginnersuser(17) = "050047A7E7"
        enginnersuser(18) = "06008DBCA8"
        enginnersuser(19) = "0500478E92"
        enginnersuser(20) = "06008DBEB1"
        enginnersuser(21) = "05004671CA"
        enginnersuser(22) = "3A0027A2D5"
        enginnersuser(23) = "39008F8DB1"
        enginnersuser(24) = "0200265FB1"
        enginnersuser(25) = "0100B2A388"
        enginnersuser(26) = "020026A96E"
        enginnersuser(27) = "020026E18D"
        enginnersuser(28) = "0100841827"
        enginnersuser(29) = "010084183E"
        enginnersuser(30) = "02002718B8"
        foundat = -1
        If member(1).tagid = "" AndAlso enginnersuser.Contains(testtagid) Then
            foundat = 2
            factoryengineerloggedin = True
        Else
            For count = 0 To member.Count - 1
                If member(count).tagid = testtagid Then
                    If ignoreinactive = False Or member(count).active Then
                        foundat = count + 1
                    Else
                        If (userlockout > 0) And (member(count).failedlogin >= userlockout) Then foundat = count + 1
                    End If
                End If
            Next
        End If
        ' Any value from 0 up counts as found, and every match gives at least 1.
        Return foundat >= 0
    End Function

    ''' <summary>
    ''' Lets the user pick a type from position 2 onward, leaving out the first two types. It stores
    ''' the chosen name in user.usertype and returns True only when a type was selected.
    ''' </summary>
    Public Function selectusertype(ByRef user As classmember, ByVal defaultoption As Boolean) As Boolean
        'This function asks the user to select the user type by indexing from 2 to last user type
        'user types are administrator,calibrator,operator etc
        Dim typeindex As Integer
        ' There is one button for each type from index 2 on.
        Dim buttonnames(users.usertype.Count - 3) As String
        ' This is a position in buttonnames, not in usertype. With the five default types,
        ' position 2 is "operator", the default that is highlighted.
        typeindex = 2  'default option only
        For count As Integer = 2 To usertype.Count - 1
            buttonnames(count - 2) = usertype(count).name
            If Not defaultoption Then
                If usertype(count).name = user.usertype Then typeindex = count - 2 'find pointer
            End If
        Next
        alist.autolistfromarray(typeindex, lang.names(395), buttonnames, False) 'buttonnames start at 2
        ' The name stored is the one at the position the list left in typeindex.
        If alist.action = classalist.actionresult.selected Then user.usertype = buttonnames(typeindex)
        Return alist.action = classalist.actionresult.selected
    End Function
    ''' <summary>
    ''' Runs the SERVICES command to refresh the FTP service and waits for it to exit, so the
    ''' updated network accounts are in place before the caller goes on.
    ''' </summary>
    Public Function refreshftpservice() As Boolean
        Dim deletefile As Process
        deletefile = Process.Start("SERVICES", "REFRESH FTP0:")
        deletefile.WaitForExit()
        deletefile.Close()
    End Function
    ''' <summary>
    ''' Like copysettings, but it also copies the network settings.
    ''' </summary>
    Public Sub copyprotectionsettings(ByRef destination As classusers)
        destination.protectionlevel = Me.protectionlevel
        destination.selectiontype = Me.selectiontype
        destination.pinlength = Me.pinlength
        destination.keeploggedin = Me.keeploggedin
        destination.maxage = Me.maxage
        destination.rememberlastuser = Me.rememberlastuser
        destination.prohibitrecycling = Me.prohibitrecycling
        destination.userlockout = Me.userlockout
        destination.fastchange = Me.fastchange
        destination.pinresetonly = Me.pinresetonly
        'default network protection settings
        destination.netauthserverdomain = Me.netauthserverdomain
        ' A new address is built from the bytes, so the destination gets its own IPAddress object.
        destination.netauthserverip = New System.Net.IPAddress(Me.netauthserverip.GetAddressBytes)
        destination.netauthsharedpass = Me.netauthsharedpass
    End Sub
    ''' <summary>
    ''' protectionlevel is not compared. The network fields are compared only when their flags are
    ''' set, and the IP addresses are compared by their text form.
    ''' </summary>
    Public Function protectionsettingsdifferent(ByRef comparedto As classusers, ByRef checksettings As Boolean, Optional ByRef checknetauthdomain As Boolean = False, Optional ByRef checknetauthserverip As Boolean = False, Optional ByRef checknetauthpass As Boolean = False) As Boolean

        Dim result As Boolean = False
        If checksettings Then
            If comparedto.selectiontype <> selectiontype Then result = True
            If comparedto.pinlength <> pinlength Then result = True
            If comparedto.keeploggedin <> keeploggedin Then result = True
            If comparedto.maxage <> maxage Then result = True
            If comparedto.rememberlastuser <> rememberlastuser Then result = True
            If comparedto.prohibitrecycling <> prohibitrecycling Then result = True
            ' The lockout count is ignored while this instance uses network authorisation.
            If selectiontype <> selectiontypes.networkauthorisation Then
                If comparedto.userlockout <> userlockout Then result = True
            End If
            If comparedto.fastchange <> fastchange Then result = True
            If comparedto.pinresetonly <> pinresetonly Then result = True
        End If
        If checknetauthdomain And comparedto.netauthserverdomain <> netauthserverdomain Then result = True
        If checknetauthserverip And comparedto.netauthserverip.ToString <> netauthserverip.ToString Then result = True
        If checknetauthpass And comparedto.netauthsharedpass <> netauthsharedpass Then result = True

        Return result
    End Function
    ''' <summary>
    ''' Index 0 returns the unknown user entry.
    ''' </summary>
    Public Function loggedinuser() As classmember
        Return member(loggedin)
    End Function
    ''' <summary>
    ''' Unlike findactual, this returns the first match and does not skip index 3.
    ''' </summary>
    Public Function findactualname(ByVal actualname As String) As Integer
        'loop to look for matching actual user name
        '   return a new pointer
        For index As Integer = 0 To member.Count - 1
            If member(index).actualname = actualname Then Return index
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Makes userindex the current user. Only a nonzero index updates the time and lastloggedin.
    ''' The new user's failure count is cleared in memory only. In cfr mode a login is logged when
    ''' the user actually changes and is not the unknown user.
    ''' </summary>
    Public Sub loginuser(ByVal userindex As Integer, Optional ByVal authorisedusing As String = "")
        Dim previousloggedin As Byte = CByte(loggedin)
        loggedin = userindex
        If users.loggedin Then
            users.timeloggedin = DateTime.Now
            users.lastloggedin = users.loggedin
        End If
        ' This also runs for index 0, resetting the unknown user's count.
        member(users.loggedin).failedlogin = 0
        If users.loggedin = previousloggedin Or users.loggedin = 0 Then
            'no logging activity if unknown user or user is the same as that logged already
        Else
            If protectionlevel = protectionlevels.cfr Then
                syslog.add(classsyslog.types.userchange, users.loggedinuser.name, "User logged in." + authorisedusing)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Does nothing when nobody is logged in. Otherwise it logs the logout in cfr mode, stamps the
    ''' time, keeps the user in lastloggedin, and sets loggedin to 0.
    ''' </summary>
    Public Sub logoutuser()
        If users.loggedin Then
            If users.protectionlevel = protectionlevels.cfr Then
                syslog.add(classsyslog.types.userchange, users.loggedinuser.name, "User logged out.")
            End If
            users.timeloggedin = DateTime.Now
            users.lastloggedin = users.loggedin
            users.loggedin = 0
        End If
    End Sub
    ''' <summary>
    ''' Fills newuser through dialogs: the login name, the full name, a PIN (below cfr and outside
    ''' network authorisation), and the type. In high protection or above it can also ask for the
    ''' CFR confirmation. It returns True only when every step succeeded. It does not add the user;
    ''' the caller does that, for example through add.
    ''' </summary>
    Public Function createnewuser(ByRef newuser As classmember, ByVal showcfrwarning As Boolean, ByVal checkduplicate As Boolean, Optional ByVal setusertype As String = "") As Boolean
        Dim validuser As Boolean = True

        alphain.title = lang.names(165)
        alphain.caption = lang.names(160) + ":"
        alphain.lcase = True
        alphain.allowcase = False
        alphain.maxtextlen = 24
        ' Both names need 5 to 24 characters. mintextlen is reset to -1 afterwards because alphain
        ' is shared.
        alphain.mintextlen = 5
        alphain.text = ""
        alphain.showdialog()
        alphain.mintextlen = -1
        If alphain.action = classalphain.alphainaction.quit Then validuser = False
        If validuser Then
            ' Passing member.Count as ignoreuser compares against every existing member.
            ' checkduplicate False skips the check.
            If users.duplicatename(alphain.text, users.member.Count) = 0 Or Not checkduplicate Then
                newuser.name = alphain.text
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefs(1) + ",,,", 6, False, False, False, False, False, False, False) 'reject message used  "duplicated username"
                validuser = False
            End If
        End If

        If validuser Then
            alphain.title = lang.names(165)
            alphain.caption = lang.names(396) + ":"   'actual name prompt
            alphain.maxtextlen = 24
            alphain.mintextlen = 5
            alphain.allowcase = True
            alphain.text = ""
            alphain.showdialog()
            alphain.allowcase = False
            alphain.mintextlen = -1
            If alphain.action = classalphain.alphainaction.quit Then validuser = False
        End If

        If validuser Then
            If users.duplicateactualname(alphain.text, users.member.Count) = 0 Or Not checkduplicate Then
                newuser.actualname = alphain.text
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefs(16), 6, False, False, False, False, False, False, False) 'reject message used  "duplicated actual name"
                validuser = False
            End If
        End If

        ' In cfr and network modes no PIN is asked for here, so the PIN stays blank. login then
        ' asks for one at the first login, except under network authorisation.
        If validuser And users.protectionlevel < protectionlevels.cfr And users.selectiontype <> selectiontypes.networkauthorisation Then
            validuser = users.enterpin(newuser.pin, users.member.Count, lang.names(165), False) 'enter a unique pin
        End If

        ' A caller that passes setusertype skips the dialog and gets that type directly.
        If validuser And setusertype = "" Then
            validuser = users.selectusertype(newuser, True)
        Else
            newuser.usertype = setusertype
        End If

        ' The confirmation dialog must return Yes for the user to be accepted.
        If showcfrwarning And validuser And users.protectionlevel >= protectionlevels.high Then
            MenuSetupUsersCFRReview.username = newuser.name
            MenuSetupUsersCFRReview.actname = newuser.actualname
            If MenuSetupUsersCFRReview.ShowDialog <> DialogResult.Yes Then
                validuser = False
            End If
        End If

        Return validuser

    End Function
#End Region
#Region "Globals"
    ''' <summary>
    ''' The levels are numbered 0 to 4 in order of strictness. The less-than and at-least
    ''' comparisons elsewhere depend on this order.
    ''' </summary>
    Public Enum protectionlevels As Byte
        basic
        low
        med
        high
        cfr
        ' Names the callers compare with: from enhanced (= administrator) on the CFR review runs
        ' and PINs are hidden; below operator the zero key is on A and users can be deleted.
        enhanced = high
        administrator = high
        [operator] = cfr
        operator_ = cfr
        ' Also read as the index of the user type that must keep one active member: administrator.
        networkauthorisation = 2
    End Enum
    ''' <summary>
    ''' The order matters: enterpin uses numeric PIN entry for values up to userpin and text entry
    ''' above it, and login treats 0 as the name-less pinonly mode.
    ''' </summary>
    Public Enum selectiontypes As Byte
        pinonly
        userpin
        userpassword
        usercomplexpassword
        networkauthorisation
        pinauth = networkauthorisation
    End Enum
#End Region
End Class
