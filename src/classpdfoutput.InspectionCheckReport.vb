' Draws an inspection check report onto the current PDF page, working top to bottom with the
' shared cursor currY and the shared page, fonts, margins and tab positions.
' outputInspectionCheckReport draws the heading, operator, instrument, optional extra-info lines
' and temperature constant. It then hands currY by reference to softwareDetails, reads the DHCP
' setting from the registry, and lists each checklist item against the status bit mask before
' printing PASS or FAIL and the footer. Each block draws at currY and then advances it, so
' reordering blocks moves everything drawn after them.
Imports ADP400.globals

Partial Module colourandconnect

    Partial Public Class classpdfoutput

        Private Enum enumFntType
            western
            cjk
        End Enum

        ''' <summary>
        ''' status is a bit mask in which bit i set means checklist item i is marked Yes;
        ''' tempconstant is only printed.
        ''' </summary>
        Public Sub outputInspectionCheckReport(ByVal operintials As String, ByVal status As Integer, ByVal tempconstant As Integer)

            Dim lstrResult As String
            Dim lstrOperation As String
            Dim i As Integer
            Dim textlines() As String
            Dim yesno() As String
            Dim checklist() As String

            Dim regkey As Microsoft.Win32.RegistryKey

            Dim lintTCPIPkey As Integer

            Dim lintNVCacheKey As Integer
            Dim lintWRENABLEcachekey As Integer

            Dim asmVer As Version = _
                System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
            Dim asmName As String = _
                                System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
            Dim aTime As DateTime = Now

            lstrResult = ""
            lstrOperation = ""


            ' The array index of each label is its bit position in status, so bit 0 is "Display
            ' checked" and bit 10 is "Temp control"; inserting or reordering labels changes which
            ' bit each one reads.
            checklist = New String() {"Display checked", "Cables checked", "Instrument clean", "Base secured", "Model labelling", "RFID checked", "USB checked", "Service reset", "Backed up", "Fans tested", "Temp control"}
            yesno = New String() {"no", "yes"}

            Call Declare_RFM340_DLL.KeyBuild(lintTCPIPkey, lintNVCacheKey, lintWRENABLEcachekey)

            ' Without a Peltier unit the list is cut to indices 0 to 8, dropping "Fans tested" and
            ' "Temp control", so only bits 0 to 8 are printed and judged.
            If instrument.usepeltier = 0 Then
                ReDim Preserve checklist(8)
            End If

            currY = pageTopMargin
            pdfPage.Canvas.DrawText("Inspection Check Report", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            ' The rule sits 1.5 mm below the heading's y position, converted to page units by
            ' toMM, and spans the page between equal left and right margins.
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))

            currY += pageLineSpacing

            currY += pageLineSpacing


            pdfPage.Canvas.DrawText("Operator:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(operintials, fntNormal, Nothing, brushBlack, pageTabAPos, currY)

            currY += pageLineSpacing
            pdfPage.Canvas.DrawText("Instrument:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(instrument.model + " " + instrument.serialno, fntNormal, Nothing, brushBlack, pageTabAPos, currY)

            currY += pageLineSpacing
            ' The text "none" suppresses the block; otherwise entries are tab-separated, the first
            ' printed beside the label and each further one on its own line under tab A. A list
            ' with no tab gives one entry, so the loop does not run.
            If instrument.modlist <> "none" Then 'check list of modifications status
                textlines = instrument.modlist.Split(ControlChars.Tab)
                pdfPage.Canvas.DrawText("Add. Info:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(textlines(0), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing
                If textlines.Length > 1 Then
                    For i = 1 To textlines.Length - 1
                        pdfPage.Canvas.DrawText(textlines(i), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    Next
                End If
            End If

            currY += pageLineSpacing
            pdfPage.Canvas.DrawText("Settings", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Temp. Constant:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(tempconstant.ToString, fntNormal, Nothing, brushBlack, pageTabAPos, currY)

            currY += pageLineSpacing

            currY += pageLineSpacing
            ' currY is passed by reference, so every line softwareDetails draws pushes the Network
            ' heading further down.
            Call softwareDetails(currY, instrument.softwareinfo)

            pdfPage.Canvas.DrawText("Network", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            currY += pageLineSpacing
            ' The key path comes from configuration and is opened read-only under the local
            ' machine hive.
            regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(config.network.tcpipregkey, False)
            pdfPage.Canvas.DrawText("DHCP:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            ' The EnableDHCP value becomes an index into yesno, so 0 prints "no" and 1 prints
            ' "yes".
            pdfPage.Canvas.DrawText(yesno(CInt(regkey.GetValue("EnableDHCP", ""))), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            regkey.Close()

            currY += pageLineSpacing
            ''summary of testing;
            currY += pageLineSpacing
            pdfPage.Canvas.DrawText("Checked:", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)

            For i = 0 To checklist.Count - 1
                ' Example: status 5 (binary 101) prints Yes for items 0 and 2 and No for item 1.
                If (status And (1 << i)) = 0 Then
                    lstrResult = " No"
                Else
                    lstrResult = " Yes"
                End If
                pdfPage.Canvas.DrawText(checklist(i), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                pdfPage.Canvas.DrawText(lstrResult, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                currY += pageLineSpacing
            Next
            currY += pageLineSpacing
            pdfPage.Canvas.DrawText("Inspection result...", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            currY += pageLineSpacing
            ' PASS needs status to equal exactly the value with every list bit set, which is 2047
            ' for 11 items or 511 for 9. A missing bit, or any extra bit above the list, gives
            ' FAIL.
            If status = ((1 << checklist.Count) - 1) Then
                pdfPage.Canvas.DrawText("PASS", fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            Else
                pdfPage.Canvas.DrawText("FAIL", fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            End If

            ' The footer is drawn only after the body is finished.
            outputfooter(0)

        End Sub

        ''' <summary>
        ''' Draws the software block starting at the caller's currY and returns currY moved past it,
        ''' one line spacing per row plus a trailing blank line. Keypad shows only its code version,
        ''' and Language comes from the global lang rather than from softwareinfo.
        ''' </summary>
        Private Sub softwareDetails(ByRef currY As Single, ByVal softwareinfo As classinstrument.classInformation)
            pdfPage.Canvas.DrawText("Software", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            currY += pageLineSpacing
            pdfPage.Canvas.DrawText("Application:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(softwareinfo.application.outputcodever & " Rev. " & softwareinfo.application.outputrev, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing
            pdfPage.Canvas.DrawText("Hardware:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(softwareinfo.hardware.outputcodever & " Rev. " & softwareinfo.hardware.outputrev, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing
            pdfPage.Canvas.DrawText("Keypad:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(softwareinfo.keypad.outputcodever, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing
            pdfPage.Canvas.DrawText("Platform:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(softwareinfo.platform.outputcodever & " Rev. " & softwareinfo.platform.outputrev, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing
            pdfPage.Canvas.DrawText("Language:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(lang.code & "-" & lang.version & " Rev. " & lang.revision, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing
            ' Any nonzero usepeltier adds the TEC row, the same condition under which the caller
            ' keeps the two extra checklist items.
            If instrument.usepeltier Then
                pdfPage.Canvas.DrawText("TEC:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(softwareinfo.tecboard.outputcodever & " Rev. " & softwareinfo.tecboard.outputrev, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing
            End If
            ' The extra spacing leaves a blank line before the caller's Network heading.
            currY += pageLineSpacing
        End Sub

    End Class
End Module
