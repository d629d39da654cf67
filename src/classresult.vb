Imports ADP400.classmethods.classmethod
Imports ADP400.enumerations
Imports ADP400.modmath
Imports ADP400.modsupport
Imports System.Net

Partial Public Module optics
    Partial Public Class classresult
        Public Function outputxml() As String
            'This function returns the result in XML format
            Dim xmlresult As Xml.XmlDocument
            Dim xmlDeclaration As Xml.XmlNode
            Dim xmlRoot, xmlinstrument, xmlcalibration, xmlfinal, xmltraceability As Xml.XmlNode
            Dim xmlmethod, xmloptions, xmlsettings, xmlscales, xmltemps, xmldiagnostic, xmlnode As Xml.XmlNode
            Dim xmlsigning, xmlsignature As Xml.XmlNode
            Dim xmlnodeTemp As Xml.XmlNode
            Dim resultreading As String
            Dim angle As String = ""


            ' The reading is formatted once, with this result's own numformat, before the document
            ' is built. The "reading" node further down uses this string.
            resultreading = globals.formatreading(reading, numformat)

            xmlresult = New Xml.XmlDocument
            ' The declaration is appended as the document's first child, before the root element.
            ' InnerXml at the end therefore includes it in the returned text.
            xmlDeclaration = xmlresult.CreateXmlDeclaration("1.0", "US-ASCII", "yes")
            xmlresult.AppendChild(xmlDeclaration)

            xmlRoot = xmlresult.CreateElement("result")
            xmlresult.AppendChild(xmlRoot)

            'instrument
            If config.record.limsoutputfields And (classconfig.classrecordoptions.b_model Or classconfig.classrecordoptions.c_serialno Or classconfig.classrecordoptions.d_location Or classconfig.classrecordoptions.e_version) Then 'settings is one of the items we will be outputting
                ' The instrument node is created when any of the four flags is set; each child
                ' then checks its own flag. Example: if the mask holds b_model and e_version only,
                ' instrument gets model and software children, with no serialno or location.
                xmlinstrument = createXMLNewNode(xmlresult, xmlRoot, "instrument")
                If (config.record.limsoutputfields And classconfig.classrecordoptions.b_model) Then
                    createXMLInnerTextNode(xmlresult, xmlinstrument, "model", formatstringforXML(model))
                End If
                If (config.record.limsoutputfields And classconfig.classrecordoptions.c_serialno) Then
                    createXMLInnerTextNode(xmlresult, xmlinstrument, "serialno", formatstringforXML(serialno))
                End If
                If (config.record.limsoutputfields And classconfig.classrecordoptions.d_location) Then
                    createXMLInnerTextNode(xmlresult, xmlinstrument, "location", formatstringforXML(location))
                End If
                If (config.record.limsoutputfields And classconfig.classrecordoptions.e_version) Then
                    createXMLInnerTextNode(xmlresult, xmlinstrument, "software", formatstringforXML(software))
                End If
            End If

            'calibration
            If config.record.limsoutputfields And (classconfig.classrecordoptions.f_lastzero Or classconfig.classrecordoptions.g_lastspan) Then 'qc is one of the items we will be outputting
                ' The lastzero and lastspan values are written as held. Each gets a format element
                ' built from the configured date format, lowercased, plus " hh:mm:ss", so a reader
                ' knows how to parse it. Example: "dd/MM/yyyy" gives "dd/mm/yyyy hh:mm:ss".
                xmlcalibration = createXMLNewNode(xmlresult, xmlRoot, "calibration") 'qc tree
                If (config.record.limsoutputfields And classconfig.classrecordoptions.f_lastzero) Then
                    xmlnodeTemp = createXMLNewNode(xmlresult, xmlcalibration, "lastzero")
                    createXMLInnerTextNode(xmlresult, xmlnodeTemp, "value", lastzero)
                    createXMLInnerTextNode(xmlresult, xmlnodeTemp, "format", config.datetime.currentdateformat.ToLower + " hh:mm:ss")
                End If
                If (config.record.limsoutputfields And classconfig.classrecordoptions.g_lastspan) Then
                    xmlnodeTemp = createXMLNewNode(xmlresult, xmlcalibration, "lastspan")
                    createXMLInnerTextNode(xmlresult, xmlnodeTemp, "value", lastspan)
                    createXMLInnerTextNode(xmlresult, xmlnodeTemp, "format", config.datetime.currentdateformat.ToLower + " hh:mm:ss")
                End If
            End If

            'Measurement parameters
            If config.record.limsoutputfields And classconfig.classrecordoptions.r_method Then
                ' The method section records the settings that produced the reading: name, scale,
                ' temperature compensation, tube length, stability, any multiplication or range,
                ' limits, and the equation constants.
                xmlmethod = createXMLNewNode(xmlresult, xmlRoot, "method")
                createXMLInnerTextNode(xmlresult, xmlmethod, "name", formatstringforXML(method.name))
                xmlscales = createXMLNewNode(xmlresult, xmlmethod, "scales")
                createXMLInnerTextNode(xmlresult, xmlscales, "fullscale", formatstringforXML(method.scale))
                createXMLInnerTextNode(xmlresult, xmlscales, "shortscale", formatstringforXML(method.returnscale.id))
                ' Secondary scale entries are added only when the selected method's secmode is
                ' above none. The short id is looked up from secscale through scales.returnid.
                If methods.selectedmethod.secmode > classmethods.classmethod.secondarymodes.none Then
                    createXMLInnerTextNode(xmlresult, xmlscales, "secondfull", formatstringforXML(method.secscale))
                    createXMLInnerTextNode(xmlresult, xmlscales, "secondshort", formatstringforXML(scales.returnid(method.secscale)))
                End If

                xmltemps = createXMLNewNode(xmlresult, xmlmethod, "tempcomps")
                createXMLInnerTextNode(xmlresult, xmltemps, "fulltc", formatstringforXML(method.tc))
                createXMLInnerTextNode(xmlresult, xmltemps, "shorttc", formatstringforXML(method.returntc.id))
                ' This uses the same secmode gate as the scales block, so secondary scale and
                ' secondary tc entries appear together or not at all.
                If methods.selectedmethod.secmode > classmethods.classmethod.secondarymodes.none Then
                    createXMLInnerTextNode(xmlresult, xmltemps, "secondfull", formatstringforXML(method.sectc))
                    createXMLInnerTextNode(xmlresult, xmltemps, "secondshort", formatstringforXML(tcs.returnid(method.sectc)))
                End If

                xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "tubelength")
                ' The "0" format rounds to whole millimetres, so a tube length of 200.4 is written
                ' as "200".
                createXMLInnerTextNode(xmlresult, xmlsettings, "value", method.tubelength.ToString("0"))
                createXMLInnerTextNode(xmlresult, xmlsettings, "scale", "mm")
                ' The set temperature is reported only when instrument.usepeltier is nonzero and
                ' both name checks pass. The name checks are against "zero" on the selected method
                ' and "span" on this result's method.
                If methods.selectedmethod.name <> "zero" And method.name <> "span" And instrument.usepeltier <> 0 Then
                    xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "settemp")
                    createXMLInnerTextNode(xmlresult, xmlsettings, "value", method.settemp.ToString("0.0"))
                    createXMLInnerTextNode(xmlresult, xmlsettings, "scale", "'C")
                End If
                xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "stability")
                ' The mode text comes from the language table at offset 41 plus the mode, e.g.
                ' mode 2 reads lang.values(43). Time mode adds the seconds count. Modes at or
                ' above average add the parameter text (offset 36), the tolerance and the readings
                ' count. Any other mode writes the mode only.
                createXMLInnerTextNode(xmlresult, xmlsettings, "mode", lang.values(41 + method.stability.mode))
                If method.stability.mode = classstability.stabilitymodes.time Then
                    createXMLInnerTextNode(xmlresult, xmlsettings, "seconds", method.stability.noof.ToString)
                ElseIf method.stability.mode >= classstability.stabilitymodes.average Then
                    createXMLInnerTextNode(xmlresult, xmlsettings, "parameter", lang.values(36 + method.stability.parameter))
                    createXMLInnerTextNode(xmlresult, xmlsettings, "tolerance", method.stability.value.ToString)
                    createXMLInnerTextNode(xmlresult, xmlsettings, "readings", method.stability.noof.ToString)
                End If
                ' A multiplication factor is written only for equation codes 100, 101 and 1. A
                ' range element is written only for code 100, with its text at language offset 90
                ' plus method.range.
                If method.scaleequation = 100 Or method.scaleequation = 101 Or method.scaleequation = 1 Then
                    xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "multiplication")
                    createXMLInnerTextNode(xmlresult, xmlsettings, "value", method.multi.ToString)
                End If
                If method.scaleequation = 100 Then
                    xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "range")
                    createXMLInnerTextNode(xmlresult, xmlsettings, "mode", formatstringforXML(lang.values(90 + method.range)))
                End If

                ' Each limit writes its parameter text (language offset 87 plus parameter), lower
                ' and upper. limit2 needs at least two entries and limit3 needs exactly three.
                ' With two limits, only limit1 and limit2 appear.
                If (method.limits.items.Count > 0) Then
                    xmloptions = createXMLNewNode(xmlresult, xmlmethod, "limits")
                    xmlsettings = createXMLNewNode(xmlresult, xmloptions, "limit1")
                    createXMLInnerTextNode(xmlresult, xmlsettings, "parameter", lang.values(87 + method.limits.items(0).parameter))
                    createXMLInnerTextNode(xmlresult, xmlsettings, "lower", method.limits.items(0).lower.ToString)
                    createXMLInnerTextNode(xmlresult, xmlsettings, "upper", method.limits.items(0).upper.ToString)
                    If (method.limits.items.Count > 1) Then
                        xmlsettings = createXMLNewNode(xmlresult, xmloptions, "limit2")
                        createXMLInnerTextNode(xmlresult, xmlsettings, "parameter", lang.values(87 + method.limits.items(1).parameter))
                        createXMLInnerTextNode(xmlresult, xmlsettings, "lower", method.limits.items(1).lower.ToString)
                        createXMLInnerTextNode(xmlresult, xmlsettings, "upper", method.limits.items(1).upper.ToString)
                    End If
                    If (method.limits.items.Count = 3) Then
                        xmlsettings = createXMLNewNode(xmlresult, xmloptions, "limit3")
                        createXMLInnerTextNode(xmlresult, xmlsettings, "parameter", lang.values(87 + method.limits.items(2).parameter))
                        createXMLInnerTextNode(xmlresult, xmlsettings, "lower", method.limits.items(2).lower.ToString)
                        createXMLInnerTextNode(xmlresult, xmlsettings, "upper", method.limits.items(2).upper.ToString)
                    End If
                End If 'method.limits.count > 0
                ' Codes 102 to 107 add the constant their equation uses. eqconsts(3) is written as
                ' a concentration, in g/100cm^3 for 102 and 107 or g/l for 105 and 106. Code 107
                ' also writes eqconsts(4) as moisture, and 103 writes eqconsts(2) as specific
                ' rotation. Brix (104) adds nothing here, since its values go into the final
                ' section. Codes above 107 match no case and add nothing.
                If method.scaleequation >= 102 Then
                    Select Case method.scaleequation
                        Case 102 'specific absorbency
                            xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "conc")
                            createXMLInnerTextNode(xmlresult, xmlsettings, "value", eqconsts(3).ToString("0.0000"))
                            createXMLInnerTextNode(xmlresult, xmlsettings, "scale", "g/100cm^3")
                        Case 107 'Specific absorbency with water
                            xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "conc")
                            createXMLInnerTextNode(xmlresult, xmlsettings, "value", eqconsts(3).ToString("0.0000"))
                            createXMLInnerTextNode(xmlresult, xmlsettings, "scale", "g/100cm^3")
                            xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "moisture")
                            createXMLInnerTextNode(xmlresult, xmlsettings, "value", eqconsts(4).ToString("0.00"))
                            createXMLInnerTextNode(xmlresult, xmlsettings, "scale", "%")
                        Case 103 'specific rotation
                            xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "specrot")
                            createXMLInnerTextNode(xmlresult, xmlsettings, "value", eqconsts(2).ToString("0.0000"))
                            createXMLInnerTextNode(xmlresult, xmlsettings, "scale", "degree")
                        Case 104 'Brix
                        Case 105 'Cylindrical sugars
                            xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "conc")
                            createXMLInnerTextNode(xmlresult, xmlsettings, "value", eqconsts(3).ToString("0.0000"))
                            createXMLInnerTextNode(xmlresult, xmlsettings, "scale", "g/l")
                        Case 106 'ss content
                            xmlsettings = createXMLNewNode(xmlresult, xmlmethod, "conc")
                            createXMLInnerTextNode(xmlresult, xmlsettings, "value", eqconsts(3).ToString("0.0000"))
                            createXMLInnerTextNode(xmlresult, xmlsettings, "scale", "g/l")
                    End Select
                End If

            End If 'method options output


            'Measurment results
            If (config.record.limsoutputfields And (classconfig.classrecordoptions.q_date Or classconfig.classrecordoptions.s_time Or classconfig.classrecordoptions.l_batchno Or _
                            classconfig.classrecordoptions.m_operator Or classconfig.classrecordoptions.ab_usertype Or classconfig.classrecordoptions.k_polarisation Or classconfig.classrecordoptions.r_method _
                            Or classconfig.classrecordoptions.o_odvisible Or classconfig.classrecordoptions.p_tempactual Or classconfig.classrecordoptions.t_limitresult)) <> 0 Then
                xmlfinal = createXMLNewNode(xmlresult, xmlRoot, "final")

                If (config.record.limsoutputfields And classconfig.classrecordoptions.q_date) Then
                    xmlnode = createXMLNewNode(xmlresult, xmlfinal, "date")
                    ' The stored date string is written with the lowercased configured date format
                    ' as its format hint. Time below uses the fixed hint "hh:mm:ss".
                    createXMLInnerTextNode(xmlresult, xmlnode, "value", vdate)
                    createXMLInnerTextNode(xmlresult, xmlnode, "format", config.datetime.currentdateformat.ToLower)
                End If

                If (config.record.limsoutputfields And classconfig.classrecordoptions.s_time) Then
                    xmlnode = createXMLNewNode(xmlresult, xmlfinal, "time")
                    createXMLInnerTextNode(xmlresult, xmlnode, "value", time)
                    createXMLInnerTextNode(xmlresult, xmlnode, "format", "hh:mm:ss")
                End If

                'final/traceability
                If (config.record.limsoutputfields And (classconfig.classrecordoptions.l_batchno Or classconfig.classrecordoptions.m_operator Or classconfig.classrecordoptions.ab_usertype)) <> 0 Then
                    ' Once any of l_batchno, m_operator or ab_usertype is set, the children depend
                    ' on config.glp rather than on those flags. The batch is written when
                    ' glp.batch is above ignore, and the operator when loguser is above ignore.
                    ' The usertype is written only in operatorandsupervisor mode.
                    xmlnode = createXMLNewNode(xmlresult, xmlfinal, "traceabilty")
                    ' The element name comes from the sample id caption with trailing colons
                    ' trimmed and the text lowercased. Example: "Batch:" gives an element named
                    ' "batch".
                    If config.glp.batch > classconfig.classglpoptions.ignore Then createXMLInnerTextNode(xmlresult, xmlnode, config.glp.sampleidcaption.TrimEnd(CChar(":")).ToLower, formatstringforXML(batch))
                    If config.glp.loguser > classconfig.classglpoptions.ignore Then createXMLInnerTextNode(xmlresult, xmlnode, "operator", formatstringforXML(user))
                    If config.glp.loguser = classconfig.classglpoptions.operatorandsupervisor Then createXMLInnerTextNode(xmlresult, xmlnode, "usertype", formatstringforXML(usertype))
                End If

                If (config.record.limsoutputfields And classconfig.classrecordoptions.k_polarisation) Then
                    xmlnode = createXMLNewNode(xmlresult, xmlfinal, "reading")
                    ' For equation codes 102 and up, further sibling nodes follow the reading.
                    ' Codes 102, 103, 105, 106 and 107 add an angle formatted from eqconsts(0).
                    ' Brix (104) adds degreez from eqconsts(0) and brix from eqconsts(3). It also
                    ' adds sucrose from eqconsts(5) when the purity scale is set to three digits.
                    createXMLInnerTextNode(xmlresult, xmlnode, "value", resultreading)
                    If methods.selectedmethod.scaleequation >= 102 Then
                        Select Case method.scaleequation
                            Case 102, 107 'specific absorbency, spec abs with water
                                xmlnode = createXMLNewNode(xmlresult, xmlfinal, "angle")
                                angle = globals.formatreading(eqconsts(0), numformat)
                                createXMLInnerTextNode(xmlresult, xmlnode, "value", angle)
                                createXMLInnerTextNode(xmlresult, xmlnode, "scale", "degree")
                            Case 103 'specific rotation
                                xmlnode = createXMLNewNode(xmlresult, xmlfinal, "angle")
                                angle = globals.formatreading(eqconsts(0), numformat)
                                createXMLInnerTextNode(xmlresult, xmlnode, "value", angle)
                                createXMLInnerTextNode(xmlresult, xmlnode, "scale", "degree")
                            Case 104 'Brix
                                xmlnode = createXMLNewNode(xmlresult, xmlfinal, "degreez")
                                angle = globals.formatreading(eqconsts(0), numformat)
                                createXMLInnerTextNode(xmlresult, xmlnode, "value", angle)
                                createXMLInnerTextNode(xmlresult, xmlnode, "scale", "iss ('z)")
                                xmlnode = createXMLNewNode(xmlresult, xmlfinal, "brix")
                                createXMLInnerTextNode(xmlresult, xmlnode, "value", eqconsts(3).ToString("0.00"))
                                createXMLInnerTextNode(xmlresult, xmlnode, "scale", "%")
                                ' consts(3) of the purity scale goes through CInt, which rounds,
                                ' so only a value rounding to 3 adds the sucrose node.
                                If CInt(scales.returnscale("purity").consts(3)) = 3 Then 'instrument is set to 3 digits for Purity scale
                                    xmlnode = createXMLNewNode(xmlresult, xmlfinal, "sucrose")
                                    createXMLInnerTextNode(xmlresult, xmlnode, "value", eqconsts(5).ToString("0.000"))
                                    createXMLInnerTextNode(xmlresult, xmlnode, "scale", "%")
                                End If
                            Case 105
                                angle = globals.formatreading(eqconsts(0), numformat)
                                xmlnode = createXMLNewNode(xmlresult, xmlfinal, "angle")
                                createXMLInnerTextNode(xmlresult, xmlnode, "value", angle)
                                createXMLInnerTextNode(xmlresult, xmlnode, "scale", "degree")
                            Case 106 'ss content
                                angle = globals.formatreading(eqconsts(0), numformat)
                                xmlnode = createXMLNewNode(xmlresult, xmlfinal, "angle")
                                createXMLInnerTextNode(xmlresult, xmlnode, "value", angle)
                                createXMLInnerTextNode(xmlresult, xmlnode, "scale", "degree")
                        End Select
                    End If
                    ' The secondary reading, formatted with secnumformat, is added under whatever
                    ' xmlnode last refers to. That is the reading node, or the last angle,
                    ' degreez, brix or sucrose node created just above.
                    If method.secmode > classmethods.classmethod.secondarymodes.none Then createXMLInnerTextNode(xmlresult, xmlnode, "secondary", globals.formatreading(secreading, secnumformat))
                End If

                If (config.record.limsoutputfields And classconfig.classrecordoptions.n_polstability) Then
                    xmlnode = createXMLNewNode(xmlresult, xmlfinal, "polstab")
                    createXMLInnerTextNode(xmlresult, xmlnode, "value", stabstatus)
                End If

                If (config.record.limsoutputfields And classconfig.classrecordoptions.o_odvisible) Then
                    xmlnode = createXMLNewNode(xmlresult, xmlfinal, "od")
                    ' The od value is written with one decimal. The probe temperature below is
                    ' temp(0), also with one decimal, in 'C.
                    createXMLInnerTextNode(xmlresult, xmlnode, "value", od.ToString("0.0"))
                End If

                If (config.record.limsoutputfields And classconfig.classrecordoptions.p_tempactual) Then
                    xmldiagnostic = createXMLNewNode(xmlresult, xmlfinal, "temperatures")
                    xmlnode = createXMLNewNode(xmlresult, xmldiagnostic, "probe")
                    createXMLInnerTextNode(xmlresult, xmlnode, "value", temp(0).ToString("0.0"))
                    createXMLInnerTextNode(xmlresult, xmlnode, "scale", "'C")
                End If

                If (config.record.limsoutputfields And classconfig.classrecordoptions.t_limitresult) Then
                    If (method.limits.items.Count > 0) Then
                        xmloptions = createXMLNewNode(xmlresult, xmlfinal, "limit")
                        ' The overall limit result is "pass" unless limitcount is above zero, e.g.
                        ' a limitcount of 2 gives "fail". It is written only when the method has
                        ' at least one limit.
                        Dim limitresulttext As String = "pass"
                        If (limitcount > 0) Then limitresulttext = "fail"
                        createXMLInnerTextNode(xmlresult, xmloptions, "result", limitresulttext)
                    End If
                End If

            End If 'final section of report

            'signatures
            If (config.record.limsoutputfields And (classconfig.classrecordoptions.u_submittedby Or classconfig.classrecordoptions.v_reviewedby Or classconfig.classrecordoptions.w_approvedby)) Then
                ' Each selected role gets its own child, built by outputxmlsignature from the
                ' matching signature object.
                xmlsigning = createXMLNewNode(xmlresult, xmlRoot, "signing")

                If (config.record.limsoutputfields And classconfig.classrecordoptions.u_submittedby) Then outputxmlsignature(xmlresult, xmlsigning, signaturesubmitter, "submitter")
                If (config.record.limsoutputfields And classconfig.classrecordoptions.v_reviewedby) Then outputxmlsignature(xmlresult, xmlsigning, signaturereviewer, "reviewer")
                If (config.record.limsoutputfields And classconfig.classrecordoptions.w_approvedby) Then outputxmlsignature(xmlresult, xmlsigning, signatureapprover, "approver")
            End If

            ' InnerXml returns the declaration and root as one string with no added indentation.
            ' Nothing is written to disk here.
            Return xmlresult.InnerXml
        End Function
        ''' <summary>
        ''' Writes one role element: value comes from resultstring(True), followed by name, type,
        ''' datetime, timeformat and comment. An unsigned signature gets dashes instead, so every
        ''' role element has the same six children. The datetime uses the configured date format
        ''' as-is with 24-hour HH, while timeformat lowercases the date part. Example: "dd/MM/yyyy"
        ''' gives timeformat "dd/mm/yyyy HH:mm:ss".
        ''' </summary>
        Private Sub outputxmlsignature(ByRef doc As Xml.XmlDocument, ByRef signingNode As Xml.XmlNode, ByRef signature As classsignature, ByVal name As String)
            Dim xmlsignature As Xml.XmlNode

            xmlsignature = createXMLNewNode(doc, signingNode, name)
            createXMLInnerTextNode(doc, xmlsignature, "value", signature.resultstring(True))
            If signature.result <> classsignature.signresult.notsigned Then
                createXMLInnerTextNode(doc, xmlsignature, "name", formatstringforXML(signature.name))
                createXMLInnerTextNode(doc, xmlsignature, "type", formatstringforXML(signature.type))
                createXMLInnerTextNode(doc, xmlsignature, "datetime", signature.datetime.ToString(config.datetime.currentdateformat & " HH:mm:ss"))
                createXMLInnerTextNode(doc, xmlsignature, "timeformat", config.datetime.currentdateformat.ToLower() & " HH:mm:ss")
                createXMLInnerTextNode(doc, xmlsignature, "comment", formatstringforXML(signature.comment))
            Else
                createXMLInnerTextNode(doc, xmlsignature, "name", "-")
                createXMLInnerTextNode(doc, xmlsignature, "type", "-")
                createXMLInnerTextNode(doc, xmlsignature, "datetime", "--/--/-- --:--:--")
                createXMLInnerTextNode(doc, xmlsignature, "timeformat", config.datetime.currentdateformat.ToLower() & " HH:mm:ss")
                createXMLInnerTextNode(doc, xmlsignature, "comment", "-")
            End If
        End Sub
        ''' <summary>
        ''' ReDim with bound 5 gives temp and misc six entries (0 to 5), and bound 6 gives eqconsts
        ''' seven (0 to 6). That covers eqconsts(5), which outputxml reads for sucrose. Software and
        ''' serial number are taken from instrument when the object is created. The three signatures
        ''' start cleared as not signed.
        ''' </summary>
        Public Sub New()
            'this procedure is called on instantiation of class, to set all attributes 
            ReDim Me.temp(5)
            ReDim Me.misc(5)
            Me.method = New classmethods.classmethod
            ReDim Me.eqconsts(6)
            Me.software = instrument.software(True, False, False)

            Me.serialno = instrument.serialno
            Me.servicestatus = "-,-"
            Me.signaturesubmitter = New classsignature
            Me.signaturereviewer = New classsignature
            Me.signatureapprover = New classsignature
        End Sub
        ''' <summary>
        ''' Opens the connection, sends the 24-column header and then the data, feeds paper, sends a
        ''' form feed and closes. Returns False without sending anything when the connection cannot
        ''' be opened. When the zebra printer option is set, the extra line feeds are skipped and
        ''' only the form feed is sent.
        ''' </summary>
        Public Function printresult(ByRef printer As Byte, ByRef printeripaddress As System.Net.IPAddress) As Boolean
            'Description: prints a receipt to the specified printer

            If openprinterconnection(printer, printeripaddress) Then
                print24columnheader(False, Me, printer, True) 'header
                print24columndata(Me, printer) 'body
                If (globals.config.service.usezebraprinter) Then
                Else
                    sendstringtoprinter("\r\n\r\n", printer) 'extra linefeeds to advance the paper past the printer cutter
                End If
                sendformfeedtoprinter(printer) 'eject single page label printer
                closeprinterconnection(printer)
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Compares the saved result count with two thresholds. At or above MAXSAVEDRESULTS it
        ''' shows the full notice and returns True. At or above WARNSAVEDRESULTS it shows a warning
        ''' and returns True unless the dialog returns 8. Below both, it returns False with no
        ''' dialog. The count is handed back through nosaved.
        ''' </summary>
        Public Function capacitywarnings(Optional ByRef nosaved As Long = 0) As Boolean
            capacitywarnings = False
            nosaved = noofsavedresults(False)
            If nosaved >= MAXSAVEDRESULTS Then
                globals.msgpopup.showdialog(globals.lang.names(13), globals.lang.dialogsnext(649, 4) + vbCrLf + vbCrLf + globals.lang.dialogsnext(642, 2), lang.keyrefsmuli({0, 0, 0, dialogpics.UNSAVED_MEASUREMENTS}), 9, False, False, False, False, False, False, False)
                syslog.add(classsyslog.types.info, "Saved Results full message displayed.")
                Return True
            ElseIf nosaved >= WARNSAVEDRESULTS Then
                Dim result As Integer
                result = globals.msgpopup.showdialog(globals.lang.names(13), globals.lang.dialogsnext(654, 3) + vbCrLf + vbCrLf + globals.lang.dialogsnext(642, 2), lang.keyrefsmuli({1, 0, 0, dialogpics.UNSAVED_MEASUREMENTS}), 3, False, False, False, False, False, False, False)
                If Not result = 8 Then capacitywarnings = True
                syslog.add(classsyslog.types.info, "Saved Results approaching full message displayed.")
            End If
        End Function
        ''' <summary>
        ''' Writes the filtered results to a CSV file: a header row, then one line per record, with
        ''' a running index starting at 0 as the first column. Returns True with no file written
        ''' when nothing matches the filter. Returns False if a record fails to load, a write or
        ''' close fails, or the directory cannot be created.
        ''' </summary>
        Public Function exporttocsv(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, ByVal outputfile As String, ByVal path As String, Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As Boolean
            Dim result As String = ""
            Dim success As Boolean = True
            Dim failed As Boolean = False
            Dim sw As System.IO.StreamWriter = Nothing
            Dim csvline As String
            Dim index As Integer
            Dim id As Long = 0
            Dim i As Long
            Dim dbfilter As String = ""
            Dim idtext As String = ""
            Dim result_tempdirectoryinfo As System.IO.DirectoryInfo
            ' t is a scratch result. The header comes from it while blank, and each row is loaded
            ' into this same object in turn.
            Dim t As New optics.classresult

            ' A missing filter is replaced by default filter options, so count and wheretext
            ' always receive an object.
            If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions
            i = optics.result.count(filteroptions, False)
            If i > 0 Then 'i=0 on instrument nor been used yet
                picprogress.Visible = True
                globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), globals.lang.names(130), "")
                ' path is used as the directory and also as a plain string prefix of outputfile.
                ' It must end with a separator for the file to land inside that directory.
                result_tempdirectoryinfo = New System.IO.DirectoryInfo(path)

                If Not result_tempdirectoryinfo.Exists Then
                    Try
                        result_tempdirectoryinfo.Create()
                    Catch ex As Exception
                        success = False
                    End Try
                End If

                If Not failed Then
                    SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "DATABASE_PASSWORD")
                    'determine limits
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        ' Records are walked by their key column i one at a time, without loading
                        ' all ids first. The walk starts below any key (-1) for oldest first, or
                        ' above any key (Long.MaxValue) for newest first.
                        id = -1
                    Else
                        id = Long.MaxValue
                    End If

                    'get file ready for output
                    Try
                        ' The StreamWriter creates the file, or overwrites an existing one, at
                        ' path plus outputfile.
                        sw = New System.IO.StreamWriter(path + outputfile)
                    Catch ex As Exception
                        failed = True
                    End Try
                End If

                'output column headers
                If Not failed Then
                    Try
                        sw.WriteLine("index," + t.outputcsv(True, Integer.MaxValue, False))
                    Catch ex As Exception
                        failed = True
                    End Try
                End If

                ' The loop runs once per counted record and stops early only when failed is set.
                index = 0
                While (index < i And Not failed)
                    'progress bar ++
                    globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), globals.lang.names(303) + globals.lang.names(13), (index + 1).ToString + globals.lang.names(88) + i.ToString)
                    'create filter
                    dbfilter = t.wheretext(filteroptions)
                    ' The user filter is wrapped in parentheses so that any "or" inside it cannot
                    ' combine with the appended key bound.
                    If dbfilter <> "" Then dbfilter = "(" + dbfilter + ") and "
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        dbfilter += "(i >= " + id.ToString + ")"
                        ' The next record is the smallest i at or above id (oldest first) or the
                        ' largest at or below id (newest first). After each row, id steps one past
                        ' it. Example, oldest first with matching keys 3, 7 and 9: id -1 finds 3,
                        ' id 4 finds 7, and id 8 finds 9.
                        SQL.Get_Text_Generic("min(i)", "results", dbfilter, idtext)
                    Else
                        dbfilter += "(i <= " + id.ToString + ")"
                        SQL.Get_Text_Generic("max(i)", "results", dbfilter, idtext)
                    End If
                    id = Convert.ToInt64(idtext)

                    'get data set
                    If t.loadfromdatabase(id, True, True) Then 'csv line is consructed
                        ' A record that fails to load writes an "error" line and clears success,
                        ' but the loop continues with later records. A failed write sets failed,
                        ' which ends the loop.
                        csvline = index.ToString + "," + t.outputcsv(False, Integer.MaxValue, False)
                    Else
                        csvline = "error"
                        success = False
                    End If

                    'write
                    Try
                        sw.WriteLine(csvline)
                    Catch ex As Exception
                        failed = True
                        success = False
                    End Try

                    ' The step of one after each found key keeps the next min or max query from
                    ' returning the same record again.
                    index += 1
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        id += 1
                    Else
                        id -= 1
                    End If
                End While

                ' The database is closed before the writer. A failure to close the file also
                ' counts as failed and brings up the error dialog.
                SQL.DB_Open(False, "", "")
                'clean up
                Try
                    sw.Close()
                Catch ex As Exception
                    failed = True
                End Try

                SQL.DB_Open(False, "", "")
                If failed Then
                    globals.msgpopup.showdialog(globals.lang.dialogs(9), globals.lang.dialogs(282), lang.keyrefsmuli({1, 0, 0, 0}), 9, False, False, False, False, False, False, False)
                    success = False
                End If
                picprogress.Visible = False
            End If
            Return success
        End Function
        ''' <summary>
        ''' Walks the matching records with the same key stepping as exporttocsv, but sets each
        ''' record's exported column to 1 instead of writing a file. The loop runs only if the
        ''' database opened. The info entry is logged only when success is still True at the end.
        ''' </summary>
        Public Function markasexported(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, ByVal filteroptions As classconfig.classlogoptions.classfilteroptions) As Boolean
            Dim idtext As String = ""
            Dim success As Boolean = True
            Dim dbfilter As String = ""
            Dim index As Long = 0
            Dim indexid As Integer = 0
            Dim id As Long = 0
            Dim i As Long

            i = count(filteroptions, False)
            If i > 0 Then 'i=0 on instrument nor been used yet
                success = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "DATABASE_PASSWORD")
                'determine limits
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    id = -1
                Else
                    id = Long.MaxValue
                End If

                picprogress.Visible = True
                While (index < i And success)
                    'progress bar ++
                    globals.drawprogress(picprogress, picboxIcon, globals.lang.names(120), "Recording exports", (index + 1).ToString + globals.lang.names(88) + i.ToString)
                    'create filter
                    dbfilter = optics.result.wheretext(filteroptions)
                    If dbfilter <> "" Then dbfilter = "(" + dbfilter + ") and "
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        dbfilter += "(i >= " + id.ToString + ")"
                        SQL.Get_Text_Generic("min(i)", "results", dbfilter, idtext)
                    Else
                        dbfilter += "(i <= " + id.ToString + ")"
                        SQL.Get_Text_Generic("max(i)", "results", dbfilter, idtext)
                    End If
                    id = Convert.ToInt64(idtext)

                    'record as exported
                    SQL.Set_Text_Generic("exported", "results", "i=" + id.ToString, 1)

                    index += 1
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        id += 1
                    Else
                        id -= 1
                    End If
                End While
                SQL.DB_Open(False, "", "")
                If success Then globals.syslog.add(classsyslog.types.info, "Exported results marked as exported.")
                picprogress.Visible = False
            End If
            Return success
        End Function
        ''' <summary>
        ''' Opens the results database and calls Ensure_ColumnWidth for each listed text column,
        ''' with 24 for most columns and 100 for batch. The database is closed afterwards.
        ''' </summary>
        Public Function updatedatabaseifrequired() As Boolean
            updatedatabaseifrequired = SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "DATABASE_PASSWORD")
            updatedatabaseifrequired = SQL.Ensure_ColumnWidth("results", "location", 24)
            updatedatabaseifrequired = SQL.Ensure_ColumnWidth("results", "usertype", 24)
            updatedatabaseifrequired = SQL.Ensure_ColumnWidth("results", "submitter", 24)
            updatedatabaseifrequired = SQL.Ensure_ColumnWidth("results", "submittertype", 24)
            updatedatabaseifrequired = SQL.Ensure_ColumnWidth("results", "reviewer", 24)
            updatedatabaseifrequired = SQL.Ensure_ColumnWidth("results", "reviewertype", 24)
            updatedatabaseifrequired = SQL.Ensure_ColumnWidth("results", "approver", 24)
            updatedatabaseifrequired = SQL.Ensure_ColumnWidth("results", "approvertype", 24)
            updatedatabaseifrequired = SQL.Ensure_ColumnWidth("results", "batch", 100)
            SQL.DB_Open(False, "", "")
        End Function

        Partial Public Class classsignature
            ''' <summary>
            ''' The constructor delegates to clear, so a new signature starts in the same state as a
            ''' reset one.
            ''' </summary>
            Public Sub New()
                Me.clear()
            End Sub
            ''' <summary>
            ''' A reset leaves empty strings and the notsigned result, and stamps datetime with the
            ''' current time. An unsigned signature therefore still carries a date, which the
            ''' dataonly output writes.
            ''' </summary>
            Public Sub [clear]()
                name = ""
                type = ""
                result = signresult.notsigned
                comment = ""
                datetime = Now
            End Sub

            ''' <summary>
            ''' The four modes come in matched pairs. columnsonly and dataonly use the order name,
            ''' type, result, comment, date. The CSV pair uses result, name, type, comment, date.
            ''' Example: objectname "reviewer" in columnsonlycsv gives
            ''' "reviewerresult,reviewername,reviewertype,reviewercomment,reviewerdate". Any other
            ''' mode returns an empty string.
            ''' </summary>
            Public Function output(ByVal outputmode As classresult.outputmodes, Optional ByVal objectname As String = "") As String
                Dim outputstring As String = ""
                If outputmode = classresult.outputmodes.columnsonly Then outputstring = objectname + "," + objectname + "type," + objectname + "result," + objectname + "comment," + objectname + "date"
                ' The dataonly mode builds an SQL value list. Text goes through SQL.FormatString
                ' inside single quotes, result is written as its numeric enum value without
                ' quotes, and the date uses SQL.FormatDateAsString.
                If outputmode = classresult.outputmodes.dataonly Then outputstring = "'" + SQL.FormatString(name) + "','" + SQL.FormatString(type) + "'," + CStr(result) + ",'" + SQL.FormatString(comment) + "','" + SQL.FormatDateAsString(datetime) + "'"
                If outputmode = classresult.outputmodes.columnsonlycsv Then outputstring = objectname + "result," + objectname + "name," + objectname + "type," + objectname + "comment," + objectname + "date"
                If outputmode = classresult.outputmodes.dataonlycsv Then
                    ' An unsigned signature writes only its result text followed by four empty
                    ' fields. That keeps five columns, in line with the columnsonlycsv header.
                    If result = classsignature.signresult.notsigned Then
                        outputstring = CStr(resultstring(False)) + ",,,,"
                    Else
                        ' A signed entry writes name and type as they are, while the comment goes
                        ' through SQL.FormatString and the date through SQL.FormatDateAsString.
                        outputstring = resultstring(False) + "," + name + "," + type + "," + SQL.FormatString(comment) + "," + SQL.FormatDateAsString(datetime)
                    End If
                End If
                Return outputstring
            End Function

        End Class


    End Class
End Module
