' Turns the polarimeter's averaged phase into a finished reading. calcpol first decides whether a
' reading may be taken. It then applies zero-offset, optical-density, range, temperature, span,
' multiplier and wavelength corrections to reach workings.degree, and converts that through the
' selected method's scale equation into result.reading. The module fields result, workings and
' calib carry state between calls, and calcpol fills result with reading, temperatures, status,
' limits and instrument details before marking it readingtaken. setupvariables runs before the
' scale branches because the user-defined purity equation reads the variables it loads, and the
' remaining functions are polynomial or constant lookups used along that path.
Imports ADP400.polsensor

Partial Public Module optics

    ''' <summary>
    ''' Shared reading record: calcpol overwrites its fields on each completed reading and reads its
    ''' saved state to decide whether to run at all.
    ''' </summary>
    Public result As New classresult
    Public statresults As New classstatresult  'Not used
    ''' <summary>
    ''' Holds the output of each correction stage in calcpol, from raw phase to degree, so each
    ''' later stage and the scale equations read the previous stage's value.
    ''' </summary>
    Public workings As New classworkings
    ''' <summary>
    ''' Supplies the wavelength constant, LED setpoint, span constant and last zero and span details
    ''' that calcpol reads; nothing in this module writes it.
    ''' </summary>
    Public calib As New classcalib
    Public darkavgnoise As Single
    Public maxmd As Single
    ''' <summary>
    ''' Added to the averaged phase to give workings.phasezero; as a module field it persists across
    ''' calcpol calls.
    ''' </summary>
    Public phaseavgzerooff As Double
    ''' <summary>
    ''' Index into pol.temps; calcpol reads this slot for the temperature correction and copies it
    ''' to result.temp(0).
    ''' </summary>
    Public Const TEMPDEGC As Byte = 0 'tec.teccontrol.tempdegc = nominated cuvette temp
    ''' <summary>
    ''' Slot of pol.temps used by the wavelength correction branch and copied to result.temp(1).
    ''' </summary>
    Public Const TEMPPCB As Byte = 1 '(lamp temperature) tec.teccontrol.temppcb = pcb temp
    Public Const TEMPPOL As Byte = 2
    ''' <summary>
    ''' STABSTATUS_ values index stabstatusvalue, so they must stay 0 to 2 in step with that array.
    ''' </summary>
    Public Const STABSTATUS_NO As Byte = 0
    Public Const STABSTATUS_UN As Byte = 1
    Public Const STABSTATUS_OK As Byte = 2
    Public stabstatusvalue() As String = {"No", "Un", "Ok"}
    Public Av As Integer
    Public WARNSAVEDRESULTS As Integer = 9000
    Public MAXSAVEDRESULTS As Integer = 10000

    ''' <summary>
    ''' SCALEI_ values are compared with the selected method's scaleequation in calcpol and
    ''' setupvariables to choose how degree becomes the reading.
    ''' </summary>
    Public Const SCALEI_A As Byte = 100 'angle
    Public Const SCALEI_Z As Byte = 101 'z concentrative
    Public Const SCALEI_SR As Byte = 102 'specific rotation
    Public Const SCALEI_CON As Byte = 103 'concentration
    Public Const SCALEI_PU As Byte = 104
    Public Const SCALEI_PI As Byte = 105
    Public Const SCALEI_PC As Byte = 106 'pol cor
    Public Const SCALEI_SRM As Byte = 107
    ''' <summary>
    ''' calcpol applies the method multiplier for this value as it does for the angle and Z scales.
    ''' </summary>
    Public Const SCALEI_UDS As Byte = 1 'user degree shift (for specific rotation)
    Public Const SCALEI_UDE As Byte = 2 'user degree equations (for concentration)

    Public Const TCI_NC As Byte = 0 'no correction
    Public Const TCI_SC As Byte = 1 'sugar
    Public Const TCI_QC As Byte = 2 'quartz
    Public Const SCALE_RI As Byte = 0
    Public Const SCALE_BRIX As Byte = 1
    Public Const SCALE_EQU_RI As Byte = 0
    Public Const SCALE_EQU_POLY As Byte = 1
    Public Const SCALE_EQU_OFFSET As Byte = 2
    Public Const SCALE_EQU_BX As Byte = 98
    ''' <summary>
    ''' TC_ strings are matched against the method's tc text in calcpol; any other text is looked up
    ''' by name in globals.tcs as a user coefficient.
    ''' </summary>
    Public Const TC_NC As String = "none" 'no correction
    Public Const TC_SC As String = "sugar"
    Public Const TC_QC As String = "quartz"
    Public Const TC_TC As String = "tropical sugar"
    Public Const TC_AC As Byte = 3
    Public Const TC_EQU_NONE As Byte = 0
    Public Const TC_EQU_POLY As Byte = 1
    Public Const TC_EQU_SUGAR As Byte = 2
    Public Const TC_EQU_AG As Byte = 3
    Public Const TC_EQU_TROPSUGAR As Byte = 4


    'scale equations (pol)
    Public Const SCALE_SR_ANGLE As Byte = 0 'Angle (°)
    Public Const SCALE_SR_FIXED As Byte = 1 'Fixed
    Public Const SCALE_SR_CONC As Byte = 3  'Concentration              (Specific Rotation - Tropical sugar) equation
    Public Const SCALE_SRM_MOISTURE As Byte = 4 'Moisture equation

    Public Const SCALE_CON_ANGLE As Byte = 0
    Public Const SCALE_CON_FIXED As Byte = 1
    Public Const SCALE_CON_SR As Byte = 2

    Public Const SCALE_PU_Z As Byte = 0
    Public Const SCALE_PU_REFRACT As Byte = 1
    Public Const SCALE_PU_CONST As Byte = 2
    Public Const SCALE_PU_EQUATION As Byte = 3
    Public Const SCALE_PU_CSVCOL As Byte = 4
    ''' <summary>
    ''' SCALE_PU_BRIX and SCALE_PU_DENSITY reuse the values 3 and 4 of SCALE_PU_EQUATION and
    ''' SCALE_PU_CSVCOL, so which meaning applies depends on the array they index.
    ''' </summary>
    Public Const SCALE_PU_BRIX As Byte = 3 'constant
    Public Const SCALE_PU_DENSITY As Byte = 4 'constant
    Public Const SCALE_PU_SUCROSE As Byte = 5 'constant
    Public Const SCALE_PU_POL As Byte = 6 'constant
    Public Const SCALE_PI_ANGLE As Byte = 0
    Public Const SCALE_PI_FIXED As Byte = 1
    Public Const SCALE_PI_CONC As Byte = 3

    Public Const SCALE_PC_ANGLE As Byte = 0
    Public Const SCALE_PC_FIXED As Byte = 1
    Public Const SCALE_PC_CSTART As Byte = 2
    Public Const SCALE_PC_CONC As Byte = 3
    Public Const SCALE_PC_RSTART As Byte = 4
    Public Const SCALE_PC_REND As Byte = 5

    Public Const SCALE_PU_REFRACT_MANUAL As Byte = 0
    Public Const SCALE_PU_REFRACT_RFMRS232 As Byte = 1
    Public Const SCALE_PU_REFRACT_RFMNETWORK As Byte = 2
    'Read special functions (pol)
    Public Const PURITYEQU_STD As Byte = 0
    Public Const PURITYEQU_EQA As Byte = 1
    Public Const PURITYEQU_EQB As Byte = 2
    Public Const PURITYEQU_UDE As Byte = 3
    'Pol purity SDB constants
    Public Const EQCONTS_ACID As Byte = 0
    ''' <summary>
    ''' When the scale constant at EQCONTS_OFFSET is 0, calcpol copies the method's stored
    ''' concentration into result.eqconsts(3).
    ''' </summary>
    Public Const EQCONTS_OFFSET As Byte = 1
    Public Const EQCONTS_SCALER As Byte = 2
    Public Const EQCONTS_SPARE0 As Byte = 3

    Public Const RESOLLOW As Byte = 0
    Public Const RESOLMED As Byte = 1
    Public Const RESOLHIGH As Byte = 2
    Public Const RESOLAUTO As Byte = 3
    Private Const InStr_readdebug As Byte = 1

    ''' <summary>
    ''' Evaluates the scale's polynomial in (rivalue + offset) from its consts. Equations 100, 101,
    ''' 105 and 1 use a fifth-order polynomial; 102 uses a cubic plus consts(4), all multiplied by
    ''' consts(5); any other equation yields 0. Example: consts {0, 2, 0, 0, 0, 0}, offset 0.5 and
    ''' rivalue 1 give 2 × 1.5 = 3 for equation 100. scaleno is used directly as an index with no
    ''' range check.
    ''' </summary>
    Public Function rescaleri(ByVal rivalue As Double, ByVal scaleno As Byte) As Double

        Select Case globals.scales.items(scaleno).equation
            Case 100, 101, 105, 1 'pol
                rescaleri = globals.scales.items(scaleno).consts(0) _
                            + globals.scales.items(scaleno).consts(1) * (rivalue + globals.scales.items(scaleno).offset) _
                            + globals.scales.items(scaleno).consts(2) * (rivalue + globals.scales.items(scaleno).offset) ^ 2 _
                            + globals.scales.items(scaleno).consts(3) * (rivalue + globals.scales.items(scaleno).offset) ^ 3 _
                            + globals.scales.items(scaleno).consts(4) * (rivalue + globals.scales.items(scaleno).offset) ^ 4 _
                            + globals.scales.items(scaleno).consts(5) * (rivalue + globals.scales.items(scaleno).offset) ^ 5
            Case 102 'sr
                rescaleri = globals.scales.items(scaleno).consts(0) _
                            + globals.scales.items(scaleno).consts(1) * (rivalue + globals.scales.items(scaleno).offset) _
                            + globals.scales.items(scaleno).consts(2) * (rivalue + globals.scales.items(scaleno).offset) ^ 2 _
                            + globals.scales.items(scaleno).consts(3) * (rivalue + globals.scales.items(scaleno).offset) ^ 3 _
                            + globals.scales.items(scaleno).consts(4)
                ' The whole sum, constant included, is scaled here, so a consts(5) of 0 forces a
                ' result of 0.
                rescaleri *= globals.scales.items(scaleno).consts(5)
            Case Else
                rescaleri = 0
        End Select
    End Function

    ''' <summary>
    ''' Resolves the auto setting (3) to a concrete level: readri below highri gives 2, at or above
    ''' it gives 1; e.g. readri 1.40 with highri 1.45 gives 2. Any other resol passes through
    ''' unchanged.
    ''' </summary>
    Public Function calcresol(ByVal resol As Integer, ByVal readri As Double, ByVal highri As Double) As Integer

        If resol = 3 Then 'auto
            If readri < highri Then
                calcresol = 2
            Else
                calcresol = 1
            End If
        Else
            calcresol = resol
        End If

    End Function

    ''' <summary>
    ''' Packs a display format from scaledform, whose upper nibble and low three bits hold two digit
    ''' counts, with bit 3 copied through as a flag. Raising resol adds to the upper count and takes
    ''' the same amount from the low count. Example: &amp;H23 with resol 1 stays &amp;H23; with
    ''' resol 2 the upper field becomes 2 - 1 + 2 = 3 and the low field 3 + 1 - 2 = 2, giving
    ''' &amp;H32.
    ''' </summary>
    Public Function calcnumformat(ByVal scaledform As Integer, ByVal resol As Integer) As Integer
        Dim tempnd As Integer = resol

        ' A zero upper nibble leaves the upper field at 0 whatever resol is; a nonzero mask counts
        ' as True.
        If (scaledform And &HF0%) Then
            calcnumformat = (((scaledform And &HF0%) >> 4) - 1 + tempnd) << 4
        Else
            calcnumformat = 0
        End If
        calcnumformat += (scaledform And &H7%) + 1 - tempnd
        calcnumformat += scaledform And &H8%
    End Function

    ''' <summary>
    ''' Returns a phase correction that grows with optical density above 0.5. The polynomial has no
    ''' constant term and is taken in e^absodval - e^0.5, so it starts from 0 at 0.5 and meets the
    ''' zero branch without a step.
    ''' </summary>
    Private Function odphasecorrection(ByVal absodval As Single) As Single
        Dim polcoeff() As Single = New Single() {-1.06705E-09, 1.663854E-07, -9.01487E-06, -9.381365E-05, 0.0003461472}
        Dim modod As Single
        If absodval > 0.5 Then
            modod = Math.Exp(absodval) - Math.Exp(0.5)
            odphasecorrection = polcoeff(0) * modod ^ 5
            odphasecorrection += polcoeff(1) * modod ^ 4
            odphasecorrection += polcoeff(2) * modod ^ 3
            odphasecorrection += polcoeff(3) * modod ^ 2
            odphasecorrection += polcoeff(4) * modod
        Else
            odphasecorrection = 0
        End If

    End Function
    ''' <summary>
    ''' Builds a complete reading in result. Without force, the first block uses dotzero to decide
    ''' whether the current pol state allows a reading; with force every gate is skipped. It then
    ''' chains the corrections through workings, converts workings.degree by the method's scale
    ''' equation, and stamps result with status, time, limits and instrument data. readingtype only
    ''' decides whether limits are calculated.
    ''' </summary>
    Public Sub calcpol(Optional ByVal force As Boolean = False, Optional ByVal refreshsource As Boolean = True, Optional ByRef readingtype As optics.resultreadtypes = optics.resultreadtypes.measurement)
        Dim dotzero As Boolean = False 'for cfr - zero when blocked to true
        If Not (force) Then
            ' Under cfr protection a reading that has been zeroed is left untouched.
            If users.protectionlevel = classusers.protectionlevels.cfr And result.saved = enumsaved.readingzeroed Then Exit Sub
            ' With a stability mode set, a reading is allowed once the buffer-full timer has run
            ' longer than stability.noof seconds. Mode 1 needs nothing more; other modes also need
            ' the TEC in-tolerance timer past the same time. The <= stabilising tests rely on the
            ' numeric order of enumsaved.
            If methods.selectedmethod.stability.mode <> 0 Then 'Status only - do not pause reading
                If pol.timerBufferFull.Elapsed.TotalSeconds > methods.selectedmethod.stability.noof Then
                    If methods.selectedmethod.stability.mode = 1 Then 'obscured path
                        If result.saved <= enumsaved.stabilising Then
                            dotzero = True
                        End If
                    Else 'temp control
                        If teccontrol.timerInStabTol.Elapsed.TotalSeconds > methods.selectedmethod.stability.noof Then
                            If result.saved <= enumsaved.stabilising Then
                                dotzero = True
                            End If
                        End If
                    End If
                Else
                    dotzero = False
                End If
            Else
                ' Without a stability mode, cfr readings wait until the buffer-full timer is
                ' running; other protection levels may always read.
                If users.protectionlevel = classusers.protectionlevels.cfr Then
                    If pol.timerBufferFull.IsRunning Then
                        If result.saved <= enumsaved.stabilising Then
                            dotzero = True
                        End If
                    End If
                Else
                    dotzero = True
                End If
            End If
            ' Once a reading is taken under cfr, later unforced calls exit here, holding the
            ' result until result.saved drops below readingtaken.
            If users.protectionlevel = classusers.protectionlevels.cfr AndAlso result.saved >= enumsaved.readingtaken Then Exit Sub
            If Not (force) Then
                If result.saved = enumsaved.readingspanned Then Exit Sub
                If Not dotzero Then
                    ' A call that may not read yet still moves noreading to stabilising, so the
                    ' saved state shows a reading is pending.
                    If result.saved = enumsaved.noreading Then
                        result.saved = enumsaved.stabilising
                    End If
                    Exit Sub
                End If
            End If
        Else
            dotzero = True
        End If

        ' When refreshsource is False the previous workings.phase and temperature are reused, so a
        ' recalculation reworks the same raw data.
        If refreshsource Then
            workings.phase = pol.phaseavg
            If globals.instrument.usepeltier Then
                ' Temperatures are rounded to two decimals by scaling by 100 and converting to
                ' Long; e.g. 21.456 becomes 2146 and then 21.46. The peltier path takes the TEC
                ' reading, the other rounds the stored sensor value in place.
                pol.temps(optics.TEMPDEGC) = CLng(teccontrol.tempdegc(optics.TEMPDEGC) * 100.0F) / 100.0
            Else

                pol.temps(optics.TEMPDEGC) = CLng(pol.temps(optics.TEMPDEGC) * 100.0F) / 100.0

            End If


        End If
        workings.phasezero = workings.phase + phaseavgzerooff

        'Test correct for SUPPRESSION OF NOISE <0.02 SCALED OD
        workings.phaseod = workings.phasezero - odphasecorrection(pol.absod)

        ' divid picks the half of the range table: 0 for negative phaseod, 7 for zero or positive.
        ' The method range must be 0 to 6 to stay inside the 14-entry table.
        Dim divid As Integer
        If workings.phaseod < 0.0# Then
            divid = 0
        Else
            divid = 7
        End If

        ' For angle scales the table entry × 180 - 360 is added. Example: range 2 with phaseod 30
        ' reads entry 9 (value 1) and subtracts 180, giving -150; with phaseod -30 it reads entry
        ' 2 (value 2) and adds 0, leaving -30. Other scales use phaseod unchanged.
        If globals.methods.items(methods.selected).scaleequation = optics.SCALEI_A Then
            'Community 49 - added multiplier to range
            workings.phaserange = workings.phaseod + (New Integer() {1, 1, 2, 2, 3, 3, 4, 0, 1, 1, 2, 2, 3, 3}(methods.items(methods.selected).range + divid) * 180 - 360) 'This gets to equivalent zero range on dial angle and 360 + extends measurement to select units unit - v27
        Else
            workings.phaserange = workings.phaseod
        End If


        Dim modtc(3) As Double

        ' modtc(0) is a factor from the difference between pol.cvled and calib.current.vledsp; it
        ' is 1 when they match and is used only on the non-pcb branch below.
        modtc(0) = 1 + calib.wavconst * (pol.cvled - calib.current.vledsp)

        ' Reference temperature for the correction; the tropical sugar option alone moves it to
        ' 27.5.
        Dim tcdefaulttemp As Double = 20.0#
        If methods.items(methods.selected).tc = TC_SC Then
            modtc(1) = sutc(instrument.wavelength, workings.phaserange)
        ElseIf methods.items(methods.selected).tc = TC_QC Then
            modtc(1) = quartztc(instrument.wavelength)
        ElseIf methods.items(methods.selected).tc = TC_NC Then
            modtc(1) = 0
        ElseIf methods.items(methods.selected).tc = TC_TC Then
            tcdefaulttemp = 27.5
            modtc(1) = tropicalsutc(instrument.wavelength, workings.phaserange)
        Else
            ' Any other tc text is looked up by name in globals.tcs, and its first constant
            ' becomes the coefficient.
            modtc(1) = globals.tcs.items(tcs.findindex(methods.items(methods.selected).tc, True)).consts(0) 'specific for tc method... so user set
        End If

        ' Turns the coefficient k into a divisor 1 + k(T - Tref). Example: k -0.0003643362 at 25
        ' °C with Tref 20 gives 0.998178, so phasetc comes out about 0.18% above phaserange; with
        ' no correction k is 0 and the divisor is 1.
        modtc(1) = 1 + ((modtc(1) * (pol.temps(optics.TEMPDEGC) - tcdefaulttemp)))

        'calc temp consts
        workings.phasetc = workings.phaserange / modtc(1)

        ' Span calibration is a plain multiplier, applied after the temperature correction.
        workings.phasespan = workings.phasetc * calib.current.spanconst

        ' The method multiplier is applied for angle, Z and value-1 scale equations; all others
        ' pass phasespan on unchanged.
        If globals.methods.items(globals.methods.selected).scaleequation() = optics.SCALEI_A Or globals.methods.items(globals.methods.selected).scaleequation() = optics.SCALEI_Z Or globals.methods.items(methods.selected).scaleequation = optics.SCALEI_UDS Then
            workings.phasemulti = workings.phasespan * globals.methods.items(methods.selected).multi
        Else
            workings.phasemulti = workings.phasespan
        End If

        Const mod850 As Double = 28.1701
        ' The pcb-temperature correction runs when the wavelength is not 589 and wavecorrmethod850
        ' is nonzero; otherwise the value is divided by modtc(0). The branches exclude each other,
        ' so modtc(0) has no effect on the first.
        If Not (instrument.wavelength = 589 Or instrument.wavecorrmethod850 = 0) Then
            workings.degree = workings.phasemulti - (workings.phasemulti / mod850) * (instrument.wavecorrconsttemp * (pol.temps(optics.TEMPPCB) - instrument.wavecorrspantemp)) 'Correct to 589nm if ~850nm
        Else
            workings.degree = workings.phasemulti / modtc(0)
        End If

        ' Outside debug mode, degree is rounded through CLng to the nearest multiple of 1/2888;
        ' debug mode keeps the unrounded value.
        If config.service.debugmode = classconfig.classservice.debugmodes.off Then workings.degree = CLng(workings.degree * 2888) / 2888

        result.tubelength = globals.methods.items(methods.selected).tubelength

        ' Loads the calculator variables from workings.degree, which must already be final for the
        ' purity branch below.
        setupvariables()

        If globals.methods.items(globals.methods.selected).scaleequation() = SCALEI_SR Then
            ' When the method's eqconsts(1) flag is 1, the method's concentration replaces the
            ' result's; otherwise the value already in result.eqconsts(3) is used.
            If globals.methods.items(globals.methods.selected).eqconsts(1) = 1 Then result.eqconsts(3) = globals.methods.items(globals.methods.selected).eqconsts(3)
            result.eqconsts(0) = workings.degree  'save for ISSUE 3 of 37-683
            ' Reading = degree / (concentration % / 100 × tube length in dm). Example: 6.65° with
            ' 10% and 1 dm gives 66.5. A zero tube length or concentration gives the 9999999
            ' over-scale value instead of dividing.
            If result.tubelength <> 0 And result.eqconsts(3) <> 0 Then 'Community 27
                'Community 49 - re-format for spanconst as % conc
                result.reading = workings.degree / ((result.eqconsts(3) / 100) * result.tubelengthdm())
            Else
                result.reading = 9999999 'SCALE_OVER
            End If
        ElseIf globals.methods.items(globals.methods.selected).scaleequation() = SCALEI_SRM Then
            result.eqconsts(0) = workings.degree  'save for ISSUE 3 of 37-683
            If result.tubelength <> 0 And result.eqconsts(3) <> 0 Then
                ' Same form as specific rotation with an extra (100 - eqconsts(4)) / 100 factor;
                ' e.g. eqconsts(4) of 10 divides by a further 0.9. eqconsts(3) is taken as it
                ' already stands in result.
                result.reading = workings.degree / ((result.eqconsts(3) / 100) * ((100 - result.eqconsts(4)) / 100) * result.tubelengthdm())
            Else
                result.reading = 9999999 'SCALE_OVER
            End If
        ElseIf globals.methods.items(globals.methods.selected).scaleequation() = SCALEI_CON Then
            If globals.methods.items(globals.methods.selected).eqconsts(1) = 1 Then result.eqconsts(2) = globals.methods.items(globals.methods.selected).eqconsts(2)
            ' Concentration = degree / (eqconsts(2) × tube length in dm), guarded against zero the
            ' same way.
            If result.tubelength <> 0 And result.eqconsts(2) <> 0 Then 'Community 27 - added tubelength <> 0
                'Community 49 - re-format for tube/conc as % conc
                result.reading = workings.degree / (result.eqconsts(2) * result.tubelengthdm())
            Else
                result.reading = 9999999 'SCALE_OVER
            End If
            result.eqconsts(0) = workings.degree  'save for ISSUE 3 of 37-683
        ElseIf globals.methods.items(globals.methods.selected).scaleequation() = SCALEI_PU Then
            ' Purity works from the degree rescaled to the scale named "iss (°z)", stored in
            ' eqconsts(0) before the equation is chosen.
            result.eqconsts(0) = rescaleri(workings.degree, scales.findindex("iss (°z)", True)) 'ISSUE3 of 37-683
            ' The purity equation is picked by the string csvequation returns for the scale's
            ' SCALE_PU_EQUATION constant, matched against the PURITYEQU_ numbers; unmatched values
            ' give the over-scale value.
            Dim returnequation As String = globals.rfmcollectdata.csvequation(globals.scales.items(scales.findindex(methods.items(methods.selected).scale, True)).consts(SCALE_PU_EQUATION))
            Select Case returnequation
                Case PURITYEQU_STD
                    Dim ztosucroseconst As Double = scales.items(scales.findindex(methods.items(methods.selected).scale, True)).consts(SCALE_PU_CONST)
                    ' Density comes from the Brix value in eqconsts(3) and is stored in
                    ' eqconsts(4). Reading = Z × constant / (density × Brix), and eqconsts(6)
                    ' holds Z × constant / density / 100.
                    result.eqconsts(4) = brixtodensity(result.eqconsts(3))
                    If result.eqconsts(3) <> 0 And result.eqconsts(4) <> 0 Then
                        result.eqconsts(6) = result.eqconsts(0) * ztosucroseconst / result.eqconsts(4) / 100.0 'Round to 2dp in standard reporting and display
                        result.reading = (result.eqconsts(0) * ztosucroseconst) / (result.eqconsts(4) * result.eqconsts(3))
                    Else
                        result.reading = 9999999 'SCALE_OVER
                    End If
                Case PURITYEQU_EQA
                    ' A nonzero Brix counts as True here; reading = Z / Brix × 100.
                    If result.eqconsts(3) Then
                        result.reading = result.eqconsts(0) / result.eqconsts(3) * 100 'convert zcs to power to 100% pol, 13.2°S = 100% POL
                    Else
                        result.reading = 9999999 'SCALE_OVER
                    End If
                Case PURITYEQU_EQB
                    ' eqconsts(5) holds the lookup factor for this Brix times Z, and purity is
                    ' that divided by Brix × 100.
                    result.eqconsts(5) = sapurityfactorlookup(result.eqconsts(3)) * result.eqconsts(0)
                    If result.eqconsts(3) Then
                        result.reading = result.eqconsts(5) / result.eqconsts(3) * 100
                    Else
                        result.reading = 9999999 'SCALE_OVER
                    End If
                Case PURITYEQU_UDE 'special function
                    Dim udepurity As String
                    ' The configured equation text is prepared and evaluated against the variables
                    ' loaded by setupvariables: degreea, degreez, temp, brix, purityconst and
                    ' density.
                    udepurity = udecalculator.prepareforcalc(globals.config.read.purityudequation)
                    udepurity = udecalculator.EnumArgument(udepurity, Nothing)
                    result.reading = udecalculator.calcBracketEqu(udepurity, Nothing)
                Case Else
                    result.reading = 9999999 'SCALE_OVER
            End Select

        ElseIf globals.methods.items(globals.methods.selected).scaleequation() = SCALEI_PI Then
            ' When the scale's EQCONTS_OFFSET constant is 0 the method's concentration is used;
            ' otherwise the one already in result.
            If globals.scales.items(scales.findindex(methods.items(methods.selected).scale, True)).consts(EQCONTS_OFFSET) = 0 Then result.eqconsts(3) = globals.methods.items(globals.methods.selected).eqconsts(3)
            result.eqconsts(0) = workings.degree  'save for ISSUE 3 of 37-683
            ' The degree is divided by tube length and concentration before scaling by 158.874.
            ' Example: a degree of 0 gives 10.57 / 13.71 × 100 ≈ 77.1.
            If result.tubelength <> 0 And result.eqconsts(3) <> 0 Then
                'Community 49 - re-format for boxcon in %, maximised fuel @ 98.6%
                result.reading = (10.57 - result.eqconsts(0) / result.tubelengthdm() / result.eqconsts(3) * 158.874) / 13.71 * 100
            Else
                result.reading = 9999999 'SCALE_OVER
            End If

        ElseIf globals.methods.items(globals.methods.selected).scaleequation() = SCALEI_PC Then
            If globals.scales.items(scales.findindex(methods.items(methods.selected).scale, True)).consts(EQCONTS_OFFSET) = 0 Then
                result.eqconsts(3) = globals.methods.items(globals.methods.selected).eqconsts(3)
            End If
            result.eqconsts(0) = workings.degree
            ' Constants 2, 4 and 5 always come from the method; constant 3 follows the same offset
            ' rule as the branch above.
            result.eqconsts(2) = globals.methods.items(globals.methods.selected).eqconsts(2)
            result.eqconsts(4) = globals.methods.items(globals.methods.selected).eqconsts(4)
            result.eqconsts(5) = globals.methods.items(globals.methods.selected).eqconsts(5)
            'Community 49 - removed tube length criteria
            If result.eqconsts(3) <> 0 And (result.eqconsts(4) - result.eqconsts(5)) <> 0 Then
                ' Reading = (degree × c2 / c3 - c4) / (c4 - c5) × 100, guarded against c3 = 0 and
                ' c4 = c5 rather than tube length. Example: c2 1, c3 1, c4 10, c5 0 and a degree
                ' of 15 give 50.
                result.reading = (result.eqconsts(0) * result.eqconsts(2) / result.eqconsts(3) - result.eqconsts(4)) / (result.eqconsts(4) - result.eqconsts(5)) * 100
            Else
                result.reading = 9999999 'SCALE_OVER
            End If
        Else
            ' Any other scale equation is a plain polynomial of degree, using the method's scale
            ' through rescaleri.
            result.reading = rescaleri(workings.degree, scales.findindex(methods.items(methods.selected).scale, True)) 'consts already set up in program
        End If

        result.numformat = calcdform(scales.items(scales.findindex(methods.items(methods.selected).scale, True)).dform)

        result.od = pol.od
        result.temp(0) = pol.temps(optics.TEMPDEGC)
        result.temp(1) = pol.temps(optics.TEMPPCB)
        methods.copycontents(methods.selectedmethod, result.method)
        ' Status is No when the buffer is blocked, or when an unforced call is made with autozero
        ' other than 2; forced calls skip that second test.
        If pol.polbufstatus = classPol.polbufstatuses.blocked Or (Not (force) And Not (autozero = 2)) Then
            result.stabstatus = stabstatusvalue(STABSTATUS_NO)
        ElseIf pol.polbufstatus = classPol.polbufstatuses.unstable Then
            result.stabstatus = stabstatusvalue(STABSTATUS_UN)
        Else
            ' With the peltier fitted, no stability mode and no temperature correction, Ok needs
            ' the TEC stable or config.temp.mode 0; every other case reaching here is Ok.
            If instrument.usepeltier Then
                If methods.selectedmethod.stability.mode = 0 Then
                    If methods.selectedmethod.tc = TC_NC Then
                        If teccontrol.status = classteccontrol.statuses.stable Or config.temp.mode = 0 Then
                            result.stabstatus = stabstatusvalue(STABSTATUS_OK)
                        Else
                            result.stabstatus = stabstatusvalue(STABSTATUS_UN)
                        End If
                    Else
                        result.stabstatus = stabstatusvalue(STABSTATUS_OK)
                    End If
                Else
                    result.stabstatus = stabstatusvalue(STABSTATUS_OK)
                End If
            Else
                result.stabstatus = stabstatusvalue(STABSTATUS_OK)
            End If
        End If

        Dim thistime As Date = Now
        With result
            ' Hour runs 0 to 23, so time is a 24-hour hh:mm:ss string, independent of the date
            ' format used for vdate.
            .time = thistime.Hour.ToString("00") & ":" & thistime.Minute.ToString("00") & ":" & thistime.Second.ToString("00")

        End With
        result.vdate = Now.ToString(globals.config.datetime.currentdateformat)
        result.datenum = thistime
        ' The status holds two daysuntilnextdue values joined by a comma, or -,- when no
        ' inspection is overdue.
        If maintenance.serviceinspection.overdue Then
            result.servicestatus = CStr(maintenance.serviceinspection.daysuntilnextdue(True) & "," & maintenance.serviceinspection.daysuntilnextdue(False))
        Else
            result.servicestatus = "-,-"
        End If

        ' Zero readings get no limit check; their limit count and bounds are cleared instead of
        ' calculated.
        If readingtype <> optics.resultreadtypes.zero Then
            result.calclimits()
        Else
            result.limitcount = 0
            result.limhi = 0
            result.limlo = 0
        End If
        result.serialno = instrument.serialno
        result.model = instrument.model
        result.location = config.glp.instrlocation()
        result.software = instrument.software(True, False, False)
        result.lastzero = calib.current.lastzerodate & " " & calib.current.lastzerodetails
        result.lastspan = calib.current.lastspandate & " " & calib.current.lastspandetails

        result.signatureclearall()
        If maintenance.serviceinspection.overdue Then
            result.servicestatus = CStr(maintenance.serviceinspection.daysuntilnextdue(True) & "," & maintenance.serviceinspection.daysuntilnextdue(False))
        Else
            result.servicestatus = "-,-"
        End If
        ' Marking readingtaken makes later unforced cfr calls exit at the gate above, and under
        ' cfr the sensor is paused as well.
        result.saved = enumsaved.readingtaken
        If users.protectionlevel = classusers.protectionlevels.cfr Then
            pol.pause = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the calculator's variable list for each reading. It is cleared first so no earlier
    ''' value survives, and it is filled only for purity scales, staying empty otherwise. Values
    ''' come from workings.degree, the pol temperature and result.eqconsts(3), so it must run after
    ''' the degree is final and eqconsts(3) is set.
    ''' </summary>
    Private Sub setupvariables()
        udecalculator.variables.items.Clear()
        With result
            If globals.methods.items(globals.methods.selected).scaleequation() = optics.SCALEI_PU Then
                udecalculator.variables.items.Add(New ADP400.udecalculator.classvariables.classvariable("degreea", workings.degree))
                ' degreez uses the same rescaling to "iss (°z)" as calcpol's purity branch, and
                ' density the same brixtodensity call, so equations see the values the built-in
                ' formulas use.
                udecalculator.variables.items.Add(New ADP400.udecalculator.classvariables.classvariable("degreez", rescaleri(workings.degree, scales.findindex("iss (°z)", True))))
                udecalculator.variables.items.Add(New ADP400.udecalculator.classvariables.classvariable("temp", pol.temps(optics.TEMPDEGC)))
                udecalculator.variables.items.Add(New ADP400.udecalculator.classvariables.classvariable("brix", .eqconsts(3)))
                udecalculator.variables.items.Add(New ADP400.udecalculator.classvariables.classvariable("purityconst", globals.scales.items(globals.scales.findindex(globals.methods.selectedmethod.scale, True)).consts(optics.SCALE_PU_CONST)))
                udecalculator.variables.items.Add(New ADP400.udecalculator.classvariables.classvariable("density", brixtodensity(.eqconsts(3))))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Sugar temperature coefficient: a cubic in the phase, with constants chosen by wavelength and
    ''' a default set for wavelengths not listed. Assigning the array literal replaces the declared
    ''' array, so four constants are used. At phase 0 the result is the constant term, -0.0003643362
    ''' for most wavelengths.
    ''' </summary>
    Private Function sutc(ByVal wavelength As Integer, ByVal phaseval As Double) As Double
        Dim modtc(4) As Double 'Constants
        Dim phaseval2 As Double

        Select Case wavelength
            Case 325 'Range 0.000699 and 1.05 mdeg
                modtc = {-0.0003643362, -0.000001194322, 0.000000003103522, -0.00000000000250993}
            Case 365 'Range 0.000699 and 1.05 mdeg
                modtc = {-0.0003643362, -0.000001578755, 0.000000005423024, -0.000000000005797514}
            Case 405 'Range 0.000699 and 1.05 mdeg
                modtc = {-0.0003643362, -0.000002007448, 0.000000008768004, -0.00000000001191875}
            Case 435 'Range 0.000699 and 1.05 mdeg
                modtc = {-0.0003643362, -0.000002371661, 0.00000001223819, -0.00000000001965421}
            Case 546 'Range 0.000699 and 1.05 mdeg
                modtc = {-0.0003643362, -0.000003898672, 0.00000003307087, -0.00000000008730676}
            Case 578 'Range 0.000699 and 1.05 mdeg
                modtc = {-0.0003643362, -0.000004408957, 0.00000004229449, -0.0000000001262715}
            Case 633 'Range 0.000699 by 1.05 mdeg
                modtc = {-0.0003643362, -0.000005343493, 0.00000006212446, -0.0000000002247881}
            Case 850
                modtc = {-0.0003645975, -0.00000984814, 0.000000210897800, -0.00000000144486600}
            Case 880 'Range 0 and 1 mdeg
                modtc = {-0.0003643362, -0.00001065038, 0.000000246798600, -0.00000000177989100}
            Case 882 'Range 0 and 1 mdeg
                modtc = {-0.0003643362, -0.00001070063, 0.000000249132700, -0.00000000180520100}
            Case 883 'Range 0 and 1 mdeg
                modtc = {-0.0003643362, -0.00001071572, 0.000000249836100, -0.00000000181285200}
            Case Else
                modtc = {-0.0003643362, -0.000004591232, 0.00000004586386, -0.0000000001425888}
        End Select

        ' Powers are built by repeated multiplication: phaseval2 holds the square, then the cube.
        phaseval2 = phaseval * phaseval
        sutc = modtc(0) + modtc(1) * phaseval + modtc(2) * phaseval2
        phaseval2 *= phaseval
        sutc += modtc(3) * phaseval2

    End Function

    ''' <summary>
    ''' The quartz coefficient depends on wavelength alone, not phase: 0.000139 at 850 and 0.000144
    ''' otherwise.
    ''' </summary>
    Private Function quartztc(ByVal wavelength As Integer) As Double
        Select Case wavelength
            Case 850
                quartztc = 0.000139
            Case Else '589 /880
                quartztc = 0.000144
        End Select
    End Function
    ''' <summary>
    ''' Same cubic form as sutc, with the tropical constant term and three wavelength sets; calcpol
    ''' pairs it with the 27.5 reference temperature.
    ''' </summary>
    Private Function tropicalsutc(ByVal wavelength As Integer, ByVal phaseval As Double) As Double
        Dim modtc(4) As Double
        Dim phaseval2 As Double

        Select Case wavelength
            Case 546 'Range 0.000699425   and 1.045 mdeg
                modtc = {-0.0003653309, -0.000003917703, 0.00000003316916, -0.00000000008737298}
            Case 850 'Range 0.0006995 to 1 mdeg
                modtc = {-0.0003653309, -0.000009959199, 0.000000214348300, -0.00000000143534400}
            Case Else
                modtc = {-0.0003653309, -0.000004613643, 0.00000004600016, -0.0000000001426969}
        End Select

        phaseval2 = phaseval * phaseval
        tropicalsutc = modtc(0) + modtc(1) * phaseval + modtc(2) * phaseval2
        phaseval2 *= phaseval
        tropicalsutc += modtc(3) * phaseval2

    End Function

    ''' <summary>
    ''' Fifth-order polynomial in x = brix / 100 with constant 998.203: the linear term is added
    ''' before the loop, and the loop adds x^2 to x^5 using modtc(1) to modtc(4). Example: brix 0
    ''' gives 998.203; brix 10 gives about 1038.09. The constants are Single, so they carry single
    ''' precision into the Double sum.
    ''' </summary>
    Public Function brixtodensity(ByVal brix As Double) As Double
        Dim modtc(5) As Single 'Constants
        Dim my_guid As Integer = 0
        Dim phaseval As Double
        Dim phaseval2 As Double
        modtc = {384.588F, 141.97F, 12.6678F, 51.7883F, -37.3002F, 998.203F}
        phaseval = brix / 100
        phaseval2 = phaseval
        brixtodensity = modtc(5) + modtc(0) * phaseval
        ' my_guid runs 1 to 4 while phaseval2 goes from x^2 to x^5, so each term's power is
        ' my_guid + 1.
        Do
            my_guid += 1
            phaseval2 *= phaseval
            brixtodensity += modtc(my_guid) * phaseval2
        Loop Until my_guid = 4

    End Function

End Module
