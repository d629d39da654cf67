Partial Module colourandconnect


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
    'this class provides a single interface to the windows login
    'this class takes care of sending ntlm passwords (CIFS) and refreshing the ftp services
    Partial Public Class classUserAuthenticator
        ''' <summary>
        ''' Result codes: the negative values mark outcomes where no proper check was made (unknown,
        ''' server not operational, plain failure), while 0 and 1 record that a test actually ran
        ''' and then failed or passed.
        ''' </summary>
        Public Enum enumUserAuthenticateResult
            unknown = -3
            servernotoperational = -2
            failed = -1
            testedandfailed = 0
            testedandpassed = 1
        End Enum


        '######################################################################################################################################################################
        'encrypts the current password and stores it in memory cache
        '######################################################################################################################################################################
        Function updatecachedpassword(ByVal username As String, ByRef password As String) As Boolean
            Dim usernamecrypt, passwordcrypt As String
            Dim passwordread As String = ""
            ' One timestamp is taken up front so that a newly inserted row gets identical created
            ' and updated values.
            Dim gmtnow As Date = Now

            ' The same shared key encrypts every username here and in the other methods, and each
            ' lookup matches the encrypted username text in the WHERE clause, so lookups rely on
            ' EncryptData returning identical text for identical input.
            Dim encrypter As New modEncryptTripleDES.classSimple3Des(globals.users.netauthsharedpass)
            usernamecrypt = encrypter.EncryptData(username)
            passwordcrypt = encrypter.EncryptData(password)
            ' Passing False keeps the database open after the lookup so the update or insert below
            ' runs on the same connection; the close at the end of the function releases it. A
            ' True result means a row already exists and passwordread holds its decrypted
            ' password.
            updatecachedpassword = getcachedpassword(username, passwordread, False)
            If updatecachedpassword Then
                ' The row is rewritten only when the password actually differs, so repeated logins
                ' with an unchanged password leave the updated time untouched.
                If Not password = passwordread Then
                    updatecachedpassword = SQL.Set_Text_Generic("password", "passwordcache", "username='" & usernamecrypt & "'", "'" & passwordcrypt & "'")
                    'record updated time in the passwordcache
                    If updatecachedpassword Then updatecachedpassword = SQL.Set_Text_Generic("updated", "passwordcache", "username='" & usernamecrypt & "'", "'" & gmtnow.ToString() & "'")
                End If
            Else
                ' No cached row was found, so a new row is inserted with created and updated set
                ' to the same moment.
                updatecachedpassword = SQL.Add_To_Table("passwordcache", "username,password,created,updated", "'" & usernamecrypt & "','" & passwordcrypt & "','" & gmtnow.ToString() & "','" & gmtnow.ToString() & "'")
            End If

            'if any changed to windows credentuals on the CIFs server
            Dim usertoupdate As Integer = globals.users.findname(username, False)
            ' The CIFS and FTP refresh runs whatever the database outcome was and never alters the
            ' returned value; it needs a found user (index above zero), active equal to 1 and the
            ' DATA bit set in rights.
            If (usertoupdate > 0) Then
                If globals.users.member(usertoupdate).active = 1 Then
                    If ((globals.users.member(usertoupdate).rights() And classusers.enumrights.DATA)) Then
                        'add user data for CIFS
                        NTLMSetUserInfo(username, password)
                        'ask all ftp services to investigate the usernames and passwords again
                        globals.users.refreshftpservice()
                    End If
                End If
            End If

            ' Closes the connection left open by the getcachedpassword call above.
            SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' Opens the cache database, reads the stored password for the encrypted username and
        ''' decrypts it into password. password changes only when both the open and the read
        ''' succeed, so on a miss the caller's value stays as it was. closedatebase defaults to
        ''' True; pass False to keep the connection open for further statements and close it later
        ''' yourself.
        ''' </summary>
        Function getcachedpassword(ByVal username As String, ByRef password As String, Optional ByVal closedatebase As Boolean = True) As Boolean
            'connect to the database
            Dim usernamecrypt As String
            Dim encrypter As New modEncryptTripleDES.classSimple3Des(globals.users.netauthsharedpass)
            usernamecrypt = encrypter.EncryptData(username)
            Dim modifystring As String = ""
            getcachedpassword = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\nuapc.sdf", "DB_PASSWORD_PLACEHOLDER")
            If getcachedpassword Then
                getcachedpassword = SQL.Get_Text_Generic("password", "passwordcache", "username='" & usernamecrypt & "'", modifystring)
            End If
            If getcachedpassword Then password = encrypter.DecryptData(modifystring)
            If closedatebase Then SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' Opens the database, deletes every cached row and closes it again; the returned value is
        ''' that of the delete alone.
        ''' </summary>
        Function clearallcached() As Boolean
            clearallcached = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\nuapc.sdf", "DB_PASSWORD_PLACEHOLDER")
            clearallcached = SQL.Delete_All("passwordcache")
            SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' Removes only the row whose stored username equals the encrypted form of username, then
        ''' closes the database; the result comes from the delete.
        ''' </summary>
        Function clearsinglecached(ByVal username As String) As Boolean
            Dim encrypter As New modEncryptTripleDES.classSimple3Des(globals.users.netauthsharedpass)
            clearsinglecached = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\nuapc.sdf", "DB_PASSWORD_PLACEHOLDER")
            clearsinglecached = SQL.Delete("passwordcache", "username='" & encrypter.EncryptData(username) & "'")
            SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' Connection progress stages stored in a Byte: notstarted to stopped take 0 to 10 in
        ''' order, and failedtoconnect is set apart at 101.
        ''' </summary>
        Public Enum enumuserauthprogress As Byte
            notstarted
            started
            connecting
            handshake
            connected
            idle
            sendingrequest
            waitingreply
            authenticating
            authenticated
            stopped
            failedtoconnect = 101
        End Enum
    End Class


End Module
