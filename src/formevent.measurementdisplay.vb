' Scheduled jobs and reading cancellation for the measurement display form. perform_exportsyslog
' and perform_backupftp each return success and, only on success, write the current time into the
' caller's lastscheduled through ByRef, so a schedule moves forward only after a completed run.
' CancelReadingOrZero pauses the polling object, blocks until it reports paused, then marks the
' current result as having no reading and may write a CFR audit entry. setbatchanduser fills
' result.usertype from the user list.
Imports ADP400.globals
Imports ADP400.classops
Imports ADP400.calibrate
Imports Rebex
Imports System.Math
Imports Rebex.Time
Imports System.IO
Imports System.IO.Ports

Partial Public Class frmMeasurementDisplay
    Inherits System.Windows.Forms.Form


    Public Function perform_exportsyslog(ByRef lastscheduled As DateTime) As Boolean
        Dim result As Boolean
        Dim aantal As Long
        Dim logdatum As DateTime
        Dim path As String
        Dim file As String
        Dim hash() As Byte

        result = True

        ' If no entries match the configured filter, nothing is exported but result stays True, so
        ' lastscheduled still advances.
        aantal = syslog.count(config.syslogopts.filter, False)

        If aantal > 0 Then
            ' The export is dated one day back, so a run just after midnight is named for the day
            ' that just ended. A run on the first of a month is filed under the previous month's
            ' year and month folders.
            logdatum = Now.AddDays(-1)

            path = "\SDMemory" & _
                    "\" & "ADP400" & _
                    "\User" & _
                    "\Exported" & _
                    "\" & logdatum.Year.ToString("0000") & _
                    "\" & logdatum.Month.ToString("00") & _
                    "\"

            ' The name is the serial number, the date as yyMMdd and a fixed suffix. The extension
            ' is appended below to match the chosen format.
            file = instrument.serialno & _
                    "_" & logdatum.ToString("yyMMdd") & _
                    "_scheduled_syslog"

            If config.syslogopts.format = classconfig.classsyslogopts.formats.pdf Then
                file = file & ".pdf"
                result = pdfoutput.outputsyslog(file, path, Me.picExporting, Me.PictureBoxWait, (config.syslogopts.autoclear <> 0), config.syslogopts.filter)
            Else
                file = file & ".csv"
                result = syslog.exporttocsv(Me.picExporting, Me.PictureBoxWait, file, path, (config.syslogopts.autoclear <> 0), config.syslogopts.filter)
            End If

            If result Then
                ' Sixteen bytes (indices 0 to 15) hold an MD5 digest. The log entry is added only
                ' if the hash step succeeds, and a hash failure does not change result.
                ReDim hash(15)
                If Md5HashCalcAndWriteFile(path & file, hash) Then
                    syslog.add(classsyslog.types.datatransfer, _
                        "System Log schedule exported (File " & file & _
                            ", MD5 " & Md5HashFormat(hash) & ")")
                End If
            End If
        End If

        If result Then
            lastscheduled = Now
        End If

        Return result
    End Function

    Public Function perform_backupftp(ByRef lastscheduled As DateTime) As Boolean
        Dim result As Boolean
        Dim start As DateTime

        result = True

        ' start is taken before the backup, so backuplast records when the backup began, not when
        ' it finished. On failure neither backuplast nor lastscheduled changes.
        start = Now

        result = config.maint.backuptoftp(True, Me.picExporting, Me.PictureBoxWait)

        If result Then
            config.maint.backuplast = start
            config.maint.save(False)
        End If

        If result Then
            lastscheduled = Now
        End If

        Return result
    End Function

    Public Sub CancelReadingOrZero()
        Dim userindex As Integer

        ' When polling is already paused, the method does nothing, so a second call cannot cancel
        ' or audit twice.
        If Not pol.pause Then
            'This is the code that can cancel readings
            'Cancel the read, and wait till it has either started over or stopped
            pol.pause = True
            ' Polls every 50 ms with no timeout. The caller stays blocked until the polling loop
            ' reports paused.
            While pol.status <> classPol.statuses.paused
                Threading.Thread.Sleep(50)
            End While
            ' Only an existing reading is cancelled and audited.
            If result.saved <> optics.enumsaved.noreading Then
                result.saved = optics.enumsaved.noreading
                'Manual audit too
                If users.protectionlevel = classusers.protectionlevels.cfr Then
                    ' An audit entry is written only under CFR protection with loguser 3 and a
                    ' nonzero batch. The user is looked up by actual name, and a negative index
                    ' means no entry is written.
                    If config.glp.loguser = 3 And config.glp.batch <> 0 Then
                        userindex = users.findactualname(result.user)
                        If userindex >= 0 Then
                            ' zerorequested decides whether the entry reports a cancelled zero or
                            ' a cancelled reading.
                            If pol.zerorequested Then
                                syslog.add(classsyslog.types.calibration, users.member(userindex).name, _
                                                                "Zero cancelled. " & _
                                                                 "(" & result.batch & "," & _
                                                                    methods.selectedmethod.name & ")")
                            Else
                                syslog.add(classsyslog.types.calibration, users.member(userindex).name, _
                                                                "Reading cancelled. " & _
                                                                "(" & result.batch & "," & _
                                                                methods.selectedmethod.name & ")")
                            End If
                        Else
                            'dunno who it is, don't audit.
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub setbatchanduser()
        Dim index As Integer

        ' "-" stays in place unless loguser is 3 and the result's user is found in the list.
        result.usertype = "-"

        If config.glp.loguser = 3 Then
            index = users.findactual(result.user, False)
            If index >= 0 Then
                result.usertype = users.member(index).usertype
            End If
        End If


    End Sub


End Class
