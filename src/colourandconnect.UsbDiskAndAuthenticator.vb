Imports System.IO
Imports System.Data.SqlServerCe
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.PDFFile
Imports O2S.Components.PDF4NET.IO
Imports O2S.Components.PDF4NET.Text
Imports O2S.Components.PDF4NET.Fonts
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security
Imports System

Partial Module colourandconnect

	Partial Class classUSBDisk
		'Starts copying the files to the memory key.
		'Returns true if OK, false if error
		Public Function copyfiles() As Boolean
			' Copying runs the move routine with deletion switched off, so copy and move share the
			' same folder layout and checks.
			Return moveorcopyfiles(False)
		End Function

		''' <summary>
		''' Builds &lt;disk&gt;\&lt;serialno&gt;\&lt;Copied Files or Moved
		''' Files&gt;\&lt;yyMMdd_HHmmss&gt; one level at a time, each step running only if every
		''' earlier step succeeded. It then copies the whole of \SDMemory\ADP400\User into the dated
		''' folder. When moving, the source is emptied only after the full copy returned True, so a
		''' failed copy deletes nothing.
		''' </summary>
		Public Function moveorcopyfiles(ByVal movefiles As Boolean) As Boolean
			Dim vResult As Boolean = True
			' The start time names the dated folder. A run at 14:05:09 gives a name ending
			' "_140509", so runs in different seconds never share a folder.
			Dim vSerialNo As DateTime = Now
			Dim diSource As New DirectoryInfo("\SDMemory\ADP400\User\")
			Dim diDest As New DirectoryInfo("\SDMemory\ADP400\User\")
			Dim diDestDate As New DirectoryInfo("\SDMemory\ADP400\User\")
			Dim _filesystem As DirectoryInfo()
			_filesystem = Nothing
			Dim _path As String = ""
			Dim filemovedorcopied As String = "Copied Files"
			If movefiles Then filemovedorcopied = "Moved Files"
			' _path is handed to singleusbdiskname before the disk count is checked. Any count
			' other than exactly one disk makes the method return False without touching the disk.
			singleusbdiskname(_path)
			If noofusbdisks(True) <> 1 Then vResult = False
			If vResult = True Then
				'create path for serialno if it doesn't exist
				diDest = New DirectoryInfo(_path + "\" + instrument.serialno)
				If Not diDest.Exists Then
					Try
						diDest.Create()
					Catch ex As Exception
						vResult = False
					End Try
				End If
			End If

			If vResult = True Then
				'create path for the copied or moved files if it doesn't exist
				diDest = New DirectoryInfo(_path + "\" + instrument.serialno + "\" + filemovedorcopied)
				If Not diDest.Exists Then
					Try
						diDest.Create()
					Catch ex As Exception
						vResult = False
					End Try
				End If
			End If

			If vResult = True Then
				'create path for the date if it doesn't exist
				diDestDate = New DirectoryInfo(_path + "\" + instrument.serialno + "\" + filemovedorcopied + "\" + vSerialNo.ToString("yyMMdd_HHmmss"))
				If Not diDestDate.Exists Then
					Try
						diDestDate.Create()
					Catch ex As Exception
						vResult = False
					End Try
				End If
			End If

			If vResult = True Then
				'copy the files accross
				vResult = copyfilesdirectory(diSource, diDestDate.FullName)

				If vResult = True And movefiles Then 'used only for moving files
					Try
						Dim _directories() As DirectoryInfo = diSource.GetDirectories()
						For Each d In _directories
							If Not (d.FullName.ToLower Like "?sdmemory?adp400?user?customisation") Then
								Directory.Delete(d.FullName, True)
							End If
						Next
						Dim _files() As FileInfo = diSource.GetFiles()
						For Each f In _files
							File.Delete(f.FullName)
						Next
					Catch ex As Exception
						vResult = False
					End Try
				End If
			End If
			Return vResult
		End Function

		''' <summary>
		''' Works recursively: it creates destpath, copies each subfolder's tree into a folder of
		''' the same name, then copies this folder's own files. The first failure anywhere stops the
		''' walk and is passed up as False. Anything already copied stays in place.
		''' </summary>
		Private Function copyfilesdirectory(ByRef source As DirectoryInfo, ByVal destpath As String) As Boolean
			Dim subdirectories As DirectoryInfo()
			Dim files As FileInfo()
			subdirectories = Nothing
			files = Nothing
			Dim _successful As Boolean = True

			Try
				' The source is listed before the destination is created, so an unreadable source
				' creates nothing.
				subdirectories = source.GetDirectories()
				files = source.GetFiles()
				'Create the destination directory if it doesn't exist
				If Not Directory.Exists(destpath) Then
					Directory.CreateDirectory(destpath)
				End If
			Catch ex As Exception
				_successful = False
			End Try

			If _successful = True Then
				'go through subdirectories recursively
				For Each diSourceSubDir In subdirectories
					' Adds the separator only once. After the first subfolder, destpath already
					' ends in "\" and stays unchanged.
					If destpath.Last <> "\" Then destpath += "\"
					Try
						_successful = copyfilesdirectory(diSourceSubDir, destpath + diSourceSubDir.Name)
						If _successful = False Then
							Exit For
						End If
					Catch ex As Exception
						_successful = False
						Exit For
					End Try
				Next
			End If

			If _successful = True Then
				'Copy the files.
				For Each _file In files
					Try
						' File.Copy without overwrite fails if the target already exists, and that
						' ends the copy with False.
						File.Copy(_file.FullName, destpath + "\" + _file.Name)
					Catch ex As Exception
						_successful = False
						Exit For
					End Try
				Next
			End If
			Return _successful

		End Function

		'Backs up the current database to the USB drive (the backup will be done in addition to any backups on the memory stick).
		'Returns true if OK, false if error
		Public Function backup(Optional ByVal autobackup As Boolean = False) As Boolean
			' Copies only the top-level files of the Databases folder, with no subfolders, into
			' <disk>\<serialno>\Backups\<yyMMdd_HHmmss>. Automatic backups add "_autobackup" to
			' the folder name. These folder names are the ones restoreoptionsbackup later lists.
			Dim _successful As Boolean = True
			Dim vSerialNo As DateTime = Now
			Dim diSource As New DirectoryInfo("\SDMemory\ADP400\Databases\")
			Dim diDest As New DirectoryInfo("\SDMemory\ADP400\User\")
			Dim diDestDate As New DirectoryInfo("\SDMemory\ADP400\User\")
			Dim _path As String = ""
			Dim _autobackuppostfix As String = ""
			If autobackup Then _autobackuppostfix = "_autobackup"

			singleusbdiskname(_path)
			' Same rule as the copy routine: the backup goes ahead only with exactly one disk
			' present.
			If noofusbdisks(True) <> 1 Then
				_successful = False
			End If
			If _successful = True Then
				'create path for serialno if it doesn't exist
				diDest = New DirectoryInfo(_path + "\" + instrument.serialno)
				If Not diDest.Exists Then
					Try
						diDest.Create()
					Catch ex As Exception
						_successful = False
					End Try
				End If
			End If

			If _successful = True Then
				'create path for backups if it doesn't exist
				diDest = New DirectoryInfo(_path + "\" + instrument.serialno + "\Backups")
				If Not diDest.Exists Then
					Try
						diDest.Create()
					Catch ex As Exception
						_successful = False
					End Try
				End If
			End If

			If _successful = True Then
				'create path for the date if it doesn't exist
				diDestDate = New DirectoryInfo(_path + "\" + instrument.serialno + "\Backups\" + vSerialNo.ToString("yyMMdd_HHmmss") + _autobackuppostfix)
				If Not diDestDate.Exists Then
					Try
						diDestDate.Create()
					Catch ex As Exception
						_successful = False
					End Try
				End If
			End If

			If _successful = True Then
				' DirectoryInfo caches its state, so Refresh re-reads it. Exists below then
				' reflects the Create above, not the value seen at the earlier check.
				diDestDate.Refresh()
				Dim _allfiles = diSource.GetFiles("*.*")
				For Each ifile As FileInfo In _allfiles
					Try
						If diDestDate.Exists Then
							' Files are copied one by one. The first failure stops the loop, so a
							' failed backup can leave a partial dated folder that still appears as
							' a restore option.
							ifile.CopyTo(diDestDate.FullName + "\" + ifile.Name)
						Else
							_successful = False
							Exit For
						End If
					Catch ex As Exception
						_successful = False
						Exit For
					End Try
				Next
			End If

			' The log entry is written only on full success and names the same folder that was
			' created.
			If _successful Then syslog.add(classsyslog.types.information, "Backup completed. (\Backups\" + vSerialNo.ToString("yyMMdd_HHmmss") + _autobackuppostfix + ")")
			Return _successful
		End Function

		'Checks whether a backup is available on the memory sick
		'Returns true if backup is available
		Public Function restoreavailable() As Boolean
			' Returns True only when exactly one disk is present and at least one folder at its
			' root whose name starts with PA or PX holds a Backups subfolder. Any error reading
			' the disk gives False.
			Dim _restoreavailable As Boolean = False
			Dim _path As String = ""

			singleusbdiskname(_path)
			If noofusbdisks(True) = 1 Then
				Dim di As New DirectoryInfo(_path + "\")
				If di.Exists Then
					Try
						'get all serial number directories
						Dim dirPAsns() As DirectoryInfo = di.GetDirectories("PA*")
						Dim dirPXsns() As DirectoryInfo = di.GetDirectories("PX*")
						If dirPAsns.Length + dirPXsns.Length > 0 Then
							'combine PA and PX arrays
							Dim dirsns(dirPAsns.Length + dirPXsns.Length - 1) As DirectoryInfo
							For i As Integer = 0 To dirPAsns.Length - 1
								dirsns(i) = dirPAsns(i)
							Next
							For i As Integer = 0 To dirPXsns.Length - 1
								dirsns(i + dirPAsns.Length) = dirPXsns(i)
							Next
							For Each dirsn As DirectoryInfo In dirsns
								If Directory.Exists(dirsn.FullName + "\Backups") Then _restoreavailable = True
							Next
						End If
					Catch ex As Exception
						_restoreavailable = False
					End Try
				End If
			End If
			Return _restoreavailable
		End Function

		'Fills a string array with the instruments available to restore for (that have backup)
		Public Function restoreoptionsinstr() As String()
			' An upper bound of -1 gives an empty array. A missing disk, no matching folders or an
			' error therefore all return zero entries rather than Nothing.
			Dim _instrarray(-1) As String
			Dim _path As String = ""

			singleusbdiskname(_path)
			If noofusbdisks(True) = 1 Then
				Dim di As New DirectoryInfo(_path + "\")
				Try
					'get all serial number directories
					Dim dirPAsns() As DirectoryInfo = di.GetDirectories("PA*")
					Dim dirPXsns() As DirectoryInfo = di.GetDirectories("PX*")
					If dirPAsns.Length + dirPXsns.Length > 0 Then
						'combine PA and PX arrays
						Dim dirsns(dirPAsns.Length + dirPXsns.Length - 1) As DirectoryInfo
						For i As Integer = 0 To dirPAsns.Length - 1
							dirsns(i) = dirPAsns(i)
						Next
						For i As Integer = 0 To dirPXsns.Length - 1
							dirsns(i + dirPAsns.Length) = dirPXsns(i)
						Next
						For Each dirsn As DirectoryInfo In dirsns
							If Directory.Exists(dirsn.FullName + "\Backups") Then
								' Grows the array by one each time; the old Count becomes the new
								' upper bound.
								ReDim Preserve _instrarray(_instrarray.Count)
								' Strips the disk root and its separator, leaving just the folder
								' name. With a root of "\USB", the entry "\USB\PA100" becomes
								' "PA100".
								_instrarray(_instrarray.Count - 1) = dirsn.FullName.Substring((_path + "\").Length)
							End If
						Next
					End If
				Catch ex As Exception
				End Try
			End If
			Return _instrarray
		End Function

		'Fills a string array with the restore options available for a specified serial no
		'returns true if successful
		Public Function restoreoptionsbackup(ByVal instrument As String, ByRef options As String()) As Boolean
			' options is emptied first, so a caller never sees entries from an earlier call. False
			' means no single disk or no Backups folder for that instrument. An existing but empty
			' Backups folder returns True with no entries.
			ReDim options(-1)
			Dim _success As Boolean = True
			Dim _path As String = ""

			singleusbdiskname(_path)
			If noofusbdisks(True) = 1 Then
				Dim di As New DirectoryInfo(_path + "\" + instrument + "\Backups")
				If di.Exists Then
					Dim _dirs() As DirectoryInfo = di.GetDirectories()
					For Each dirsn As DirectoryInfo In _dirs
						ReDim Preserve options(options.Count)
						' Entries are the dated folder names that backup creates: yyMMdd_HHmmss,
						' or the same followed by "_autobackup".
						options(options.Count - 1) = dirsn.Name
					Next
				Else
					_success = False
				End If
			Else
				_success = False
			End If
			Return _success
		End Function

		''' <summary>
		''' Copies every file in _path over the live databases, overwriting them, except
		''' language.sdf (matched in any case). It then reloads each module from the new files. Any
		''' exception returns False, possibly after some files were already replaced.
		''' </summary>
		Public Function restorefromfolder(ByVal _path As String) As Boolean
			Try
				Dim _inputdir As New DirectoryInfo(_path)
				Dim _inputfiles() As System.IO.FileInfo = _inputdir.GetFiles
				Dim _outputdir As New DirectoryInfo("\SDMemory\ADP400\Databases\")

				For Each _file In _inputfiles
					If _file.Name.ToLower <> "language.sdf" Then
						_file.CopyTo("\SDMemory\ADP400\Databases\" + _file.Name, True)
					End If
				Next

				' Instrument, constants, maintenance and calibration reload first, then methods,
				' scales, tcs, config and users. Only then is the selected method re-initialised
				' and the zero and span methods set up, since these use the freshly loaded lists.
				instrument.load()
				tempconsts.load()
				maintenance.load(0, False)
				maintenance.serviceinspection.load_recommendedfrequency()
				calib.load()
				pol.defaultrequested = True
				methods.loadfromdatabase()
				scales.loadfromdatabase()
				tcs.loadfromdatabase()
				config.loadfromdatabase()
				users.loadfromdatabase()
				methods.initselectedmethod()
				setupzerospanmethods()
				Return True
			Catch ex As Exception
				Return False
			End Try
		End Function

		''' <summary>
		''' _path is joined to the file name directly, so it must end with a separator. Only
		''' CONFIG.SDF is taken, overwriting the live copy; its tables are reloaded and
		''' startstoppeltier runs. If the file is missing, the method returns False and changes
		''' nothing.
		''' </summary>
		Public Function clonefromfolder(ByVal _path As String) As Boolean
			If File.Exists(_path + "CONFIG.SDF") Then
				File.Copy(_path + "CONFIG.SDF", "\SDMemory\ADP400\Databases\CONFIG.SDF", True)
				scales.loadfromdatabase()
				tcs.loadfromdatabase()
				methods.loadfromdatabase()
				users.loadfromdatabase()
				config.loadfromdatabase()
				startstoppeltier()
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Checks copies placed in a temporary folder rather than the files on the disk. The config
		''' check decides first. instrument.sdf is checked only if config passed and the file
		''' exists, so without it the config result stands.
		''' </summary>
		Public Function clonefoldercompatible(ByVal _path As String, ByVal sameserialno As Boolean) As Boolean
			Dim _compatible As Boolean = False
			If File.Exists(_path + "CONFIG.SDF") Then
				If Not Directory.Exists("\SDMemory\ADP400\Temp") Then Directory.CreateDirectory("\SDMemory\ADP400\Temp")
				File.Copy(_path + "CONFIG.SDF", "\SDMemory\ADP400\Temp\config.sdf", True)
				_compatible = config.checkcompatibility("\SDMemory\ADP400\Temp\config.sdf", "DB_ACCESS_CODE_PLACEHOLDER", False)
			End If
			If _compatible Then
				If File.Exists(_path + "instrument.sdf") Then
					If Not Directory.Exists("\SDMemory\ADP400\Temp") Then Directory.CreateDirectory("\SDMemory\ADP400\Temp")
					File.Copy(_path + "instrument.sdf", "\SDMemory\ADP400\Temp\instrument.sdf", True)
					_compatible = instrument.checkcompatibility("\SDMemory\ADP400\Temp\instrument.sdf", "DB_ACCESS_CODE_PLACEHOLDER", False, sameserialno, True)
				End If
			End If
			' The temporary folder and all its contents are removed whatever the outcome.
			If Directory.Exists("\SDMemory\ADP400\Temp") Then Directory.Delete("\SDMemory\ADP400\Temp", True)
			Return _compatible
		End Function

		''' <summary>
		''' Reads _compatibility.dat from the Update folder and looks for a token built from this
		''' assembly: its name, "-", the major version in two digits and a letter for the minor
		''' version, with A for 0. An assembly "App" at version 3.2 gives "App-03C". The token may
		''' appear anywhere in the file.
		''' </summary>
		Public Function updateavailable() As Boolean
			Dim _updateavailable As Boolean = False
			Dim _path As String = ""

			singleusbdiskname(_path)
			If Directory.Exists(_path + "\Update") Then
				If File.Exists(_path + "\Update\_compatibility.dat") Then
					Dim _streamreader As New StreamReader(_path + "\Update\_compatibility.dat")
					Dim _filestring As String = _streamreader.ReadToEnd
					_streamreader.Close()
					Dim _version As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName.Version
					Dim _application As String = System.Reflection.Assembly.GetExecutingAssembly().GetName.Name
					Dim _compatibility As String = _application + "-" + _version.Major.ToString("00") + Chr(_version.Minor + Asc("A"))
					If _filestring.Contains(_compatibility) Then _updateavailable = True
				End If
			End If
			Return _updateavailable
		End Function

		'Copy "\Update\Software" folder accross recursively.
		Public Function updatesoftwarecopyfolder(ByVal diSource As System.IO.DirectoryInfo) As Boolean
			Dim subdirectories As DirectoryInfo()
			Dim diSourceSubDir As DirectoryInfo
			Dim files As FileInfo()
			Dim _file As FileInfo
			Dim _path As String = ""
			Dim _successful As Boolean = True

			singleusbdiskname(_path)
			Try
				subdirectories = diSource.GetDirectories
				' Maps a disk path onto the instrument by swapping the disk root for
				' \SDMemory\ADP400\User. So <disk>\Update\Software\x lands in
				' \SDMemory\ADP400\User\Update\Software\x.
				Dim diDestDir As String = diSource.FullName.Replace(_path, "\SDMemory\ADP400\User")

				'Create the destination directory if it doesn't exist
				If Not Directory.Exists(diDestDir) Then
					Directory.CreateDirectory(diDestDir)
				End If

				'go through subdirectories recursively
				For Each diSourceSubDir In subdirectories
					' Unlike copyfilesdirectory, a failing subfolder is recorded, but the
					' remaining subfolders and files are still copied.
					If Not usbdisk.updatesoftwarecopyfolder(diSourceSubDir) Then _successful = False
				Next

				'Copy the files and overwrite destination files if they already exist.
				files = diSource.GetFiles
				For Each _file In files
					File.Copy(_file.FullName, _file.FullName.Replace(_path, "\SDMemory\ADP400\User"), True)
				Next
			Catch ex As Exception
				_successful = False
			End Try
			Return _successful
		End Function
	End Class
	Partial Class classUserAuthenticator
		''' <summary>
		''' busy, status and result are written by a worker thread and polled from the caller's
		''' thread by the wait methods.
		''' </summary>
		Public busy As Boolean
		Public pause As Boolean
		Public updated As Boolean
		Private username As String
		Private password As String
		Public result As enumUserAuthenticateResult
		Public received As String = ""

		Public status As enumuserauthprogress

		Public Sub testconnection()
			Dim _work As New System.Threading.Thread(AddressOf Worker_TestConnection)
			' busy and status are set before Start, so a caller polling straight afterwards
			' already sees the test as under way.
			busy = True
			status = enumuserauthprogress.notstarted
			_work.IsBackground = True
			_work.Start()

		End Sub
		Public Sub waittotestconnection()
			'wait for reply			
			userauthenticator.result = enumUserAuthenticateResult.unknown
			' Compares by enum order: the loop ends once status is at or beyond connected in the
			' enumeration.
			While userauthenticator.status < enumuserauthprogress.connected
				System.Threading.Thread.Sleep(100)
			End While
		End Sub

		Public Sub authenticate(ByVal _username As String, ByVal _password As String)
			Dim _work As New System.Threading.Thread(AddressOf Worker_Authenticate)
			' result is reset before the thread starts, so waittoauthenticate cannot return on a
			' value left by an earlier call. The worker reads the credentials from these fields.
			result = enumUserAuthenticateResult.unknown
			username = _username
			password = _password
			busy = True
			_work.IsBackground = True
			_work.Start()
		End Sub

		Public Sub waittoauthenticate()
			'wait for reply			
			While userauthenticator.result = enumUserAuthenticateResult.unknown
				System.Threading.Thread.Sleep(100)
			End While
		End Sub

		Private Sub Worker_TestConnection()
			Dim client As System.Net.Sockets.TcpClient
			' VB bounds are inclusive, so the buffer holds 10025 bytes. The reply is taken from a
			' single Read call.
			Dim vbytearray(10024) As Byte 'add some extra bytes so the post buffer has to be expanded
			Dim _sendbytearray As Byte()
			Dim _timedout As Boolean
			Dim _stream As System.Net.Sockets.NetworkStream
			Dim _clock As New Stopwatch
			client = New System.Net.Sockets.TcpClient()
			_stream = Nothing
			_timedout = False
			status = enumuserauthprogress.connecting
			_clock.Reset()
			_clock.Start()
			Try
				' Connects to port 23 on the configured server address. Any failure here leaves
				' status at failedtoconnect and skips the handshake.
				client.Connect(users.netauthserverip.ToString, 23)
				_stream = client.GetStream()
				If Not _stream Is Nothing Then
					status = enumuserauthprogress.handshake
				Else
					status = enumuserauthprogress.failedtoconnect
					Thread.Sleep(500)
				End If
			Catch ex As Exception
				status = enumuserauthprogress.failedtoconnect
				Thread.Sleep(500)
			End Try

			If status = enumuserauthprogress.handshake Then
				Try
				'Send handshake
				_sendbytearray = System.Text.Encoding.ASCII.GetBytes(Chr(5))
				_stream.Write(_sendbytearray, 0, _sendbytearray.Length)

				'wait for reply
				_clock.Reset()
				_clock.Start()
				' Polls every 100 ms for up to 10 seconds.
				While Not _stream.DataAvailable And _clock.Elapsed.TotalSeconds < 10
					Thread.Sleep(100)
				End While
				If _stream.DataAvailable Then
					_stream.Read(vbytearray, 0, vbytearray.Length)
					Dim _input As String = System.Text.Encoding.ASCII.GetString(vbytearray, 0, vbytearray.Length)
					' The buffer starts zero-filled, so the reply ends at the first zero byte. A
					' reply that fills the whole buffer has no zero, so IndexOf returns -1 and
					' Substring throws into the catch, giving failedtoconnect.
					_input = _input.Substring(0, _input.IndexOf(Chr(0)))
					Dim _sdes As New modEncryptTripleDES.classSimple3Des(users.netauthsharedpass)
					_input = _sdes.DecryptData(_input)
					' Success needs the decrypted reply to start with "OK". Anything shorter or
					' different fails.
					If _input.Length >= 2 AndAlso _input.Substring(0, 2) = "OK" Then
						status = enumuserauthprogress.connected
					Else
						status = enumuserauthprogress.failedtoconnect
					End If
				Else
					status = enumuserauthprogress.failedtoconnect
				End If
				Catch ex As Exception
					status = enumuserauthprogress.failedtoconnect
				End Try

			End If
			' busy is cleared last, after the stream and socket are closed.
			If Not _stream Is Nothing Then _stream.Close()
			client.Close()
			busy = False
		End Sub

		Private Sub Worker_Authenticate()
			Dim client As System.Net.Sockets.TcpClient
			Dim vbytearray(10024) As Byte 'add some extra bytes so the post buffer has to be expanded
			Dim _sendbytearray As Byte()
			Dim _timedout As Boolean
			Dim _stream As System.Net.Sockets.NetworkStream
			Dim _clock As New Stopwatch
			Dim _result As enumUserAuthenticateResult = enumUserAuthenticateResult.unknown
			client = New System.Net.Sockets.TcpClient()
			_stream = Nothing
			_timedout = False
			status = enumuserauthprogress.connecting
			_clock.Reset()
			_clock.Start()
			Try
				client.Connect(users.netauthserverip.ToString, 23)
				_stream = client.GetStream()
				If Not _stream Is Nothing Then
					status = enumuserauthprogress.connected
				Else
					status = enumuserauthprogress.failedtoconnect
					Thread.Sleep(500)
				End If
			Catch ex As Exception
				status = enumuserauthprogress.failedtoconnect
				Thread.Sleep(500)
			End Try

			If status = enumuserauthprogress.connected Then
				'encrypt the username and password
				Dim _string As String = users.netauthserverdomain + vbTab + username + vbTab + password
				Dim _sdes As New modEncryptTripleDES.classSimple3Des(users.netauthsharedpass)
				_string = _sdes.EncryptData(_string)

				'Send username and password
				_sendbytearray = System.Text.Encoding.ASCII.GetBytes(Chr(2) + _string)
				status = enumuserauthprogress.sendingrequest
				Try
					' A failed write is ignored here; it then shows up as no reply within the wait
					' below.
					_stream.Write(_sendbytearray, 0, _sendbytearray.Length)
					_stream.Flush()
				Catch ex As Exception

				End Try

				'wait for reply
				status = enumuserauthprogress.waitingreply
				_clock.Reset()
				_clock.Start()
				' Waits up to 30 seconds, three times as long as the connection test.
				While Not _stream.DataAvailable And _clock.Elapsed.TotalSeconds < 30
					Thread.Sleep(100)
				End While
				If _stream.DataAvailable Then
					Try

						_stream.Read(vbytearray, 0, vbytearray.Length)
						Dim _input As String = System.Text.Encoding.ASCII.GetString(vbytearray, 0, vbytearray.Length)
						_input = _input.Substring(0, _input.IndexOf(Chr(0)))
						_input = _sdes.DecryptData(_input)
						If _input <> "" Then
							Dim _datareceived As String() = _input.Split(vbTab)
							' A valid reply echoes the same domain, username and password, then a
							' verdict. For example, the domain, "user1", "pw", "PASS" gives
							' testedandpassed and "fail" gives testedandfailed, while any other
							' verdict gives failed. A reply of any other shape is searched for
							' "server not operational".
							If _datareceived.Length = 4 AndAlso (_datareceived(0) = users.netauthserverdomain And _datareceived(1) = username And _datareceived(2) = password) Then
								If _datareceived(3).ToLower = "pass" Then
									_result = enumUserAuthenticateResult.testedandpassed
								ElseIf _datareceived(3).ToLower = "fail" Then
									_result = enumUserAuthenticateResult.testedandfailed
								Else
									_result = enumUserAuthenticateResult.failed
								End If
							Else
								If _input.ToLower.Contains("server not operational") Then
									_result = enumUserAuthenticateResult.servernotoperational
								Else
									_result = enumUserAuthenticateResult.failed
								End If
							End If
						Else
							_result = enumUserAuthenticateResult.failed
						End If
						' authenticated only marks that a reply was parsed, whatever its verdict.
						status = enumuserauthprogress.authenticated
					Catch ex As Exception
						_timedout = True
					End Try
				End If
			End If
			'update result
			If status <> enumuserauthprogress.authenticated Then _result = enumUserAuthenticateResult.failed
			If Not _stream Is Nothing Then _stream.Close()
			client.Close()
			' status reaches authenticated only after a parsed reply, so a failed connect, a
			' timeout or a read error has already forced _result to failed. result is set after
			' the socket closes and before busy is cleared.
			result = _result
			busy = False
		End Sub

		Public Function csvdelimitercharacter(ByVal setting As Integer) As Char
			' 1 gives tab, 2 semicolon and 3 space. 0 and every other value fall back to a comma.
			Select Case setting
				Case 1 : Return Chr(9)
				Case 2 : Return ";"
				Case 3 : Return " "
				Case Else : Return ","
			End Select
		End Function

		Public Function csvdelimiter(ByVal setting As Integer) As Char
			' The delimiter code sits in bits 4 to 7. A setting of &H23 gives 2 and so ";".
			Return csvdelimitercharacter((setting And &HF0) >> 4)
		End Function

		Public Function csvequation(ByVal setting As Integer) As String
			' Returns the low four bits as a decimal string, from "0" to "15". &H23 gives "3".
			Return CStr(setting And &HF)
		End Function

		'Creates the passwordcache database (containing username and encrypted passwords that are cashed
		'This allows a user that has been authenticated on the network (and via the internet) to be authenticated even when
		'the instrument has no network connection
		'The database is only created if it does not already exist.
		Public Function createpasswordcache() As Boolean
			Dim _success As Boolean = True
			' If the file already exists, it is left as it is and True is returned without
			' checking its tables.
			If Not File.Exists("\SDMemory\ADP400\Databases\nuapc.sdf") Then
				_success = sqlcommon.DB_Create("\SDMemory\ADP400\Databases\nuapc.sdf", "DB_ACCESS_CODE_PLACEHOLDER")
				' Each step runs only if every step before it succeeded. The closing DB_Open call
				' with False runs either way.
				If _success Then _success = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\nuapc.sdf", "DB_ACCESS_CODE_PLACEHOLDER")
				If _success Then _success = SQL.Create_Table("information", "lookup nvarchar(100) , value nvarchar(100), primary key (lookup)")
				' The username primary key allows one cached entry per user, and the lookup key
				' one value per lookup name.
				If _success Then _success = SQL.Create_Table("passwordcache", "username nvarchar(100) , password nvarchar(100), created datetime, updated datetime, primary key (username)")
				SQL.DB_Open(False, "", "")
			End If

			Return _success
		End Function

	End Class


End Module
