' Builds stimulus files for a left/right pulse stimulator: it composes file names from stimulus
' parameters, reads one parameter row and writes the files that row needs. CreateStimSequence
' drives this path: it makes zero-ITD reference files for both sides, then the ITD file for the
' tested channel, skipping work that CheckStimulationFile reports as done. Both generators work on
' the global left or right stimulus record in the order NewStimulus, MatlabStimulus append,
' AssembleStimulus, CloseStimulus, and mark the channel as creating, then idle. Errors travel as
' non-empty strings, and an empty string means success.
Imports Microsoft.VisualBasic.Compatibility

Module Create
    ''' <summary>
    ''' Every parameter goes into the name, so distinct settings give distinct files and existing
    ''' ones can be reused. Only the two ITDs are rounded (Math.Round, half to even); other doubles
    ''' keep their default text form, so 1000.5 stays "1000.5". Example: env 250.4, fs 0, electrode
    ''' 5 and PP 1000 give a name starting "Env250Fs0El5stim_PP1000". lIdx defaults to 0, which
    ''' gives "#0_" before the channel.
    ''' </summary>
    Public Function CreateStimFileName(ByRef lCh As Integer, ByRef sITDfs As Double, ByRef sITDenv As Double, ByRef sPP As Double, ByRef sSlope As Double, ByRef sOffTime As Double, ByRef sAmp As Double, ByRef sTrapInterval As Double, ByRef lTrapNr As Integer, ByRef lEl As Integer, Optional ByRef lIdx As Integer = 0) As String
        Dim szStimName As String

        szStimName = "Env" & Math.Round(sITDenv) _
            & "Fs" & Math.Round(sITDfs) _
            & "El" & lEl _
            & "stim_PP" & sPP _
            & "TI" & sTrapInterval _
            & "p" & sSlope _
            & "OT" & sOffTime _
            & "Amp" & sAmp _
            & "T#" & lTrapNr _
            & "#" & lIdx & "_" & lCh

        CreateStimFileName = szStimName
    End Function

    Public Function CreateSilenceFileName(ByRef lCh As Integer, ByRef sPP As Double, ByRef lStimLength As Integer) As String
        ' Zero padding keeps the names at a fixed width; e.g. sPP 1000, length 300 and channel 1
        ' give "silence01000len0300_01". Values wider than the pattern are not cut.
        CreateSilenceFileName = "silence" & VB6.Format(sPP, "00000") & "len" & VB6.Format(lStimLength, "0000") & "_" & VB6.Format(lCh, "00")
    End Function

    ''' <summary>
    ''' Writes one break of whole pulse periods plus the channel offset to a new file, for channel 0
    ''' (left) or any other value (right). It returns "" or the prefixed error, and szFileName
    ''' receives the name the stimulus record holds after assembly.
    ''' </summary>
    Public Function CreateSilence(ByRef lCh As Integer, ByRef sPulsePeriod As Double, ByRef lStimLength As Integer, ByRef szFileName As String) As String
        'create silent stimulus (for channel lCh, with pulse period sPulsePeriod and length lStimLength)
        'it will be stored under the filename szFilename

        Dim sOld As Double
        Dim lOffset As Integer
        Dim lNrTraps As Integer
        Dim szCheck As String

        sOld = sPulsePeriod

        'now we open the buffer
        frmMain.SetOutputStatus(lCh, STIM.ISRSTATUS.isrCreating)

        ' Counts the pulse periods in the requested length, rounded: length 300 with period 1000
        ' gives 300000/1000 = 300.
        lNrTraps = Math.Round((1000 * lStimLength) / sPulsePeriod)

        If lCh = 0 Then
            gstLeft.szStimFile = szFileName
            szCheck = NewStimulus(gstLeft)
            ' Period and offset become time-base ticks before the break length is built; e.g.
            ' period 1000 over a time base of 2.5 gives 400 ticks.
            sOld = Math.Round(sOld / gstLeft.sTimeBase)
            lOffset = Math.Round(glOffsetL / gstLeft.sTimeBase)
        Else
            gstRight.szStimFile = szFileName
            szCheck = NewStimulus(gstRight)
            'we need multiple of time base
            sOld = Math.Round(sOld / gstRight.sTimeBase)
            lOffset = Math.Round(glOffsetR / gstRight.sTimeBase)
        End If


        ' A non-empty string has a non-zero Len and counts as True, so any text from NewStimulus
        ' is taken as an error.
        If Len(szCheck) Then Return "CreateSilence" & szCheck 'error

        ' Break length in ticks: 300 periods of 400 ticks plus an offset of 20 ticks gives 120020.
        szCheck = MatlabStimulus("FW_AppendBreak", lNrTraps * sOld + lOffset)

        'and now we can write the buffer to file
        If Len(szCheck) = 0 Then szCheck = AssembleStimulus(gblnShowStimulus)
        ' Assembly runs only if the append succeeded, so szCheck holds the error of whichever step
        ' failed first.
        If Len(szCheck) Then
            ' The open buffer is released and the output set back to idle.
            CloseStimulus()
            frmMain.SetOutputStatus(lCh, STIM.ISRSTATUS.isrIdle)
            Return "CreateSilence" & szCheck 'error
        End If

        ' The name is read back from the record instead of being kept as passed, so the caller
        ' gets the name the record ends with.
        If lCh = 0 Then
            szFileName = gstLeft.szStimFile
        Else
            szFileName = gstRight.szStimFile
        End If

        CloseStimulus()
        frmMain.SetOutputStatus(lCh, STIM.ISRSTATUS.isrIdle)

        gblnSilenceCreated = True 'mark as generated
        Return ""

    End Function

    ''' <summary>
    ''' Turns one item-list row into stimulus parameters and makes sure its files exist: both
    ''' zero-ITD references, and for MIDLinitINT and MIDLinitWS the ITD stimulus of channel lCh.
    ''' Names come back through the four ByRef strings. The return is "" or the first error from
    ''' CreateStimulusEnvSin.
    ''' </summary>
    Public Function CreateStimSequence(ByVal lRow As Integer, ByRef szLeft As String, ByRef szRight As String, ByRef szLeftref As String, ByRef szRightref As String, Optional ByRef lCh As Integer = 0, Optional ByRef sITDenvCurrent As Double = 0) As String
        'sITDenvCurrent is only used in the WS experiment, which uses a current value increasing in log steps.

        Dim lTrapnr As Integer
        Dim lTrapIdx As Integer
        Dim sFs As Double
        Dim sEnv As Double
        Dim sAmpL As Double
        Dim sAmpR As Double
        Dim sPP As Double
        Dim sSlope As Double
        Dim sOffTime As Double
        Dim sTrapInterval As Double

        Dim blnUpdate As Boolean
        Dim szError As String = ""
        Dim st As clsItemList

        st = ItemList

        ' Val reads the leading number of each cell and gives 0 when there is none. For MIDLinitWS
        ' the fine-structure ITD comes from gsITDfs and the envelope ITD from the argument.
        ' MIDLinitPT reads no ITDs, so both stay 0.
        Select Case glExpType
            Case MIDLinitINT
                sFs = Val(st.item(lRow, "ITD FS"))
                sEnv = Val(st.item(lRow, "ITD ENV"))
                sAmpL = Val(st.item(lRow, "AMP L"))
                sAmpR = Val(st.item(lRow, "AMP R"))
                sPP = Val(st.item(lRow, "PULSE PERIOD"))
                sSlope = Val(st.item(lRow, "SLOPE"))
                sOffTime = Val(st.item(lRow, "OFF TIME"))
                sTrapInterval = Val(st.item(lRow, "TRAP INTERVAL"))
                lTrapnr = Val(st.item(lRow, "TRAP NR"))
            Case MIDLinitWS
                sAmpL = Val(st.item(lRow, "AMP L"))
                sAmpR = Val(st.item(lRow, "AMP R"))
                sPP = Val(st.item(lRow, "PULSE PERIOD"))
                sFs = gsITDfs
                sEnv = sITDenvCurrent
                sSlope = Val(st.item(lRow, "SLOPE"))
                sOffTime = Val(st.item(lRow, "OFF TIME"))
                sTrapInterval = Val(st.item(lRow, "TRAP INTERVAL"))
                lTrapnr = Val(st.item(lRow, "TRAP NR"))
            Case MIDLinitPT
                sAmpL = Val(st.item(lRow, "AMP L"))
                sAmpR = Val(st.item(lRow, "AMP R"))
                sPP = Val(st.item(lRow, "PULSE PERIOD"))
                sSlope = Val(st.item(lRow, "SLOPE"))
                sOffTime = Val(st.item(lRow, "OFF TIME"))
                sTrapInterval = Val(st.item(lRow, "TRAP INTERVAL"))
                lTrapnr = Val(st.item(lRow, "TRAP NR"))
        End Select
        st = Nothing

        'we create now both reference stimuli (as we need both to make silence stimulus)
        'if they already exist, we skip 

        szLeftref = CreateStimFileName(0, 0, 0, sPP, sSlope, sOffTime, sAmpL, sTrapInterval, lTrapnr, glElectrodeL)
        ' References are named with both ITDs and the index at 0, so a reference depends only on
        ' its side's amplitude, electrode and the shared timing, and one file serves every row
        ' with those values.
        If Not CheckStimulationFile(szLeftref) Then
            szError = CreateStimulusEnvSin(glElectrodeL, 0, 0, 0, sPP, sSlope, sOffTime, sAmpL, szLeftref, sTrapInterval, lTrapnr)
            If Len(szError) Then GoTo lblError 'error!
        End If

        szRightref = CreateStimFileName(1, 0, 0, sPP, sSlope, sOffTime, sAmpR, sTrapInterval, lTrapnr, glElectrodeR)
        If Not CheckStimulationFile(szRightref) Then
            szError = CreateStimulusEnvSin(glElectrodeR, 1, 0, 0, sPP, sSlope, sOffTime, sAmpR, szRightref, sTrapInterval, lTrapnr)
            If Len(szError) Then GoTo lblError 'error!
        End If

        'first we fill in all that we have anyway already
        Select Case glExpType
            ' The channel not under test plays its reference file, and only the tested channel
            ' gets an ITD file: lCh 1 tests the right side, 0 the left.
            Case MIDLinitINT, MIDLinitWS

                blnUpdate = True
                If lCh = 1 Then
                    szLeft = szLeftref 'point to reference (to reproduce the same timing)!!
                    szRight = CreateStimFileName(1, sFs, sEnv, sPP, sSlope, sOffTime, sAmpR, sTrapInterval, lTrapnr, glElectrodeR, lTrapIdx)
                ElseIf lCh = 0 Then
                    szRight = szRightref 'point to reference
                    szLeft = CreateStimFileName(0, sFs, sEnv, sPP, sSlope, sOffTime, sAmpL, sTrapInterval, lTrapnr, glElectrodeL, lTrapIdx)
                End If

                ' Both names must exist to skip generation. The reference side was just ensured
                ' above, so this test mainly depends on the tested file.
                If CheckStimulationFile(szLeft) And CheckStimulationFile(szRight) Then blnUpdate = False 'do not overwrite

                'need to be updated
                If blnUpdate Then
                    ' szError is empty here, because any reference error has already jumped to
                    ' lblError.
                    If Len(szError) Then GoTo lblError 'error
                    ' Only the tested channel's file is regenerated, because its partner is the
                    ' reference handled earlier.
                    If lCh = 0 Then
                        szError = CreateStimulusEnvSin(glElectrodeL, 0, sFs, sEnv, sPP, sSlope, sOffTime, sAmpL, szLeft, sTrapInterval, lTrapnr)
                    End If
                    If Len(szError) Then GoTo lblError 'error
                    If lCh = 1 Then
                        szError = CreateStimulusEnvSin(glElectrodeR, 1, sFs, sEnv, sPP, sSlope, sOffTime, sAmpR, szRight, sTrapInterval, lTrapnr)
                    End If
                    If Len(szError) Then GoTo lblError 'error
                End If
            ' MIDLinitPT uses only the reference files, so szLeft and szRight keep the values the
            ' caller passed.
            Case MIDLinitPT
        End Select

        CreateStimSequence = ""
        Exit Function

' szError passes on CreateStimulusEnvSin's prefixed text unchanged.
lblError:
        CreateStimSequence = szError

    End Function


    ''' <summary>
    ''' Writes one ITD envelope stimulus for channel 0 (left) or 1 (right) to szStimName, then
    ''' writes the stored name back into it. Any other lCh writes nothing and returns "". Times
    ''' become whole time-base ticks through Math.Round before they reach MatlabStimulus.
    ''' </summary>
    Public Function CreateStimulusEnvSin(ByRef lEl As Integer, ByRef lCh As Integer, ByRef sITDfs As Double, ByRef sITDenv As Double, ByRef sPP As Double, ByRef sSlope As Double, ByRef sOffTime As Double, ByRef sAmp As Double, ByRef szStimName As String, ByRef sTrapInterval As Double, ByRef lTrapNr As Integer) As String
        Dim szCheck As String
        Dim lOffset As Long
        Dim stimulus As New clsSTIMULUS

        Select Case lCh
            Case 0
                With stimulus
                    ' The record gets the file name and the left fitting table before NewStimulus
                    ' opens the buffer on it.
                    gstLeft.szStimFile = szStimName
                    gstLeft.freqPar = gfreqParL
                    szCheck = NewStimulus(gstLeft) 'open buffer for this stimulus
                    If Len(szCheck) Then GoTo lblError 'error!

                    frmMain.SetOutputStatus(STIM.CHANNEL.chLeft, STIM.ISRSTATUS.isrCreating)

                    'compile stimulus
                    .lElectrode = lEl
                    .sAmp = sAmp
                    ' Electrode numbers start at 1, while gfreqParL starts at 0, so electrode 1
                    ' reads entry 0 and lEl must be at least 1.
                    .lRange = gfreqParL(lEl - 1).lRange
                    ' Phase duration and pulse period become whole ticks; e.g. a time base of 2.5
                    ' with sPP 1000 gives 400, and a result of 2.5 ticks rounds to 2 (half to
                    ' even).
                    .lPhDur = Math.Round(gfreqParL(lEl - 1).lPhDur / gstLeft.sTimeBase)
                    .lPulsePeriod = Math.Round(sPP / gstLeft.sTimeBase)
                    lOffset = Math.Round(glOffsetL / gstLeft.sTimeBase)

                    ' Arguments in order: amplitude, range, electrode, phase duration, pulse
                    ' period, offset, then the fine-structure ITD, envelope ITD and trap interval
                    ' in ticks, the electrode's threshold passed twice, the trap count, and
                    ' finally slope and off time unconverted.
                    szCheck = MatlabStimulus("AppendItdEnvSin", .sAmp, .lRange, .lElectrode, .lPhDur, .lPulsePeriod, lOffset, Math.Round(sITDfs / gstLeft.sTimeBase), Math.Round(sITDenv / gstLeft.sTimeBase), gfreqParL(lEl - 1).sTHR, gfreqParL(lEl - 1).sTHR, lTrapNr, Math.Round(sTrapInterval / gstLeft.sTimeBase), sSlope, sOffTime)
                    If Len(szCheck) Then GoTo lblError 'error!

                    'and now we can write the buffer to file
                    szCheck = AssembleStimulus(gblnShowStimulus)
                    If Len(szCheck) Then GoTo lblError 'error


                    ' Status goes back to idle and the name is read back before CloseStimulus
                    ' releases the buffer.
                    frmMain.SetOutputStatus(STIM.CHANNEL.chLeft, STIM.ISRSTATUS.isrIdle)

                    szStimName = gstLeft.szStimFile

                    CloseStimulus()
                End With
            Case 1

                With stimulus
                    gstRight.szStimFile = szStimName
                    gstRight.freqPar = gfreqParR
                    szCheck = NewStimulus(gstRight) 'open buffer for this stimulus
                    If Len(szCheck) Then GoTo lblError 'error!

                    frmMain.SetOutputStatus(STIM.CHANNEL.chRight, STIM.ISRSTATUS.isrCreating)

                    'compile stimulus
                    .lElectrode = lEl
                    .sAmp = sAmp
                    ' Same mapping as the left branch, using the right record, fitting table and
                    ' offset.
                    .lRange = gfreqParR(lEl - 1).lRange
                    .lPhDur = Math.Round(gfreqParR(lEl - 1).lPhDur / gstRight.sTimeBase)
                    .lPulsePeriod = Math.Round(sPP / gstRight.sTimeBase)
                    lOffset = Math.Round(glOffsetR / gstRight.sTimeBase)


                    szCheck = MatlabStimulus("AppendItdEnvSin", .sAmp, .lRange, .lElectrode, .lPhDur, .lPulsePeriod, lOffset, Math.Round(sITDfs / gstRight.sTimeBase), Math.Round(sITDenv / gstRight.sTimeBase), gfreqParR(lEl - 1).sTHR, gfreqParR(lEl - 1).sTHR, lTrapNr, Math.Round(sTrapInterval / gstRight.sTimeBase), sSlope, sOffTime)

                    If Len(szCheck) Then GoTo lblError 'error!

                    'and now we can write the buffer to file
                    szCheck = AssembleStimulus(gblnShowStimulus)
                    If Len(szCheck) Then GoTo lblError 'error


                    frmMain.SetOutputStatus(STIM.CHANNEL.chRight, STIM.ISRSTATUS.isrIdle)

                    szStimName = gstRight.szStimFile

                    CloseStimulus()
                End With
        End Select

        ' An empty string tells CreateStimSequence that the file was written.
        CreateStimulusEnvSin = ""
        Exit Function

lblError:
        ' Every error here is returned with the function name added in front, after the buffer
        ' is released and the output set back to idle.
        CloseStimulus()
        frmMain.SetOutputStatus(lCh, STIM.ISRSTATUS.isrIdle)
        CreateStimulusEnvSin = "CreateStimulusEnvSin: " & szCheck


    End Function

End Module
