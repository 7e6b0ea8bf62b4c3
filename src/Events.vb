Imports Microsoft.VisualBasic.Compatibility

Module Events

    ''' <summary>
    ''' Every setting for one experiment type sits at the same index n in gszExpTypeNames, glExpAFC,
    ''' glExpIFC, glExpMode, gszExpResponseNames and gszExpRequestText. That n is the value later
    ''' read from INISettings.glExpType, so OnExpShow, OnCreateItemList and OnStartExperiment rely
    ''' on entries 0, 1 and 2 being set here. After that the sub defines the ItemList columns and
    ''' sizes gconstExp to 13 and gvarExp to 8 entries. Outside BATCH builds it then gives the
    ''' settings form its callbacks, once those arrays are filled.
    ''' </summary>
    Public Sub OnLoad()
        ' Used only in the non-BATCH block at the end, where it takes frmSettings before the four
        ' callbacks are attached.
        Dim fs As frmSettings

        ' Number and names of experiments
#If Not BATCH Then
        ' In a BATCH build the whole per-type table below is compiled out and is not set by this
        ' sub.
        gszExpTypeNames(0) = "Discr., const. stim."
        ' glExpAFC is the number of answer choices. OnExpShow sizes its button and key arrays with
        ' upper bound AFC − 1, and the experiment's answer waits accept indices 0 to AFC − 1
        ' besides the cancel code 258. With 2, the answers are 0 and 1.
        glExpAFC(0) = 2
        glExpIFC(0) = 2
        glExpMode(0) = FWintern.EXPMODE.expAFC
        ' OnExpShow splits this on ';', which gives one label per answer index. Two names match
        ' the two choices set by glExpAFC.
        gszExpResponseNames(0) = "Links;Rechts"
        gszExpRequestText(0) = "War der zweite Ton links oder rechts vom ersten Ton?"

        gszExpTypeNames(1) = "Discr., adaptive"
        glExpAFC(1) = 2
        glExpIFC(1) = 2
        glExpMode(1) = FWintern.EXPMODE.expAFC
        gszExpResponseNames(1) = "Links;Rechts"
        gszExpRequestText(1) = "War der zweite Ton links oder rechts vom ersten Ton?"

        gszExpTypeNames(2) = "Loudness, Centralisation"
        ' Type 2 has eight choices and one interval. OnStartExperiment's type-2 branch acts on
        ' answer indices 0 to 7, and OnExpShow binds eight key slots for it.
        glExpAFC(2) = 8
        glExpIFC(2) = 1
        glExpMode(2) = FWintern.EXPMODE.expAFC
        gszExpResponseNames(2) = ""
        gszExpRequestText(2) = ""
#End If


        ' Initialize item list
        ItemList.Reset()
        ' Column names are added here in mixed case but read elsewhere in upper case ('PULSE
        ' PERIOD', 'AMP L'). OnStartExperiment also writes columns that are not added here, such
        ' as 'ALL ITDs', 'ITD FOR CALC', 'THR' and 'STD'.
        ItemList.AddCol("Index", clsItemList.ItemListFlags.ifIndex) ' Column 0 with index numbers
        ItemList.AddCol("Pulse Period", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNonZero, "µs", 1)
        ItemList.AddCol("Slope", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNonZero, "%(DR)/ms")
        ItemList.AddCol("Off Time", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNonZero, "ms")

        ItemList.AddCol("ITD Fs", clsItemList.ItemListFlags.ifNumeric, "µs")
        ItemList.AddCol("ITD Env", clsItemList.ItemListFlags.ifNumeric, "µs")
        ' In type 0 OnCreateItemList writes each combination twice, first with CHANNEL 0 and then
        ' with CHANNEL 1. The experiment takes CHANNEL as the expected answer and flips it when
        ' ORDER is non-zero. Type 2 copies its CHANNEL values from Config.gChannel, and its
        ' playback handles 0, 1 and 2.
        ItemList.AddCol("Order", clsItemList.ItemListFlags.ifNonZero, "0;1")
        ItemList.AddCol("Channel", clsItemList.ItemListFlags.ifNonZero, "0;1")
        ' Response stores the chosen answer index as text. Correct holds '1' or '0' in type 0.
        ' Type 1 appends one '0' or '1' per trial, separated by spaces, and builds from it the
        ' answer history that the adaptive track reads back.
        ItemList.AddCol("Response", clsItemList.ItemListFlags.ifString)
        ItemList.AddCol("Correct", clsItemList.ItemListFlags.ifString)
        ItemList.AddCol("Amp L", clsItemList.ItemListFlags.ifNumeric)
        ItemList.AddCol("Amp R", clsItemList.ItemListFlags.ifNumeric)
        ' Every row gets the same Trap Nr and Trap Interval, taken from Config.glTrapNumber and
        ' Config.gsTrapInterval through TStr. The amplitude-file lookup compares the file cells
        ' with these same TStr texts, so a file value has to match that text form.
        ItemList.AddCol("Trap Nr", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNonZero Or clsItemList.ItemListFlags.ifInteger, , 1)
        ItemList.AddCol("Trap Interval", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNonZero, "ms", 1)
        ' During the experiment, Description collects the error text of a row. In type 1 it also
        ' takes the 'Std very high' note.
        ItemList.AddCol("Description", clsItemList.ItemListFlags.ifString)

#If Not BATCH Then

        ' Set result list
        frmMain.SetResultList("Show Average Results;Show Response Distribution")

#End If

        ' Constants of the experiment
        ReDim gconstExp(12)

        ' gconstExp runs from 0 to 12. Only the first three entries carry real settings; the
        ' others are hidden fillers set in the loop below.
        With gconstExp(0)
            .szName = "Trapezoid Number"
            .szDescription = "Sets the number of trapezoids in the stimulus."
            .szUnit = ""
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNonZero Or VariableFlags.vfUnsigned Or VariableFlags.vfInteger
            .dMax = 1000
            .dMin = 1
            ' An unsigned integer from 1 to 1000 with default 10, and zero is excluded by
            ' vfNonZero.
            .varDefault = 10

        End With
        With gconstExp(1)
            .szName = "Trapezoid Interval"
            .szDescription = "Sets the interval (period) of the trapezoids in the stimulus. "
            .szUnit = "µs"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfUnsigned Or VariableFlags.vfNonZero
            .dMax = 1000000
            .dMin = 1
            ' Default 36666 µs. When timeouts and silence lengths are derived, the stimulation
            ' code divides TRAP INTERVAL by 1000 and multiplies OFF TIME (ms) by 1000 before
            ' subtracting it, so the column is taken as µs.
            .varDefault = 36666
        End With
        With gconstExp(2)
            .szName = "Amplitude File"
            ' OnCreateItemList matches the header names listed here against the CSV's first row by
            ' exact text. A wanted column found at position 0 counts as missing, so the first
            ' column must hold something else, such as an index.
            .szDescription = "Required columns: Pulse Period|Slope|Off Time|Amp L|Amp R|Trap Nr|Trap Interval. Order is not important."
            .szUnit = "*.csv"
            .Flags = VariableFlags.vfFileName
            ' An empty name means no file. OnCreateItemList then informs the user and takes Amp L
            ' and Amp R for every row from Config.gAmpL and Config.gAmpR.
            .varDefault = ""
        End With

        ' Fills slots 3 to 12 with hidden placeholders, so each of the 13 entries has a name,
        ' flags and a default.
        For i% = 3 To 12
            With gconstExp(i)
                .szName = "not used"
                .szUnit = ""
                .Flags = VariableFlags.vfHidden
                .varDefault = 0
            End With
        Next



        ' gvarExp gets eight entries, 0 to 7. Each szDefault is text, and a series separates its
        ' values with ';', as the five ITDenv defaults show.
        ReDim gvarExp(7)


        With gvarExp(0)
            .szName = "Pulse Period"
            .szDescription = "Sets the period of sinusoids or pulses in the pulse train. Only multiples of the temporal unit (1/fs) will be realized."
            .szUnit = "µs"
            ' Every experiment type nests a loop over Config.gPP when building rows, so each extra
            ' pulse period multiplies the row count.
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfSeries Or VariableFlags.vfSampled
            .szDefault = "115"
        End With
        With gvarExp(1)
            .szName = "Amplitude Left"
            .szDescription = "Sets the amplitude for the left channel."
            ' The unit text offers two choices separated by ';'. OnCreateItemList requires each
            ' left amplitude to lie between the left electrode's THR and MCL, with both limits
            ' allowed.
            .szUnit = "dB;cu"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfCharMultiple Or VariableFlags.vfSigned
            .szDefault = "-41"
        End With
        With gvarExp(2)
            .szName = "Amplitude Right"
            .szDescription = "Sets the amplitude for the right channel."
            .szUnit = "dB;cu"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfCharMultiple
            .szDefault = "-41"
        End With

        With gvarExp(3)
            .szName = "ITDfs"
            ' The minimum is 0. For type 0, OnCreateItemList also caps each ITDfs at half of
            ' glOffsetL and half of glOffsetR. With offsets 1000 and 800 the limits are 500 and
            ' 400, so a value of 450 adds one message, for the right side.
            .szDescription = "Sets the interaural time delay between each fine structure pulse / sinusoids." & vbCrLf & "This values is applied to the active stimulus."
            .szUnit = "µs"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNonZero Or VariableFlags.vfInteger Or VariableFlags.vfMin
            .dMin = 0
            .szDefault = "0"
        End With
        With gvarExp(4)
            .szName = "ITDenv"
            .szDescription = "Sets the interaural time delay between the envelopes." & vbCrLf & "This values is applied to the active stimulus."
            .szUnit = "µs"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNonZero Or VariableFlags.vfInteger Or VariableFlags.vfMin
            .dMin = 0
            ' Five values by default, so type 0 builds five times as many rows. When rows are
            ' built, an ITDenv value of -1 or lower makes that row's ITD ENV copy its ITD FS; 300
            ' is kept as it is.
            .szDefault = "100;200;300;400;500"
        End With

        With gvarExp(5)
            .szName = "Order"
            ' In type 0, ORDER 0 plays the active pair first and the reference second, and ORDER 1
            ' swaps them. The default '0;1' therefore doubles the type-0 rows once more.
            .szDescription = "Sets the position of the active stimulus." & vbCrLf & "(0: first stimulus is active, second stimulus is reference)"
            .szUnit = "0;1"
            .Flags = VariableFlags.vfNonZero
            .szDefault = "0;1"
        End With

        With gvarExp(6)
            .szName = "Slope"
            ' Default 12 %(DR)/ms, minimum 0. Each row's SLOPE gets this value, and when an
            ' amplitude file is used it is one of the five fields a file row has to match.
            .szDescription = "Sets the slope of the trapezoidal envelope (equal slope for rise and fall time). Minimum depends on Trap Interval an Off Time. DR (Dynamic Range) for acustical stim. konstant 100 dBSPL, for electr. stim. DR=MCL-THR, depending on Electrode."
            .szUnit = "%(DR)/ms"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNonZero
            .szDefault = "12"
            .dMin = 0
        End With

        With gvarExp(7)
            .szName = "Off Time"
            ' Default 21 ms. The timeouts subtract OFF TIME × 1000 from TRAP INTERVAL; 36666 µs
            ' and 21 ms leave 15666 µs.
            .szDescription = "Sets the time between two trapezoids. Maximum depends on Trap Interval and Slope."
            .szUnit = "ms"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNonZero
            .szDefault = "21"
            .dMin = 0
        End With

#If Not BATCH Then

        ' Show frmSettings and set callbacks
        fs = frmSettings
        ' The callbacks are attached only after gconstExp and gvarExp are complete, so the tables
        ' are already filled when the settings form calls them.
        fs.SetOnSetCallback(AddressOf ExpSuite.EventsSettings.OnSet)
        fs.SetOnLoadCallback(AddressOf ExpSuite.EventsSettings.OnLoad)
        fs.SetOnChangeCallback(AddressOf ExpSuite.EventsSettings.OnChange)
        fs.SetOnExpTypeCallback(AddressOf ExpSuite.EventsSettings.OnExpTypeChange)

#End If

    End Sub

    ''' <summary>
    ''' Prepares and shows the experiment window for type lType. Init gets that type's mode and AFC
    ''' and IFC counts. Response names, buttons, keys and prompt are set before Show, and the window
    ''' is placed at rectPos last. A non-empty Init result is an error text: it is shown, and the
    ''' window is not shown.
    ''' </summary>
    Public Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = 0)
        Dim szRet As String
        Dim varResp() As String
        Dim varButtons() As Integer

        szRet = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)

        If Len(szRet) Then
            MsgBox(szRet, MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Set names for responses
        varResp = Split(gszExpResponseNames(lType), ";")
        ' The names come from gszExpResponseNames(lType) split on ';'. For types 0 and 1 this
        ' gives two entries, matching AFC 2.
        frmExp.SetResponseNames(varResp, Nothing, Nothing, Nothing)

        ' Define which buttons are required
        ReDim varButtons(glExpAFC(lType) - 1)
        ' varButtons was just sized to AFC entries, all 0. Types 0 and 1 set the values 6 and 7
        ' for their two choices. Type 2 hands over its eight entries as zeros.
        Select Case lType
            Case 0, 1
                varButtons(0) = 6
                varButtons(1) = 7
        End Select

        frmExp.SetResponseButtons(varButtons, 0, 0)

        ' Set keycodes for responses
        ReDim varButtons(glExpAFC(lType) - 1)
        ' The ReDim before this Select has no Preserve, so the button values are dropped and the
        ' same array is reused for key codes.
        Select Case lType
            Case 0, 1
                varButtons(0) = Keys.NumPad4
                varButtons(1) = Keys.NumPad6
                frmExp.SetResponseKeys(varButtons, Keys.Add, Keys.Add)

            Case 2
                ' Type 2 binds eight keys by position: NumPad4, NumPad6, NumPad8, NumPad2, Space,
                ' Add, PageUp, PageDown. OnStartExperiment's type-2 loop reads answer indices 0 to
                ' 7 as follows. 0 and 1 move one side by 1, and CHANNEL decides which side. 2 and
                ' 3 move both sides by ±1, 6 and 7 by ±8. 4 plays the row, and 5 moves on to the
                ' next row.
                varButtons(0) = Keys.NumPad4
                varButtons(1) = Keys.NumPad6
                varButtons(2) = Keys.NumPad8
                varButtons(3) = Keys.NumPad2
                varButtons(4) = Keys.Space

                varButtons(5) = Keys.Add
                varButtons(6) = Keys.PageUp
                varButtons(7) = Keys.PageDown
                frmExp.SetResponseKeys(varButtons, Keys.Add, Keys.Add)
        End Select

        ' Set prompt
        frmExp.SetRequestText(gszExpRequestText(lType), Color.Black)

        ' Show experiment
        frmExp.Show()

        ' Move and size experiment windows
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)

    End Sub

    ''' <summary>
    ''' Builds the ItemList rows for the current INISettings.glExpType from the Config series, after
    ''' checking them. Returns 0 on success, and each failed check jumps to lblError1, which shows
    ''' sMsg and returns non-zero. Types 0 and 1 can take Amp L and Amp R per row from an amplitude
    ''' CSV. Rows with no matching file row fall back to Config.gAmpL/gAmpR and are listed in an
    ''' information box, which does not fail the call.
    ''' </summary>
    Public Function OnCreateItemList() As Integer

        Dim sMsg As String
        sMsg = ""

        ' errors is not set before lblError1, so the error path returns 1.
        Dim errors As Integer

        Dim Reader As CSVParser
        ' Column indices in the amplitude file
        Dim iPPcol, iSlopecol As Integer
        ' Column indices start at 0, and 0 also means 'not found' in the check after the header
        ' scan.
        Dim iTrapIntcol As Integer
        Dim iTrapNrcol As Integer
        Dim iOfftcol As Integer
        Dim iAmpLcol, iAmpRcol As Integer
        ' Amplitude array read from the file
        Dim arrAmp(,) As String
        ' arrAmp stays Nothing unless type 0 or 1 reads a file. The later lookups touch it only
        ' when Config.gszAmpFileName is non-empty, and for those types that means the file was
        ' read.
        arrAmp = Nothing
        Reader = New CSVParser


        With ItemList


            ' Only types 0 and 1 use the amplitude file. Type 2 skips this block and later takes
            ' its amplitudes from Config only.
            Select Case INISettings.glExpType
                Case 0, 1
                    ' Read the CSV file
                    If Len(Config.gszAmpFileName) = 0 Then
                        ' Without a file name the user is informed, but list creation goes on,
                        ' with Config.gAmpL and Config.gAmpR used for every row.
                        MsgBox("List with Amplitudes not specified, Variable Amplitude Left and Right will be used instead.", MsgBoxStyle.Information)
                    Else

                        ' Dir returns an empty string when no file matches the name, and that
                        ' stops list creation.
                        If Len(Dir(Config.gszAmpFileName)) = 0 Then
                            sMsg = "List with Amplitudes not found."
                            GoTo lblError1
                        End If
                        ' ReadArr fills arrAmp as (row, column) text with the header in row 0. It
                        ' returns an error text, or an empty one on success. frmMain.pbStatus is
                        ' passed in for progress display.
                        sMsg = Reader.ReadArr(Config.gszAmpFileName, arrAmp, frmMain.pbStatus)


                        If Len(sMsg) > 0 Then
                            sMsg = "Error parsing the result file:" & Chr(13) & Chr(10) & sMsg
                            Reader = Nothing
                            GoTo lblError1
                        End If

                        ' Get the column indices from the amplitude file
                        For i As Integer = 0 To UBound(arrAmp, 2)
                            ' If a name appears twice, the later column wins, because the index is
                            ' just overwritten.
                            If arrAmp(0, i) = "Pulse Period" Then
                                iPPcol = i
                            End If
                            If arrAmp(0, i) = "Slope" Then
                                iSlopecol = i
                            End If
                            If arrAmp(0, i) = "Off Time" Then
                                iOfftcol = i
                            End If
                            If arrAmp(0, i) = "Amp L" Then
                                iAmpLcol = i
                            End If
                            If arrAmp(0, i) = "Amp R" Then
                                iAmpRcol = i
                            End If
                            If arrAmp(0, i) = "Trap Nr" Then
                                iTrapNrcol = i
                            End If
                            If arrAmp(0, i) = "Trap Interval" Then
                                iTrapIntcol = i
                            End If
                        Next
                        ' A zero index means the name was not found, so a wanted column at
                        ' position 0 is also rejected. Example: the headers Index, Pulse Period,
                        ' Slope, Off Time, Amp L, Amp R, Trap Nr, Trap Interval give indices 1 to
                        ' 7 and pass. Moving Slope to the front gives iSlopecol 0 and fails.
                        If iPPcol = 0 Or iSlopecol = 0 Or iOfftcol = 0 Or iAmpLcol = 0 Or iAmpRcol = 0 Or iTrapNrcol = 0 Or iTrapIntcol = 0 Then
                            sMsg = "At least one expected column in Constants/Amplitude File not included. (First column has to be INDEX.)"
                            GoTo lblError1
                        End If

                        ' Cleared so the per-row messages below start empty.
                        sMsg = ""
                        ' Every CSV row is checked against THR and MCL of the selected electrodes.
                        ' glElectrodeL and glElectrodeR are used here as 1-based indexes into
                        ' gfreqParL/gfreqParR. Without a valid electrode on both sides the rows
                        ' are not checked here, and the electrode checks further down report it.
                        ' All violations are collected and shown together.
                        If INISettings.glElectrodeL >= 1 And INISettings.glElectrodeR >= 1 And GetUbound(gfreqParL) >= INISettings.glElectrodeL - 1 And GetUbound(gfreqParR) >= INISettings.glElectrodeR - 1 Then
                            ' Rows 1 onward are data, and row 0 is the header. Val turns the cell
                            ' text into a number, 0 for non-numeric text. Example: with left MCL
                            ' 80 and THR 20, a cell '85' adds one 'must not exceed MCL' line and
                            ' '15' adds one 'at least at THR' line. The values 20 and 80 pass,
                            ' because both tests are strict.
                            For i As Integer = 1 To UBound(arrAmp, 1)
                                If (INISettings.gfreqParL(INISettings.glElectrodeL - 1).sMCL < Val(arrAmp(i, iAmpLcol))) Then
                                    sMsg = sMsg & "Amplitude Left (=" & arrAmp(i, iAmpLcol) & ") must not exceed MCL (=" & TStr(INISettings.gfreqParL(INISettings.glElectrodeL - 1).sMCL) & ")." & vbCrLf
                                End If
                                If (INISettings.gfreqParL(INISettings.glElectrodeL - 1).sTHR > Val(arrAmp(i, iAmpLcol))) Then
                                    sMsg = sMsg & "Amplitude Left (=" & arrAmp(i, iAmpLcol) & ") must be at least at THR (=" & TStr(INISettings.gfreqParL(INISettings.glElectrodeL - 1).sTHR) & ")." & vbCrLf
                                End If

                                If (INISettings.gfreqParR(INISettings.glElectrodeR - 1).sMCL < Val(arrAmp(i, iAmpRcol))) Then
                                    sMsg = sMsg & "Amplitude Right (=" & arrAmp(i, iAmpRcol) & ") must not exceed MCL (=" & TStr(INISettings.gfreqParR(INISettings.glElectrodeR - 1).sMCL) & ")." & vbCrLf
                                End If
                                If (INISettings.gfreqParR(INISettings.glElectrodeR - 1).sTHR > Val(arrAmp(i, iAmpRcol))) Then
                                    sMsg = sMsg & "Amplitude Right (=" & arrAmp(i, iAmpRcol) & ") must be at least at THR (=" & TStr(INISettings.gfreqParR(INISettings.glElectrodeR - 1).sTHR) & ")." & vbCrLf
                                End If
                            Next
                        End If

                        ' Any collected amplitude message stops list creation before rows are
                        ' built.
                        If Len(sMsg) Then
                            GoTo lblError1
                        End If

                    End If

                    ' Reader is released here on both paths. The parsed rows stay in arrAmp for
                    ' the lookups below.
                    Reader = Nothing
            End Select

            ' Experiment type
            Select Case INISettings.glExpType
                ' Type 0 builds a pair of rows for every combination of slope, pulse period,
                ' ITDfs, ITDenv, off time, order and left amplitude. The checks run in stages, and
                ' each stage collects all its messages before one jump to lblError1. First come
                ' missing series and settings, then electrode existence together with the ITD
                ' limits, then the amplitude limits.
                Case 0

                    ' Check Configuration
                    If IsNothing(Config.gPP) Then sMsg = sMsg & "No Pulse Period specified" & vbCrLf
                    If IsNothing(Config.gslope) Then sMsg = sMsg & "No Slope specified" & vbCrLf
                    If IsNothing(Config.gOffTime) Then sMsg = sMsg & "No Off Time specified" & vbCrLf
                    If IsNothing(Config.gITDfs) Then sMsg = sMsg & "No ITDfs specified" & vbCrLf
                    If IsNothing(Config.gITDenv) Then sMsg = sMsg & "No ITDEnv specified" & vbCrLf
                    If IsNothing(Config.gOrder) Then sMsg = sMsg & "No order specified" & vbCrLf

                    ' Zero is rejected as well as negative values, since the test is 'below 1'.
                    If INISettings.glRepetition < 1 Then sMsg = sMsg & "Item Repetition is negative" & vbCrLf

                    If IsNothing(Config.gAmpL) Then sMsg = sMsg & "No Amplitude Left specified. In Case of using Constants/Amplitude File: define one default Amplitude for the case that parameter combination does not exist in Constants/Amplitude File." & vbCrLf
                    If IsNothing(Config.gAmpR) Then sMsg = sMsg & "No Amplitude Right specified. In Case of using Constants/Amplitude File: define one default Amplitude for the case that parameter combination does not exist in Constants/Amplitude File." & vbCrLf
                    ' GetUbound compares the last indices of the two series. AmpL with 3 values
                    ' (last index 2) and AmpR with 2 (last index 1) is rejected. AmpR with more
                    ' values passes, and its extra values are never placed in rows.
                    If Not IsNothing(Config.gAmpR) AndAlso GetUbound(Config.gAmpR) < GetUbound(Config.gAmpL) Then sMsg = sMsg & "Amplitude Right needs at least as many values as Amplitude Left." & vbCrLf

                    ' Or evaluates both sides, and an electrode number below 1 on either side
                    ' counts as unset.
                    If INISettings.glElectrodeL < 1 Or INISettings.glElectrodeR < 1 Then sMsg = sMsg & "No Electrodes specified." & vbCrLf
                    ' Jumping here keeps the later steps from indexing gfreqParL/gfreqParR with an
                    ' electrode below 1.
                    If Len(sMsg) > 0 Then GoTo lblError1

                    sMsg = ""
                    ' Electrode numbers start at 1 while gfreqParL starts at 0, so electrode 5
                    ' needs an upper bound of at least 4; with four entries (upper bound 3) the
                    ' message is added. The jump for this comes only after the ITD checks, so both
                    ' kinds of message are shown together.
                    If GetUbound(gfreqParL) < (INISettings.glElectrodeL - 1) Then
                        sMsg = sMsg & "Left Channel: Signal not specified for electrode " & TStr(INISettings.glElectrodeL) & vbCrLf
                    End If

                    If GetUbound(gfreqParR) < (INISettings.glElectrodeR - 1) Then
                        sMsg = sMsg & "Right Channel: Signal not specified for electrode " & TStr(INISettings.glElectrodeR) & vbCrLf
                    End If

                    ' Each ITDfs value is tested against half of each side's offset. '/' gives a
                    ' fractional limit: glOffsetL 1001 gives 500.5, so 500 passes and 501 fails.
                    For z As Integer = 0 To UBound(Config.gITDfs)
                        If (Config.gITDfs(z) > INISettings.glOffsetL / 2) Then
                            sMsg = sMsg & "ITDfs (=" & Config.gITDfs(z) & ") must not exceed Offset Left / 2 (=" & TStr(INISettings.glOffsetL / 2) & ")." & vbCrLf
                        End If
                        If (Config.gITDfs(z) > INISettings.glOffsetR / 2) Then
                            sMsg = sMsg & "ITDfs (=" & Config.gITDfs(z) & ") must not exceed Offset Right / 2 (=" & TStr(INISettings.glOffsetR / 2) & ")." & vbCrLf
                        End If
                    Next z

                    ' The same two limits apply to every ITDenv value.
                    For z As Integer = 0 To UBound(Config.gITDenv)
                        If (Config.gITDenv(z) > INISettings.glOffsetL / 2) Then
                            sMsg = sMsg & "ITDenv (=" & Config.gITDenv(z) & ") must not exceed Offset Left / 2 (=" & TStr(INISettings.glOffsetL / 2) & ")." & vbCrLf
                        End If
                        If (Config.gITDenv(z) > INISettings.glOffsetR / 2) Then
                            sMsg = sMsg & "ITDenv values (=" & Config.gITDenv(z) & ") must not exceed Offset Right / 2(=" & TStr(INISettings.glOffsetR / 2) & ")." & vbCrLf
                        End If
                    Next z
                    ' This jump guards the block below, which indexes gfreqParL(glElectrodeL − 1)
                    ' and gfreqParR(glElectrodeR − 1). Those entries exist only when the electrode
                    ' checks above added nothing.
                    If Len(sMsg) Then GoTo lblError1

                    ' reset sMsg:
                    sMsg = ""

                    ' Every left amplitude has to satisfy THR ≤ value ≤ MCL of the selected left
                    ' electrode. With THR 20 and MCL 80, the values 20 and 80 pass and 81 fails.
                    For z As Integer = 0 To UBound(Config.gAmpL)
                        If (gfreqParL(INISettings.glElectrodeL - 1).sMCL < Config.gAmpL(z)) Then
                            sMsg = sMsg & "Amplitude Left (=" & Config.gAmpL(z) & ") must not exceed MCL (=" & TStr(gfreqParL(INISettings.glElectrodeL - 1).sMCL) & ")." & vbCrLf
                        End If
                        If (gfreqParL(INISettings.glElectrodeL - 1).sTHR > Config.gAmpL(z)) Then
                            sMsg = sMsg & "Amplitude Left (=" & Config.gAmpL(z) & ") must be at least at THR (=" & TStr(gfreqParL(INISettings.glElectrodeL - 1).sTHR) & ")." & vbCrLf
                        End If

                    Next z

                    For z As Integer = 0 To UBound(Config.gAmpR)
                        If (gfreqParR(INISettings.glElectrodeR - 1).sMCL < Config.gAmpR(z)) Then
                            sMsg = sMsg & "Amplitude Right (=" & Config.gAmpR(z) & ") must not exceed MCL (=" & TStr(gfreqParR(INISettings.glElectrodeR - 1).sMCL) & ")." & vbCrLf
                        End If
                        If (gfreqParR(INISettings.glElectrodeR - 1).sTHR > Config.gAmpR(z)) Then
                            sMsg = sMsg & "Amplitude Right (=" & Config.gAmpR(z) & ") must be at least at THR (=" & TStr(gfreqParR(INISettings.glElectrodeR - 1).sTHR) & ")." & vbCrLf
                        End If
                    Next z

                    If Len(sMsg) Then GoTo lblError1

                    ' Create item list

                    .Clear()


                    ' iFound marks whether the amplitude file gave Amp L/Amp R for the current
                    ' pair, and l walks the file rows.
                    Dim itemindex, iITDfsindex, ippindex, iITDenvindex As Integer
                    Dim iFound, l, iOrderIndex, iA, iSloperangeindex, iOftindex As Integer

                    itemindex = 0
                    sMsg = ""

                    ' The nesting fixes the row order: left amplitude changes fastest, then order,
                    ' off time, ITDenv, ITDfs and pulse period, with slope slowest. Each innermost
                    ' pass adds two rows. With one value per series except five ITDenv and two
                    ' orders, that gives 5 × 2 × 2 = 20 rows.
                    For iSloperangeindex = 0 To UBound(Config.gslope)
                        For ippindex = 0 To UBound(Config.gPP)
                            For iITDfsindex = 0 To UBound(Config.gITDfs)
                                For iITDenvindex = 0 To UBound(Config.gITDenv)
                                    For iOftindex = 0 To UBound(Config.gOffTime)
                                        For iOrderIndex = 0 To UBound(Config.gOrder)
                                            ' gAmpR is read with gAmpL's index, so it needs at
                                            ' least as many values as gAmpL (checked above). The
                                            ' two lists are paired by position, not crossed.
                                            For iA = 0 To UBound(Config.gAmpL)
                                                ' ItemCount is raised to cover both rows of the pair
                                                ' before either is written. At itemindex 4 it
                                                ' becomes 6, so rows 4 and 5 exist.
                                                .ItemCount = itemindex + 2
                                                ' INDEX starts at 1 while itemindex starts at 0, so
                                                ' row 4 gets INDEX '5'.
                                                .Item(itemindex, "INDEX") = TStr(itemindex + 1)
                                                .Item(itemindex, "SLOPE") = Config.gslope(iSloperangeindex)
                                                .Item(itemindex, "OFF TIME") = Config.gOffTime(iOftindex)
                                                .Item(itemindex, "PULSE PERIOD") = Config.gPP(ippindex)

                                                .Item(itemindex, "ITD FS") = Config.gITDfs(iITDfsindex)

                                                ' ITDenv -1 with ITDfs 200 gives ITD ENV 200. ITDenv
                                                ' 300 is stored unchanged.
                                                If (Config.gITDenv(iITDenvindex)) > -1 Then
                                                    .Item(itemindex, "ITD ENV") = Config.gITDenv(iITDenvindex)
                                                Else
                                                    .Item(itemindex, "ITD ENV") = Config.gITDfs(iITDfsindex)
                                                End If

                                                .Item(itemindex, "ORDER") = Config.gOrder(iOrderIndex)

                                                ' The first row of the pair gets CHANNEL 0 and the
                                                ' second CHANNEL 1, and all other fields match.
                                                ' OnStimulateSelected uses CHANNEL to choose which
                                                ' side of the active pair the reference replaces,
                                                ' and the type-0 experiment scores against it.
                                                .Item(itemindex, "CHANNEL") = 0
                                                iFound = 0

                                                ' With a file, the first data row supplies both
                                                ' amplitudes if its pulse period, slope and off time
                                                ' equal the row's values and its Trap Nr and Trap
                                                ' Interval cells equal the TStr texts of the Config
                                                ' values. Exit For stops at that first match.
                                                If Len(Config.gszAmpFileName) Then

                                                    For l = 1 To UBound(arrAmp, 1)


                                                        If ((arrAmp(l, iPPcol) = Config.gPP(ippindex)) And (arrAmp(l, iSlopecol) = Config.gslope(iSloperangeindex)) And (arrAmp(l, iOfftcol) = Config.gOffTime(iOftindex)) And (arrAmp(l, iTrapNrcol) = TStr(Config.glTrapNumber)) And (arrAmp(l, iTrapIntcol) = TStr(Config.gsTrapInterval))) Then
                                                            .Item(itemindex, "AMP L") = arrAmp(l, iAmpLcol)
                                                            .Item(itemindex, "AMP R") = arrAmp(l, iAmpRcol)
                                                            iFound = 1
                                                            Exit For
                                                        End If
                                                    Next

                                                End If

                                                ' With no match, the pair takes the paired Config
                                                ' amplitudes at iA. If a file is in use, both row
                                                ' positions (counted from 0) are recorded: the pair
                                                ' at itemindex 4 adds '4 5 ', and those rows carry
                                                ' INDEX 5 and 6.
                                                If (iFound <> 1) Then
                                                    .Item(itemindex, "AMP L") = Config.gAmpL(iA)
                                                    .Item(itemindex, "AMP R") = Config.gAmpR(iA)
                                                    If Len(Config.gszAmpFileName) Then
                                                        sMsg = sMsg & TStr(itemindex) & " " & TStr(itemindex + 1) & " "
                                                    End If
                                                End If

                                                .Item(itemindex, "TRAP INTERVAL") = TStr(Config.gsTrapInterval)

                                                .Item(itemindex, "TRAP NR") = TStr(Config.glTrapNumber)

                                                ' Second row of the pair. itemindex moves to it, and
                                                ' the same fields are written again except CHANNEL.
                                                itemindex = itemindex + 1
                                                .Item(itemindex, "INDEX") = TStr(itemindex + 1)
                                                .Item(itemindex, "SLOPE") = Config.gslope(iSloperangeindex)
                                                .Item(itemindex, "OFF TIME") = Config.gOffTime(iOftindex)
                                                .Item(itemindex, "PULSE PERIOD") = Config.gPP(ippindex)

                                                .Item(itemindex, "ITD FS") = Config.gITDfs(iITDfsindex)

                                                If (Config.gITDenv(iITDenvindex)) > -1 Then
                                                    .Item(itemindex, "ITD ENV") = Config.gITDenv(iITDenvindex)
                                                Else
                                                    .Item(itemindex, "ITD ENV") = Config.gITDfs(iITDfsindex)
                                                End If

                                                .Item(itemindex, "ORDER") = Config.gOrder(iOrderIndex)

                                                .Item(itemindex, "CHANNEL") = 1
                                                ' The amplitudes are copied from the first row, so
                                                ' the file lookup runs once per pair and both rows
                                                ' carry the same values.
                                                .Item(itemindex, "AMP L") = .Item(itemindex - 1, "AMP L")
                                                .Item(itemindex, "AMP R") = .Item(itemindex - 1, "AMP R")

                                                .Item(itemindex, "TRAP INTERVAL") = TStr(Config.gsTrapInterval)

                                                .Item(itemindex, "TRAP NR") = TStr(Config.glTrapNumber)

                                                ' itemindex ends two higher than at the start of the
                                                ' pass, which matches the ItemCount set at the top
                                                ' of the next pass.
                                                itemindex = itemindex + 1
                                            Next iA
                                        Next iOrderIndex
                                    Next iOftindex
                                Next iITDenvindex
                            Next iITDfsindex
                        Next ippindex
                    Next iSloperangeindex

                    ' Missing combinations give one information box after all rows are built. It
                    ' does not fail the call, and clearing sMsg lets the success path return 0.
                    If Len(sMsg) > 0 Then
                        sMsg = sMsg & "for these columns the parameter combination wasn't found in constant/Amplitude File, Variable Amplitude was used instead."
                        MsgBox(sMsg, MsgBoxStyle.Information)
                        sMsg = ""
                    End If

                ' Types 1 and 2 check fewer fields: no ITD or order series is needed, since those
                ' columns are not filled. Type 2 also needs at least one Config.gChannel value.
                Case 1, 2

                    If IsNothing(Config.gPP) Then sMsg = sMsg & "No Pulse Period specified" & vbCrLf
                    If IsNothing(Config.gslope) Then sMsg = sMsg & "No Slope specified" & vbCrLf
                    If IsNothing(Config.gOffTime) Then sMsg = sMsg & "No Off Time specified" & vbCrLf

                    If INISettings.glRepetition < 1 Then sMsg = sMsg & "Item Repetition is negative" & vbCrLf

                    If IsNothing(Config.gAmpL) Then sMsg = sMsg & "No Amplitude Left specified. In Case of using Constants/Amplitude File: define one default Amplitude for the case that parameter combination does not exist in Constants/Amplitude File." & vbCrLf
                    If IsNothing(Config.gAmpR) Then sMsg = sMsg & "No Amplitude Right specified. In Case of using Constants/Amplitude File: define one default Amplitude for the case that parameter combination does not exist in Constants/Amplitude File." & vbCrLf
                    If Not IsNothing(Config.gAmpR) AndAlso GetUbound(Config.gAmpR) < GetUbound(Config.gAmpL) Then sMsg = sMsg & "Amplitude Right needs at least as many values as Amplitude Left." & vbCrLf

                    ' A last index of -1 is taken to mean an empty channel series.
                    If (INISettings.glExpType = 2) AndAlso (GetUbound(Config.gChannel) = -1) Then sMsg = sMsg & "No Channel specified" & vbCrLf
                    If INISettings.glElectrodeL < 1 Or INISettings.glElectrodeR < 1 Then sMsg = sMsg & "No Electrodes specified" & vbCrLf

                    If Len(sMsg) > 0 Then GoTo lblError1

                    sMsg = ""


                    ' Here the electrode-existence messages are acted on at once, because no ITD
                    ' checks follow for these types.
                    If GetUbound(gfreqParL) < (INISettings.glElectrodeL - 1) Then
                        sMsg = sMsg & "Left Channel: Signal not specified for electrode " & TStr(INISettings.glElectrodeL) & vbCrLf
                    End If

                    If GetUbound(gfreqParR) < (INISettings.glElectrodeR - 1) Then
                        sMsg = sMsg & "Right Channel: Signal not specified for electrode " & TStr(INISettings.glElectrodeR) & vbCrLf
                    End If

                    If Len(sMsg) Then GoTo lblError1

                    sMsg = ""

                    ' The same inclusive THR/MCL limits as in type 0 apply to every left and right
                    ' amplitude value.
                    For z As Integer = 0 To UBound(Config.gAmpL)
                        If (gfreqParL(INISettings.glElectrodeL - 1).sMCL < Config.gAmpL(z)) Then
                            sMsg = sMsg & "Amplitude Left (=" & Config.gAmpL(z) & ") must not exceed MCL (=" & TStr(gfreqParL(INISettings.glElectrodeL - 1).sMCL) & ")." & vbCrLf
                        End If
                        If (gfreqParL(INISettings.glElectrodeL - 1).sTHR > Config.gAmpL(z)) Then
                            sMsg = sMsg & "Amplitude Left (=" & Config.gAmpL(z) & ") must be at least at THR (=" & TStr(gfreqParL(INISettings.glElectrodeL - 1).sTHR) & ")." & vbCrLf
                        End If
                    Next z

                    For z As Integer = 0 To UBound(Config.gAmpR)
                        If (gfreqParR(INISettings.glElectrodeR - 1).sMCL < Config.gAmpR(z)) Then
                            sMsg = sMsg & "Amplitude Right (=" & Config.gAmpR(z) & ") must not exceed MCL (=" & TStr(gfreqParR(INISettings.glElectrodeR - 1).sMCL) & ")." & vbCrLf
                        End If
                        If (gfreqParR(INISettings.glElectrodeR - 1).sTHR > Config.gAmpR(z)) Then
                            sMsg = sMsg & "Amplitude Right (=" & Config.gAmpR(z) & ") must be at least at THR (=" & TStr(gfreqParR(INISettings.glElectrodeR - 1).sTHR) & ")." & vbCrLf
                        End If
                    Next z

                    If Len(sMsg) Then GoTo lblError1

                    ' Create item list

                    .Clear()


                    ' These counters are declared again inside this Case block and are separate
                    ' from the type-0 ones.
                    Dim itemindex, iOftindex As Integer
                    Dim iFound, l, ippindex, iA, iSloperangeindex As Integer

                    itemindex = 0
                    sMsg = ""
                    ' Nesting order: slope slowest, then pulse period, then left amplitude, with
                    ' off time fastest. Type 1 adds one row per combination, and type 2 adds one
                    ' per Config.gChannel value. So 2 slopes × 1 period × 3 amplitudes × 1 off
                    ' time give 6 rows in type 1, and 18 in type 2 with three channels.
                    For iSloperangeindex = 0 To UBound(Config.gslope)
                        For ippindex = 0 To UBound(Config.gPP)
                            For iA = 0 To UBound(Config.gAmpL)
                                For iOftindex = 0 To UBound(Config.gOffTime)
                                    ' Type 2 sets this again for each channel row inside its
                                    ' branch, so the count always covers the row being written.
                                    .ItemCount = itemindex + 1

                                    If INISettings.glExpType = 1 Then
                                        .ItemCount = itemindex + 1
                                        .Item(itemindex, "INDEX") = TStr(itemindex + 1)
                                        .Item(itemindex, "SLOPE") = Config.gslope(iSloperangeindex)
                                        .Item(itemindex, "OFF TIME") = Config.gOffTime(iOftindex)

                                        .Item(itemindex, "PULSE PERIOD") = Config.gPP(ippindex)
                                        iFound = 0

                                        If Len(Config.gszAmpFileName) Then
                                            ' search the row matching the item parameters
                                            For l = 1 To UBound(arrAmp, 1)
                                                ' The same first-match lookup as in type 0. Rows
                                                ' with no match are listed by one position, counted
                                                ' from 0.
                                                If ((arrAmp(l, iPPcol) = Config.gPP(ippindex)) And (arrAmp(l, iSlopecol) = Config.gslope(iSloperangeindex)) And (arrAmp(l, iOfftcol) = Config.gOffTime(iOftindex)) And (arrAmp(l, iTrapNrcol) = TStr(Config.glTrapNumber)) And (arrAmp(l, iTrapIntcol) = TStr(Config.gsTrapInterval))) Then
                                                    .Item(itemindex, "AMP L") = arrAmp(l, iAmpLcol)
                                                    .Item(itemindex, "AMP R") = arrAmp(l, iAmpRcol)
                                                    iFound = 1
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        If (iFound <> 1) Then
                                            .Item(itemindex, "AMP L") = Config.gAmpL(iA)
                                            .Item(itemindex, "AMP R") = Config.gAmpR(iA)
                                            If Len(Config.gszAmpFileName) Then
                                                ' Records the position, counted from 0, of the row
                                                ' with no match: '3 ' for the row with INDEX 4.
                                                sMsg = sMsg & TStr(itemindex) & " "
                                            End If
                                        End If

                                        .Item(itemindex, "TRAP INTERVAL") = TStr(Config.gsTrapInterval)

                                        .Item(itemindex, "TRAP NR") = TStr(Config.glTrapNumber)

                                        itemindex = itemindex + 1


                                    ElseIf INISettings.glExpType = 2 Then
                                        ' Type 2 never looks at the amplitude file. Every channel
                                        ' row takes the paired Config amplitudes at iA, and the
                                        ' other columns repeat across the channel rows of one
                                        ' combination.
                                        For iChannelIndex As Integer = 0 To UBound(Config.gChannel)
                                            .ItemCount = itemindex + 1
                                            .Item(itemindex, "CHANNEL") = Config.gChannel(iChannelIndex)
                                            .Item(itemindex, "INDEX") = TStr(itemindex + 1)
                                            .Item(itemindex, "SLOPE") = Config.gslope(iSloperangeindex)
                                            .Item(itemindex, "OFF TIME") = Config.gOffTime(iOftindex)

                                            .Item(itemindex, "PULSE PERIOD") = Config.gPP(ippindex)
                                            .Item(itemindex, "AMP L") = Config.gAmpL(iA)
                                            .Item(itemindex, "AMP R") = Config.gAmpR(iA)
                                            .Item(itemindex, "TRAP INTERVAL") = TStr(Config.gsTrapInterval)
                                            .Item(itemindex, "TRAP NR") = TStr(Config.glTrapNumber)


                                            itemindex = itemindex + 1

                                        Next iChannelIndex

                                    End If

                                Next iOftindex
                            Next iA
                        Next ippindex

                    Next iSloperangeindex

                    If Len(sMsg) > 0 Then
                        sMsg = sMsg & "for these columns the parameter combination wasn't found in constant/Amplitude File, Variable Amplitude was used instead."
                        MsgBox(sMsg, MsgBoxStyle.Information)
                        sMsg = ""
                    End If
                ' Any other type only shows a message. The rows stay as they were, the silence
                ' flag is still cleared, and the function returns 0.
                Case Else
                    MsgBox("he?")
            End Select

            ' Clearing gblnSilenceCreated makes the type-2 paths call CreateSilence again before
            ' their next playback, since they check this flag first.
            gblnSilenceCreated = False
        End With

        OnCreateItemList = 0
        Exit Function

lblError1:
        ' With no message, the label falls back to the text of errors, which is '0' at this point.
        If Len(sMsg) = 0 Then sMsg = TStr(errors)
        MsgBox(sMsg, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Create Item List")
        If errors = 0 Then errors = 1
        OnCreateItemList = errors

    End Function

    ''' <summary>
    ''' Plays the row at ItemList.ItemIndex, so callers set that index first. CreateStimSequence
    ''' gives the active pair in szLeft/szRight and the reference pair in szLeft0/szRight0. Types 0
    ''' and 1 play two intervals in the order orderindex gives. Type 2 plays one interval from the
    ''' reference pair and the silence files. lTO receives the computed duration, which WaitForReady
    ''' gets doubled. The result is '' on success or cancel, and the error text otherwise.
    ''' </summary>
    Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String

        Dim StartTime As Long                   ' Start time of current trial
        Dim szMsg As String
        szMsg = ""
        Dim szLeft0, szRight0 As String
        szLeft0 = ""
        szRight0 = ""

        Dim ilch As Integer

        Dim orderindex As Integer
        Dim iActiveOrder As Integer
        Dim ppvalue As Double
        Dim offtValue As Integer
        Dim totaltd As Integer
        Dim otime As Integer


        With ItemList

            ' WaitHP is first called with 0 and its result is ignored. Later calls pass a delay
            ' and return True to cancel.
            WaitHP(StartTime, 0)
            Select Case INISettings.glExpType

                Case 0
                    ' Type 0 reads both flags from the row, so each row's CHANNEL and ORDER decide
                    ' which side is swapped and which interval comes first.
                    ilch = Val(.Item(.ItemIndex, "CHANNEL"))
                    orderindex = Val(.Item(.ItemIndex, "ORDER"))

                Case 1
                    ' Type 1 fixes channel 1 and order 1. The left side of the active pair is
                    ' replaced by the reference, and the reference plays first.
                    ilch = 1
                    orderindex = 1 'ILChidden has to be always set to 1

                Case 2
                    ilch = 1
                    orderindex = 0 'Not necessary
                    ' Type 2 builds the two silence files only while gblnSilenceCreated is False.
                    ' otime is derived in ms: TRAP INTERVAL 36666 µs, glTrapNumber 10, OFF TIME 21
                    ' ms and glOffsetL 0 give 366.66 − 21 + 0 = 345.66, stored in the Integer as
                    ' 346.
                    If gblnSilenceCreated = False Then
                        ppvalue = Val(.Item(.ItemIndex, "PULSE PERIOD"))
                        offtValue = Val(.Item(.ItemIndex, "OFF TIME"))
                        otime = Val(.Item(.ItemIndex, "TRAP INTERVAL")) / 1000 * Config.glTrapNumber - offtValue + (INISettings.glOffsetL / 1000)


                        szMsg = CreateSilence(0, ppvalue, otime, "silence_00")
                        ' The second silence file is built only when the first succeeded, so szMsg
                        ' keeps the first error.
                        If Len(szMsg) = 0 Then szMsg = CreateSilence(1, ppvalue, otime, "silence_01")

                    End If

            End Select

            If INISettings.glExpType = 1 Then
                ' Type 1 passes Config.gsITDenvStart as the last argument, and type 0 passes 0.
                ' Type 2 runs only when the silence step left szMsg empty, and it hands over the
                ' reference variables for both the active and the reference outputs.
                szMsg = CreateStimSequence(.ItemIndex, szLeft, szRight, szLeft0, szRight0, ilch, Config.gsITDenvStart)
            ElseIf INISettings.glExpType = 0 Then
                szMsg = CreateStimSequence(.ItemIndex, szLeft, szRight, szLeft0, szRight0, ilch, 0)

            ElseIf INISettings.glExpType = 2 And Len(szMsg) = 0 Then
                szMsg = CreateStimSequence(.ItemIndex, szLeft0, szRight0, szLeft0, szRight0, ilch, 0)

            End If

            ' An error text skips the whole Else block, and execution falls through past End With
            ' into lblError.
            If Len(szMsg) Then
            Else


                ' totaltd is the first trapezoid without its off time, in µs: 36666 − 21 × 1000 =
                ' 15666. lTO adds the other TRAP NR − 1 intervals and glOffsetL and converts to
                ' ms: (15666 + 36666 × 9 + 0) / 1000 = 345.66, stored as 346.
                totaltd = Val(.Item(.ItemIndex, "TRAP INTERVAL")) - (Val(.Item(.ItemIndex, "OFF TIME"))) * 1000
                lTO = (totaltd + Val(.Item(.ItemIndex, "TRAP INTERVAL")) * (Val(.Item(.ItemIndex, "TRAP NR")) - 1) + INISettings.glOffsetL) / 1000

                ' CHANNEL 0 replaces the right side of the active pair with the reference; any
                ' other channel replaces the left side. The active pair keeps only the other side
                ' from CreateStimSequence.
                If ilch = 0 Then
                    szRight = szRight0
                Else
                    szLeft = szLeft0
                End If

                ' For type 2 both sides are reset to the reference pair. The channel choice is
                ' made below, when the silence files are loaded with them.
                If INISettings.glExpType = 2 Then
                    szLeft = szLeft0
                    szRight = szRight0

                End If

                ' Load the first stimulus
                iActiveOrder = 0
                ' Types 0 and 1 load the active pair first only when orderindex is 0, so type 1's
                ' fixed orderindex of 1 plays the reference first. Type 2 reads CHANNEL again. 0
                ' pairs the left reference with right silence, 1 left silence with the right
                ' reference, and 2 both reference sides. Any other CHANNEL loads nothing, and
                ' szMsg stays empty.
                If INISettings.glExpType < 2 Then
                    If orderindex = iActiveOrder Then
                        szMsg = LoadStimulationFile(szLeft, szRight, 0, 0)
                    Else
                        szMsg = LoadStimulationFile(szLeft0, szRight0, 0, 0)
                    End If
                Else
                    ilch = Val(.Item(.ItemIndex, "CHANNEL"))
                    If (ilch = 0) Then
                        szMsg = LoadStimulationFile(szLeft0, "silence_01", 0, 0)
                    ElseIf (ilch = 1) Then
                        szMsg = LoadStimulationFile("silence_00", szRight0, 0, 0)
                    ElseIf (ilch = 2) Then
                        szMsg = LoadStimulationFile(szLeft0, szRight0, 0, 0)
                    End If
                End If

                If Len(szMsg) Then GoTo lblError

                ' Send gain commands to left and right amplifier
                ' Subtract sSPLOffset and set volume to play
                If (gStimOutput = STIM.GENMODE.genAcoustical) Then
                    ' In acoustic mode both amplifiers get sSPLOffset + 100 from entry 0 of
                    ' gfreqParL/gfreqParR. The player number in the command is the configured
                    ' value minus 1.
                    Send("/DAC/SetVol/" & (TStr(INIOptions.glPlayerHPLeft - 1)), gfreqParL(0).sSPLOffset + 100)
                    Send("/DAC/SetVol/" & (TStr(INIOptions.glPlayerHPRight - 1)), gfreqParR(0).sSPLOffset + 100)
                End If

                ' Set stimulus output status to ISR_status_Preview
                frmMain.SetOutputStatus(STIM.CHANNEL.chLeft, STIM.ISRSTATUS.isrpreview)
                frmMain.SetOutputStatus(STIM.CHANNEL.chRight, STIM.ISRSTATUS.isrpreview)


                ' Page 1 - Show fixation point
                If WaitHP(StartTime, INISettings.glPreStimBreak) Then
                    GoTo lblCancel
                End If


                ' A cancel raised before starting skips playback and sets a status, but still
                ' returns ''.
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                Else
                    ' Start stimulation of first page
                    szMsg = StartStimulation()
                    If Len(szMsg) Then GoTo lblError

                    frmMain.SetStatus("Stimulation in process - Please wait...")
                    ' The wait allows twice the computed duration: 692 for an lTO of 346.
                    szMsg = WaitForReady(2 * lTO, 0)
                    If Len(szMsg) Then GoTo lblError

                    ' Only the two-interval types load a second pair, and orderindex 1 now selects
                    ' the active one. For ORDER 0 or 1 this is the pair that was not played first.
                    ' The pause before it is glPreStimVisu + glInterStimBreak + glPostStimVisu.
                    If INISettings.glExpType = 1 Or INISettings.glExpType = 0 Then
                        ' Load the second stimulus
                        iActiveOrder = 1
                        WaitHP(StartTime, 0)
                        If (orderindex = iActiveOrder) Then
                            szMsg = LoadStimulationFile(szLeft, szRight, 0, 0)
                        Else
                            szMsg = LoadStimulationFile(szLeft0, szRight0, 0, 0)
                        End If

                        If Len(szMsg) Then GoTo lblError

                        ' Set stimulus output status to ISR_status_Preview
                        frmMain.SetOutputStatus(STIM.CHANNEL.chLeft, STIM.ISRSTATUS.isrpreview)
                        frmMain.SetOutputStatus(STIM.CHANNEL.chRight, STIM.ISRSTATUS.isrpreview)

                        ' Page 0
                        If WaitHP(StartTime, INISettings.glPreStimVisu + INISettings.glInterStimBreak + INISettings.glPostStimVisu) Then
                            GoTo lblCancel
                        End If

                        ' Start stimulation of second page
                        szMsg = StartStimulation()
                        If Len(szMsg) Then GoTo lblError
                        frmMain.SetStatus("Stimulation in process - Please wait...")
                        szMsg = WaitForReady(2 * lTO, 0)
                        If Len(szMsg) Then GoTo lblError

                    End If
                End If

                OnStimulateSelected = ""
                Exit Function

            End If

        End With

lblError:
        ' The error is shown here and also returned with a prefix, so OnStimulateAll can stop
        ' without showing it again.
        MsgBox(szMsg, MsgBoxStyle.Critical, "Stimulate Selected Item")
        OnStimulateSelected = "Stimulate Selected Item: " & szMsg
        Exit Function

lblCancel:
        MsgBox("Stimulation canceled", MsgBoxStyle.Critical, "Stimulate Selected Item")
        ' A cancel returns '' just like success, so callers check gblnCancel to tell them apart.
        OnStimulateSelected = ""

    End Function

    'Create the files for the item
    Public Sub OnCreateAllStimuli()

        ' Builds stimuli for every row of a type-0 list with CreateStimSequence, without playing
        ' them; the same four output strings are overwritten for each row. Types 1 and 2 only show
        ' a not-implemented message and end with a canceled status, and other types do nothing.
        Dim szLeft, szRight, szLeft0, szRight0 As String
        Dim szErr As String
        szLeft0 = ""
        szRight0 = ""
        szLeft = ""
        szRight = ""
        szErr = ""

        Dim channum1 As Integer


        With ItemList

            ' Create the stimulus sequences for all items
            Select Case INISettings.glExpType

                Case 0
                    ' ItemIndex is moved to each row before the call, and the row's CHANNEL is
                    ' passed along, as OnStimulateSelected does for type 0.
                    For i As Integer = 0 To .ItemCount - 1
                        .ItemIndex = i
                        channum1 = Val(.Item(.ItemIndex, "CHANNEL"))


                        szErr = CreateStimSequence(i, szLeft, szRight, szLeft0, szRight0, channum1, 0)
                        If Len(szErr) Then GoTo lblError
                        ' Allow user to cancel
                        System.Windows.Forms.Application.DoEvents()
                        ' DoEvents just before this lets a cancel click set gblnCancel. The loop
                        ' then stops and shows 'Creating canceled' as an error.
                        If gblnCancel Then
                            szErr = "Creating canceled"
                            GoTo lblError
                        End If
                        ' Set progress bar
                        frmMain.SetProgressbar(CSng(i) / CSng(.ItemCount) * 100)

                    Next

                    ' Progress is set as i / count after each row, so with 20 rows it reaches 95 %
                    ' before this status is shown.
                    frmMain.SetStatus("All stimuli created.")

                Case 1, 2

                    MsgBox("This function is not implemented yet. ", MsgBoxStyle.OkOnly)
                    GoTo lblCancel

            End Select
        End With
        Exit Sub

lblError:
        MsgBox(szErr, MsgBoxStyle.Critical, "Create All Stimuli")
        Exit Sub
lblCancel:
        frmMain.SetStatus("Creating of stimuli canceled!")

    End Sub

    'Start the experiment
    Public Sub OnStimulateAll()


        ' Plays every row in list order through OnStimulateSelected, and moves ItemIndex first
        ' because that function reads the current index. The first error ends the loop, since
        ' OnStimulateSelected has already shown the message. lto is overwritten by each call.
        Dim iIndex As Integer
        Dim lto As Integer
        Dim szErr As String
        Dim szLeft, szRight As String
        szLeft = ""
        szRight = ""

        With ItemList
            ' Stimulate all items
            For iIndex = 0 To .ItemCount - 1
                .ItemIndex = iIndex
                szErr = OnStimulateSelected(iIndex, lto, szLeft, szRight)
                ' Any returned text stops the run without a further message.
                If Len(szErr) Then Exit Sub

                ' Allow user to cancel
                System.Windows.Forms.Application.DoEvents()
                ' A cancel inside OnStimulateSelected returns '', so it is caught here through the
                ' flag after DoEvents.
                If gblnCancel Then
                    MsgBox("Stimulation canceled")
                    Exit Sub
                End If

                ' Set progress bar
                frmMain.SetProgressbar(CSng(iIndex + 1) / CSng(.ItemCount) * 100)

            Next iIndex

            ' Progress uses iIndex + 1, so the last row reaches 100 %.
            frmMain.SetStatus("All items stimulated.")

        End With
    End Sub

    ' Experiment
    Public Function OnStartExperiment(ByRef lRow As Integer) As String

        ' Runs the subject session for the current experiment type. It returns '' when the type's
        ' loop ends, and 'Experiment Canceled' when gblnCancel is set, the subject sends 258 or
        ' WaitHP reports a cancel. The codes 256, 257 and 258 act as control codes, while 0 to
        ' glExpAFC − 1 are answers. Each wait polls frmExp.GetResponse after DoEvents, so the
        ' window stays responsive. A failure on one row does not stop the session: the row is
        ' marked FinishedError with the text in DESCRIPTION, and the loop moves on.
        Dim StartTime As Long                   ' Start time of current trial
        Dim szErr As String
        szErr = ""

        Dim szLeft, szRight, szLeft0, szRight0 As String
        szLeft0 = ""
        szRight0 = ""
        szLeft = ""
        szRight = ""
        Dim arr1(), arr2(), arrCorrect(), arrITDcalc() As String
        arrCorrect = Nothing
        arr2 = Nothing
        ' In type 1, calculationArrayTo holds the timeout first and is later reused as a loop
        ' counter while scoring. Both WaitForReady calls use it before that reuse.
        Dim lNrCorrect, calculationArrayTo As Integer
        Dim sStepSize As Double
        Dim lITDenv As Long
        ' iResp is set to -1 before each response wait, so an old value cannot end the wait. Type
        ' 1 also uses it as a loop counter.
        Dim correct, iResp, moveSchieb, schieber, schieb2 As Integer
        Dim sNrCorrect As Double
        Dim blnTurnaround As Boolean
        Dim iOrder, totalinttime, lto, ilchorig As Integer
        Dim currentAmpL, currentAmpR As Double
        Dim ppvalue As Double
        Dim offtValue, otime As Integer


        With frmExp
            .SetProgress(0, "")
        End With

        ' Reset progress bar
        frmMain.SetProgressbar(0)

        ' Set titel
        frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), Color.Black)

        ' Show blank screen immediately before stimulation
        frmExp.ShowBlankScreen(INISettings.gblnExpOnTop)

        ' Disable response buttons
        frmExp.DisableResponse()

        ' Wait for input
        frmExp.ShowStartScreen()
        Select Case INISettings.glExpType

            ' Type 0 handles each row the same way. It waits for a control code, builds the pair,
            ' plays the two intervals in ORDER, collects one answer and scores it against CHANNEL
            ' and ORDER. NextItem(-1) chooses the next row and ends the loop when it returns True.
            Case 0

                With ItemList
                    Do
                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing

                        ' Show status text
                        frmMain.SetStatus("Waiting for subject...")

                        ' Enable response buttons
                        frmExp.EnableResponse(True)

                        ' Wait for response
                        iResp = -1
                        ' Waits for 256, 257 or 258 before playing; 258 or the cancel flag ends
                        ' the session.
                        Do
                            System.Windows.Forms.Application.DoEvents()
                            frmExp.GetResponse(iResp)
                        Loop Until (iResp = 256) Or (iResp = 258) Or (iResp = 257) Or gblnCancel

                        ' Disable response buttons
                        frmExp.DisableResponse()

                        If gblnCancel Then GoTo lblCancel
                        ' Cancel experiment if subject pressed cancel
                        If iResp = 258 Then GoTo lblCancel
                        ' ShowStimScreen(256, 0) is the call the code also uses to hide the
                        ' stimulus display.
                        frmExp.ShowStimScreen(256, 0)


                        ' Preview stimulus
                        WaitHP(StartTime, 0)


                        ' Preparing the trap interval:
                        iOrder = Val(.Item(.ItemIndex, "ORDER"))

                        ' totalinttime in µs: 36666 − 21 × 1000 = 15666.
                        totalinttime = Val(.Item(.ItemIndex, "TRAP INTERVAL")) - ((Val(.Item(.ItemIndex, "OFF TIME")) * 1000))

                        ' Create, buffer to the SD-Card and load a complete stimulus sequence
                        ilchorig = Val(.Item(.ItemIndex, "CHANNEL"))
                        szErr = CreateStimSequence(.ItemIndex, szLeft, szRight, szLeft0, szRight0, ilchorig, 0)

                        ' A build error marks the row FinishedError with the text in DESCRIPTION
                        ' and shows the next-item screen. NextItem then moves on, and only a
                        ' cancel leaves the function.
                        If Len(szErr) Then
                            .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                            .Item(.ItemIndex, "DESCRIPTION") = szErr

                            ' Wait for response - otherwise the program will terminate
                            frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                            ' Cancel experiment if subject pressed cancel
                            If gblnCancel Then GoTo lblCancel
                            If iResp = 258 Then GoTo lblCancel
                        Else

                            ' Timeout of the stimulation
                            lto = (totalinttime / 1000.0F + Val(.Item(.ItemIndex, "TRAP INTERVAL")) * (Val(.Item(.ItemIndex, "TRAP NR")) - 1) + INISettings.glOffsetL) / 1000

                            ' Load stimulation file (directly from HDisk to FiFo)
                            If (iOrder = 0) Then
                                szErr = LoadStimulationFile(szLeft, szRight, 0, 0)
                            Else
                                szErr = LoadStimulationFile(szLeft0, szRight0, 0, 0)
                            End If

                            If Len(szErr) Then

                                .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                .Item(.ItemIndex, "DESCRIPTION") = szErr

                                ' Wait for response - otherwise the program will terminate
                                frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                ' Cancel experiment if subject pressed cancel
                                If gblnCancel Then GoTo lblCancel
                                If iResp = 258 Then GoTo lblCancel
                            Else

                                ' The volume is set again before each interval, with entry 0 of
                                ' both gfreqPar arrays plus 100.
                                If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then

                                    ' Send gain commands to left and right amplifier
                                    ' Subtract sSPLOffset and set volume to play
                                    Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPLeft - 1), gfreqParL(0).sSPLOffset + 100)
                                    Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPRight - 1), gfreqParR(0).sSPLOffset + 100)

                                End If

                                ' Set stimulus output status to ISR_status_Preview
                                frmMain.SetOutputStatus(STIM.CHANNEL.chLeft, STIM.ISRSTATUS.isrpreview)
                                frmMain.SetOutputStatus(STIM.CHANNEL.chRight, STIM.ISRSTATUS.isrpreview)
                                ' Page 1 - Show fixation point
                                If WaitHP(StartTime, INISettings.glPreStimBreak) Then
                                    GoTo lblCancel
                                End If

                                ' Display item 0
                                frmExp.ShowStimScreen(0, 0)


                                ' Page 1 - Show fixation point
                                If WaitHP(StartTime, INISettings.glPreStimVisu) Then
                                    GoTo lblCancel
                                End If

                                ' Start stimulation of first page
                                frmMain.SetStatus("Starting stimulation 1")
                                szErr = StartStimulation()

                                ' Catch possible error
                                If Len(szErr) Then
                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                    .Item(.ItemIndex, "DESCRIPTION") = szErr

                                    ' Wait for response - otherwise the program will terminate
                                    frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                    ' Cancel experiment if subject pressed cancel
                                    If gblnCancel Then GoTo lblCancel
                                    If iResp = 258 Then GoTo lblCancel
                                Else

                                    ' Wait for timeout (relative to start of stimulation)
                                    szErr = WaitForReady(2 * lto, 0)
                                    If Len(szErr) Then
                                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                        .Item(.ItemIndex, "DESCRIPTION") = szErr
                                        ' Wait for response - otherwise the program will terminate
                                        frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                        ' Cancel experiment if subject pressed cancel
                                        If gblnCancel Then GoTo lblCancel
                                        If iResp = 258 Then GoTo lblCancel
                                    Else

                                        If WaitHP(StartTime, 0) Then
                                            GoTo lblCancel
                                        End If

                                        ' The two branches on glPostStimVisu against
                                        ' glInterStimBreak do the same post-stimulus wait and
                                        ' screen hide. They differ only in whether the volume
                                        ' commands come after or before it.
                                        If INISettings.glPostStimVisu < INISettings.glInterStimBreak Then

                                            ' Page (2) - Show fixation point
                                            If WaitHP(StartTime, INISettings.glPostStimVisu) Then
                                                GoTo lblCancel
                                            End If

                                            frmExp.ShowStimScreen(256, 0)

                                        End If

                                        If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then

                                            ' Send gain commands to left and right amplifier
                                            ' Subtract sSPLOffset and set volume to play
                                            Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPLeft - 1), gfreqParL(0).sSPLOffset + 100)
                                            Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPRight - 1), gfreqParR(0).sSPLOffset + 100)

                                        End If


                                        If INISettings.glPostStimVisu >= INISettings.glInterStimBreak Then
                                            ' Page (2) - Show fixation point
                                            If WaitHP(StartTime, INISettings.glPostStimVisu) Then
                                                GoTo lblCancel
                                            End If

                                            frmExp.ShowStimScreen(256, 0)

                                        End If

                                        ' Set stimulus output status to ISR_status_Preview
                                        frmMain.SetOutputStatus(STIM.CHANNEL.chLeft, STIM.ISRSTATUS.isrpreview)
                                        frmMain.SetOutputStatus(STIM.CHANNEL.chRight, STIM.ISRSTATUS.isrpreview)

                                        ' Load the second stimulus
                                        If iOrder = 1 Then
                                            ' For the second interval, ORDER 1 now plays the
                                            ' active pair, and any other ORDER plays the
                                            ' reference.
                                            szErr = LoadStimulationFile(szLeft, szRight, 0, 0)
                                        Else
                                            szErr = LoadStimulationFile(szLeft0, szRight0, 0, 0)
                                        End If

                                        If Len(szErr) Then
                                            .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                            .Item(.ItemIndex, "DESCRIPTION") = szErr

                                            ' Wait for response - otherwise the program will terminate
                                            frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                            ' Cancel experiment if subject pressed cancel
                                            If gblnCancel Then GoTo lblCancel
                                            If iResp = 258 Then GoTo lblCancel
                                        Else

                                            ' glInterStimBreak is waited before the second
                                            ' interval is shown and started.
                                            If WaitHP(StartTime, INISettings.glInterStimBreak) Then
                                                GoTo lblCancel
                                            End If

                                            ' Display item 1 in the experiment
                                            frmExp.ShowStimScreen(1, 0)

                                            ' Page 1 - Show fixation point
                                            If WaitHP(StartTime, INISettings.glPreStimVisu) Then
                                                GoTo lblCancel
                                            End If

                                            ' Start stimulation of second page
                                            frmMain.SetStatus("Starting stimulation 2")
                                            szErr = StartStimulation()
                                            If Len(szErr) Then
                                                .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                                .Item(.ItemIndex, "DESCRIPTION") = szErr
                                                ' Wait for response - otherwise the program will terminate
                                                frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                                ' Cancel experiment if subject pressed cancel
                                                If gblnCancel Then GoTo lblCancel
                                                If iResp = 258 Then GoTo lblCancel
                                            Else

                                                ' Wait for timeout (plus time needed for pre page)
                                                szErr = WaitForReady(2 * lto, 0)
                                                If Len(szErr) Then
                                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                                    .Item(.ItemIndex, "DESCRIPTION") = szErr
                                                    ' Wait for response - otherwise the program will terminate
                                                    frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                                    ' Cancel experiment if subject pressed cancel
                                                    If gblnCancel Then GoTo lblCancel
                                                    If iResp = 258 Then GoTo lblCancel
                                                Else

                                                    WaitHP(StartTime, 0)

                                                    ' Enable response buttons
                                                    frmExp.EnableResponse(True)

                                                    If WaitHP(StartTime, INISettings.glPostStimVisu) Then
                                                        GoTo lblCancel
                                                    End If

                                                    ' Hide stimulus
                                                    frmExp.ShowStimScreen(256, 0)


                                                    ' Show status text
                                                    frmMain.SetStatus("Waiting for subject response...")

                                                    ' Wait for response
                                                    iResp = -1
                                                    Do
                                                        System.Windows.Forms.Application.DoEvents()
                                                        ' Accepts only answers 0 to glExpAFC(type) − 1,
                                                        ' which is 0 or 1 for type 0, or the cancel code
                                                        ' 258.
                                                        frmExp.GetResponse(iResp)
                                                    Loop Until (iResp >= 0 And iResp < glExpAFC(INISettings.glExpType)) _
                                                                                Or (iResp = 258) Or gblnCancel

                                                    ' Disable response buttons
                                                    frmExp.DisableResponse()

                                                    If gblnCancel Then GoTo lblCancel
                                                    ' Cancel experiment if subject pressed cancel
                                                    If iResp = 258 Then GoTo lblCancel

                                                    ' Set item status to processing
                                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing

                                                    ' Store response
                                                    .Item(.ItemIndex, "RESPONSE") = CStr(iResp)

                                                    ' Evaluate response
                                                    correct = Val(.Item(.ItemIndex, "CHANNEL"))
                                                    ' Expected answer by CHANNEL/ORDER: 0/0 gives 0, 1/0
                                                    ' gives 1, 0/1 gives 1 and 1/1 gives 0. Any non-zero
                                                    ' ORDER flips the channel.
                                                    If Not (Val(.Item(.ItemIndex, "ORDER")) = 0) Then
                                                        correct = 1 - correct
                                                    End If

                                                    ' CORRECT is stored as the text '1' or '0'.
                                                    If iResp = correct Then

                                                        ' Store correctness as numeric value to ease statistics
                                                        .Item(.ItemIndex, "CORRECT") = "1"

                                                        ' Visual feedback for correct answer
                                                        frmExp.ShowNextScreen("Richtig", Color.DarkGreen)

                                                    Else

                                                        ' Store correctness as numeric value to ease statistics
                                                        .Item(.ItemIndex, "CORRECT") = "0"
                                                        ' Visual feedback for wrong answer
                                                        frmExp.ShowNextScreen("Nicht Richtig", Color.Red)

                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Loop Until .NextItem(-1)
                End With
            ' Type 1 runs interleaved adaptive tracks. Each trial takes the next ITD for the
            ' current row from its own 'ALL ITDs' and 'CORRECT' history, plays the reference and
            ' then the active pair, and scores the answer. Turnarounds go into 'ITD FOR CALC', and
            ' once there are enough, THR and STD are stored and the row is marked FinishedOK. The
            ' control-code wait runs once before the loop and again after each answered trial.
            Case 1

                With ItemList
                    ' Show status text
                    frmMain.SetStatus("Waiting for subject...")

                    ' Disable response buttons
                    frmExp.EnableResponse(False)

                    ' Wait for response
                    iResp = -1
                    Do
                        System.Windows.Forms.Application.DoEvents()
                        frmExp.GetResponse(iResp)
                    Loop Until (iResp = 256) Or (iResp = 258) Or (iResp = 257) Or gblnCancel

                    ' Disable response buttons
                    frmExp.DisableResponse()

                    If gblnCancel Then GoTo lblCancel
                    ' Cancel experiment if subject pressed cancel
                    If iResp = 258 Then GoTo lblCancel
                    Do

                        ' Randomize reseeds Rnd from the timer each trial, before the random order
                        ' is drawn.
                        Randomize()
                        blnTurnaround = False
                        arrITDcalc = Nothing
                        ' A Fresh row starts with its result fields emptied, so it does not pick
                        ' up an older history.
                        If .ItemStatus(.ItemIndex, "") = clsItemList.Status.Fresh Then
                            .Item(.ItemIndex, "All ITDs") = Nothing
                            .Item(.ItemIndex, "CORRECT") = Nothing
                            .Item(.ItemIndex, "ITD FOR CALC") = Nothing
                            .Item(.ItemIndex, "#") = Nothing
                            .Item(.ItemIndex, "THR") = Nothing
                            .Item(.ItemIndex, "STD") = Nothing
                            .Item(.ItemIndex, "DESCRIPTION") = Nothing
                        End If

                        ' First trial of a track: the ITD starts at gsITDenvStart. A start of 400
                        ' gives 'ALL ITDs' = '400', an empty CORRECT and trial number '1'. A row
                        ' whose CORRECT is still empty starts over this way.
                        If Len(.Item(.ItemIndex, "ALL ITDs")) = 0 Or Len(.Item(.ItemIndex, "CORRECT")) = 0 Then
                            lITDenv = Config.gsITDenvStart
                            .Item(.ItemIndex, "ALL ITDs") = TStr(Int(Config.gsITDenvStart))
                            .Item(.ItemIndex, "CORRECT") = ""
                            .Item(.ItemIndex, "#") = "1"

                        Else

                            ' one array with ITDs and one array with corrects
                            arr1 = Split((.Item(.ItemIndex, "ALL ITDs")), " ")
                            arr2 = Split(.Item(.ItemIndex, "CORRECT"), " ")

                            ' remove ITDs without a response
                            If (UBound(arr1, 1) > UBound(arr2, 1)) Then
                                ' If the last ITD has no answer yet, arr1 is cut to the answer
                                ' count and 'ALL ITDs' is rebuilt. '400 350 300' with CORRECT '1
                                ' 1' becomes '400 350'.
                                ReDim Preserve arr1(UBound(arr2, 1))

                                szErr = arr1(0)
                                ' The first entry is copied as text, and Int drops any fraction
                                ' from the later ones.
                                If (UBound(arr1, 1) > 0) Then
                                    For iResp = 1 To UBound(arr1, 1)
                                        szErr = szErr & " " & Int(arr1(iResp))
                                    Next

                                End If

                                .Item(.ItemIndex, "ALL ITDs") = szErr

                            End If


                            ' Step size = gsStepSizeBegin × gsStepSizeFactor ^ (turnarounds so
                            ' far), but not below gsStepSizeEnd. Example with begin 100, factor
                            ' 0.5 and end 20: 2 turnarounds give 25, and 3 give 12.5, which is
                            ' raised to 20.
                            sStepSize = Config.gsStepSizeBegin
                            ' Decrease the step size with each turnaround

                            If Len(.Item(.ItemIndex, "ITD FOR CALC")) > 0 Then
                                arrITDcalc = Split(.Item(.ItemIndex, "ITD FOR CALC"), " ")
                                sStepSize = Config.gsStepSizeBegin * (Config.gsStepSizeFactor ^ (UBound(arrITDcalc, 1) + 1))
                                If (sStepSize < Config.gsStepSizeEnd) Then
                                    sStepSize = Config.gsStepSizeEnd
                                End If
                            End If

                            Console.WriteLine("Stepsize: " & Math.Round(sStepSize, 1))
                            ' Last answer wrong: increase ITD
                            If arr2(UBound(arr2, 1)) = 0 Then
                                lITDenv = Int(arr1(UBound(arr1, 1)) + sStepSize)
                            Else

                                ' If the last answer was right, the trailing '1's are counted.
                                ' calculationArrayTo runs from −UBound to 0, and the index
                                ' −calculationArrayTo walks from the end back to the start.
                                ' CORRECT '0 1 1 1' gives 3.
                                lNrCorrect = 0

                                arrCorrect = Split(.Item(.ItemIndex, "CORRECT"), " ")
                                ' Count the consecutive correct answers at the end
                                For calculationArrayTo = (-1 * UBound(arrCorrect, 1)) To LBound(arrCorrect, 1)
                                    If (arrCorrect(-calculationArrayTo) = 1) Then
                                        lNrCorrect = lNrCorrect + 1
                                    Else
                                        Exit For
                                    End If

                                Next

                                ' The ITD goes down only when the run length is a multiple of
                                ' glNrdownMethod. With 2, a run of 3 keeps the ITD and a run of 4
                                ' lowers it. lITDenv is Long, so 350 − 12.5 = 337.5 is stored as
                                ' 338.
                                moveSchieb = lNrCorrect Mod Config.glNrdownMethod
                                If moveSchieb = 0 Then

                                    lITDenv = Val(arr1(UBound(arr1, 1))) - sStepSize

                                Else
                                    lITDenv = Val(arr1(UBound(arr1, 1)))
                                End If

                            End If
                            ' Negative results are clamped to 0, so the track never asks for a
                            ' negative ITD.
                            If lITDenv < 0 Then

                                lITDenv = 0

                            End If
                            ' Above gsMaxITD the row is marked FinishedError and THR is cleared.
                            ' Continue Do skips the trial and goes straight to the NextItem test.
                            If lITDenv > Config.gsMaxITD Then

                                .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                .Item(.ItemIndex, "DESCRIPTION") = "ITD out of range: " & TStr(lITDenv)
                                .Item(.ItemIndex, "THR") = ""
                                ' Wait for response - otherwise the program will terminate
                                frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                ' Cancel experiment if subject pressed cancel
                                If gblnCancel Then GoTo lblCancel
                                If iResp = 258 Then GoTo lblCancel

                                Continue Do

                            End If
                            ' The new ITD is appended, and '#' becomes the trial number: with
                            ' three ITDs before (last index 2), it is 4.
                            .Item(.ItemIndex, "ALL ITDs") = .Item(.ItemIndex, "ALL ITDs") & " " & TStr(lITDenv)
                            .Item(.ItemIndex, "#") = TStr(UBound(arr1, 1) + 2)

                        End If

                        ' Determine item order (0 = first stimulus is active, 1 = second stimulus is active)
                        iOrder = Int(2 * Rnd())

                        ' iOrder, drawn just above, is 0 or 1 with equal chance, since Rnd lies in
                        ' [0, 1). It goes to CreateStimSequence as its channel argument and
                        ' decides the expected answer.
                        frmExp.ShowStimScreen(256, 0)

                        WaitHP(StartTime, 0)

                        ' Set status text
                        If iOrder = 0 Then
                            ' The status marker shows which interval is expected: order 0 gives '(
                            ' - / x )'.
                            szErr = " ( - / x )"
                        Else
                            szErr = " ( x / - )"
                        End If
                        ' Update progress indicator
                        frmMain.SetStatus("Channel/ITD: " & VB6.Format(iOrder, "#0") & "/" & VB6.Format(lITDenv, "#0") & szErr)

                        ' Create and buffer stimulus

                        szErr = CreateStimSequence(.ItemIndex, szLeft, szRight, szLeft0, szRight0, iOrder, lITDenv)

                        If Len(szErr) Then

                            ' Restore item status
                            .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError

                            ' Store error in results
                            .Item(.ItemIndex, "DESCRIPTION") = szErr

                            ' Reset Result-Position
                            .Item(.ItemIndex, "THR") = ""
                            ' Wait for response - otherwise the program will terminate
                            frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                            ' Cancel experiment if subject pressed cancel
                            If gblnCancel Then GoTo lblCancel
                            If iResp = 258 Then GoTo lblCancel
                        Else


                            ' Determine timeout
                            calculationArrayTo = ((CSng(Val(.Item(.ItemIndex, "TRAP INTERVAL"))) + (Val(.Item(.ItemIndex, "TRAP INTERVAL")) * (Config.glTrapNumber - 1)) + INISettings.glOffsetL) / 1000)

                            ' Load stimulation file of the first stimulus
                            szErr = LoadStimulationFile(szLeft0, szRight0, 0, 0)

                            ' In type 1 the first interval always plays the reference pair
                            ' szLeft0/szRight0.
                            If Len(szErr) Then

                                ' Restore item status and set error
                                .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                .Item(.ItemIndex, "DESCRIPTION") = szErr

                                ' Reset Result-Position
                                .Item(.ItemIndex, "THR") = ""

                                ' Wait for response - otherwise the program will terminate
                                frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                ' Cancel experiment if subject pressed cancel
                                If gblnCancel Then GoTo lblCancel
                                If iResp = 258 Then GoTo lblCancel
                            Else


                                If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then

                                    ' Send gain commands to left and right amplifier
                                    ' Subtract sSPLOffset and set volume to play
                                    Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPLeft - 1), gfreqParL(0).sSPLOffset + 100)
                                    Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPRight - 1), gfreqParR(0).sSPLOffset + 100)

                                End If

                                ' Set stimulus output status to ISR_status_Preview
                                frmMain.SetOutputStatus(STIM.CHANNEL.chLeft, STIM.ISRSTATUS.isrpreview)
                                frmMain.SetOutputStatus(STIM.CHANNEL.chRight, STIM.ISRSTATUS.isrpreview)

                                ' Page 1 - Show fixation point
                                If WaitHP(StartTime, INISettings.glPreStimBreak) Then
                                    GoTo lblCancel
                                End If

                                ' Display item 0 in the experiment
                                frmExp.ShowStimScreen(0, 0)

                                ' Page 1 - Show fixation point
                                If WaitHP(StartTime, INISettings.glPreStimVisu) Then
                                    GoTo lblCancel
                                End If

                                ' Start stimulation of first page
                                szErr = StartStimulation()

                                ' Catch possible error
                                If Len(szErr) Then

                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                    .Item(.ItemIndex, "DESCRIPTION") = szErr
                                    .Item(.ItemIndex, "THR") = ""
                                    ' Wait for response - otherwise the program will terminate
                                    frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                    ' Cancel experiment if subject pressed cancel
                                    If gblnCancel Then GoTo lblCancel
                                    If iResp = 258 Then GoTo lblCancel
                                Else


                                    ' Wait for timeout (relative to start of stimulation)
                                    szErr = WaitForReady(2 * calculationArrayTo, 0)
                                    If Len(szErr) Then
                                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                        .Item(.ItemIndex, "DESCRIPTION") = szErr
                                        .Item(.ItemIndex, "THR") = ""
                                        ' Wait for response - otherwise the program will terminate
                                        frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                        ' Cancel experiment if subject pressed cancel
                                        If gblnCancel Then GoTo lblCancel
                                        If iResp = 258 Then GoTo lblCancel
                                    Else
                                        If WaitHP(StartTime, 0) Then
                                            GoTo lblCancel
                                        End If

                                        ' As in type 0, the order of the post-stimulus wait
                                        ' against glInterStimBreak only decides whether the screen
                                        ' is hidden before the second load or after the volume
                                        ' commands.
                                        If INISettings.glPostStimVisu < INISettings.glInterStimBreak Then
                                            ' Page (2) - Show fixation point
                                            If WaitHP(StartTime, INISettings.glPostStimVisu) Then
                                                GoTo lblCancel
                                            End If

                                            frmExp.ShowStimScreen(256, 0)


                                        End If

                                        ' Load stimulation file of the second stimulus
                                        szErr = LoadStimulationFile(szLeft, szRight, 0, 0)
                                        ' The second interval always plays the active pair from
                                        ' szLeft/szRight.
                                        If Len(szErr) Then
                                            .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                            .Item(.ItemIndex, "DESCRIPTION") = szErr
                                            .Item(.ItemIndex, "THR") = ""
                                            ' Wait for response - otherwise the program will terminate
                                            frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                            ' Cancel experiment if subject pressed cancel
                                            If gblnCancel Then GoTo lblCancel
                                            If iResp = 258 Then GoTo lblCancel
                                        Else

                                            If (gStimOutput = STIM.GENMODE.genAcoustical) Then

                                                ' Send gain commands to left and right amplifier
                                                ' Subtract sSPLOffset and set volume to play
                                                Send("/DAC/SetVol/" & (TStr(INIOptions.glPlayerHPLeft - 1)), gfreqParL(0).sSPLOffset + 100)
                                                Send("/DAC/SetVol/" & (TStr(INIOptions.glPlayerHPRight - 1)), gfreqParR(0).sSPLOffset + 100)
                                            End If

                                            If INISettings.glPostStimVisu >= INISettings.glInterStimBreak Then

                                                ' Page 1 - Show fixation point
                                                If WaitHP(StartTime, INISettings.glPostStimVisu) Then
                                                    GoTo lblCancel
                                                End If

                                                frmExp.ShowStimScreen(256, 0)


                                            End If

                                            ' Set stimulus output status to ISR_status_Preview
                                            frmMain.SetOutputStatus(STIM.CHANNEL.chLeft, STIM.ISRSTATUS.isrpreview)
                                            frmMain.SetOutputStatus(STIM.CHANNEL.chRight, STIM.ISRSTATUS.isrpreview)

                                            If WaitHP(StartTime, INISettings.glInterStimBreak) Then
                                                GoTo lblCancel
                                            End If

                                            ' Display item 1 in the experiment
                                            frmExp.ShowStimScreen(1, 0)

                                            ' Page 1 - Show fixation point
                                            If WaitHP(StartTime, INISettings.glPreStimVisu) Then
                                                GoTo lblCancel
                                            End If
                                            ' Start stimulation of second page
                                            szErr = StartStimulation()
                                            If Len(szErr) Then
                                                .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                                .Item(.ItemIndex, "DESCRIPTION") = szErr
                                                .Item(.ItemIndex, "THR") = ""
                                                ' Wait for response - otherwise the program will terminate
                                                frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                                ' Cancel experiment if subject pressed cancel
                                                If gblnCancel Then GoTo lblCancel
                                                If iResp = 258 Then GoTo lblCancel
                                            Else

                                                ' Wait for timeout (plus time needed for pre page)
                                                szErr = WaitForReady(2 * calculationArrayTo, 0)
                                                If Len(szErr) Then
                                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                                    .Item(.ItemIndex, "DESCRIPTION") = szErr
                                                    .Item(.ItemIndex, "THR") = ""
                                                    ' Wait for response - otherwise the program will terminate
                                                    frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                                    ' Cancel experiment if subject pressed cancel
                                                    If gblnCancel Then GoTo lblCancel
                                                    If iResp = 258 Then GoTo lblCancel
                                                Else

                                                    WaitHP(StartTime, 0)


                                                    ' Page (2) - Show fixation point
                                                    If WaitHP(StartTime, INISettings.glPostStimVisu) Then
                                                        GoTo lblCancel
                                                    End If

                                                    frmExp.ShowStimScreen(256, 0)

                                                    ' Enable response buttons
                                                    frmExp.EnableResponse(False)


                                                    ' Update progress indicator
                                                    frmMain.SetStatus("Waiting for subject response...")

                                                    ' Get response
                                                    iResp = -1
                                                    ' Accepts answers 0 or 1 (glExpAFC 2 for type 1), or
                                                    ' the cancel code 258.
                                                    Do
                                                        System.Windows.Forms.Application.DoEvents()
                                                        frmExp.GetResponse(iResp)
                                                    Loop Until (iResp >= 0 And iResp < glExpAFC(INISettings.glExpType)) _
                                                                                Or (iResp = 258) Or gblnCancel

                                                    ' Disable response buttons
                                                    frmExp.DisableResponse()

                                                    If gblnCancel Then GoTo lblCancel
                                                    ' Cancel experiment if subject pressed cancel
                                                    If iResp = 258 Then GoTo lblCancel

                                                    ' Set item status to processing
                                                    ItemList.ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing


                                                    ' The answer is correct when it names the other
                                                    ' interval than iOrder. Order 0 expects
                                                    ' response 1, and order 1 expects response 0.
                                                    If ((iOrder = 0) And (iResp = 1)) Or ((iOrder = 1) And (iResp = 0)) Then

                                                        ' Store correctness
                                                        If Len(.Item(.ItemIndex, "CORRECT")) = 0 Then
                                                            .Item(.ItemIndex, "CORRECT") = "1"
                                                        Else
                                                            .Item(.ItemIndex, "CORRECT") = .Item(.ItemIndex, "CORRECT") & " " & "1"
                                                        End If
                                                        ' Visual feedback for correct answer
                                                        frmExp.ShowNextScreen("Richtig!", Color.DarkGreen)
                                                        frmExp.ShowHighlightedItem(iResp, Color.DarkGreen)
                                                        sNrCorrect = 0

                                                        arrCorrect = Nothing

                                                        ' The trailing '1's are counted again, now including
                                                        ' this answer.
                                                        arrCorrect = Split((.Item(.ItemIndex, "CORRECT")), " ")
                                                        ' Count the consecutive correct answers at the end
                                                        For iResp = (-1 * UBound(arrCorrect, 1)) To LBound(arrCorrect, 1)
                                                            If (arrCorrect(-1 * iResp) = 1) Then
                                                                sNrCorrect = sNrCorrect + 1
                                                            Else
                                                                Exit For
                                                            End If
                                                        Next

                                                        ' A remainder of 0 means this answer completed a run
                                                        ' that lowers the ITD in the next trial.
                                                        schieber = sNrCorrect Mod Config.glNrdownMethod

                                                        If schieber = 0 Then


                                                            ' A turnaround is recorded when the answer
                                                            ' glNrdownMethod positions back is '0', which means
                                                            ' the run began right after an error. With method 2,
                                                            ' '1 0 1 1' (last index 3) checks index 1 = '0', so
                                                            ' the current ITD is appended to 'ITD FOR CALC'. '0
                                                            ' 1 1 1 1' checks index 2 = '1', so nothing is
                                                            ' added.
                                                            If (UBound(arrCorrect, 1) >= Config.glNrdownMethod) AndAlso arrCorrect(UBound(arrCorrect, 1) - Config.glNrdownMethod) = 0 Then
                                                                blnTurnaround = True

                                                                Console.WriteLine("TURNAROUND")

                                                                If Len(.Item(.ItemIndex, "ITD FOR CALC")) = 0 Then
                                                                    .Item(.ItemIndex, "ITD FOR CALC") = TStr(lITDenv)
                                                                Else
                                                                    .Item(.ItemIndex, "ITD FOR CALC") = .Item(.ItemIndex, "ITD FOR CALC") & " " & TStr(lITDenv)
                                                                End If

                                                                ' evaluate turnarounds
                                                                arrITDcalc = Split(.Item(.ItemIndex, "ITD FOR CALC"), " ")

                                                                ' In the status text, a remainder of 0 is shown as
                                                                ' 3.
                                                                If schieber = 0 Then
                                                                    schieber = 3

                                                                End If
                                                                frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(schieber) & "/" & TStr(Config.glNrdownMethod) & "; Number of Turnarounds: " & TStr(UBound(arrITDcalc, 1) + 1) & "/" & TStr(Config.gsMaxNrta))
                                                            Else

                                                                If schieber = 0 Then
                                                                    schieber = 3

                                                                End If
                                                                frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(schieber) & "/" & TStr(Config.glNrdownMethod))

                                                            End If

                                                        Else
                                                            If schieber = 0 Then
                                                                schieber = 3

                                                            End If

                                                            frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(schieber) & "/" & TStr(Config.glNrdownMethod))

                                                        End If

                                                    Else

                                                        ' Store correctness
                                                        If Len(.Item(.ItemIndex, "CORRECT")) = 0 Then
                                                            .Item(.ItemIndex, "CORRECT") = "0"
                                                        Else
                                                            .Item(.ItemIndex, "CORRECT") = .Item(.ItemIndex, "CORRECT") & " " & "0"
                                                        End If
                                                        frmExp.ShowNextScreen("Nicht Richtig!", Color.Red)
                                                        frmExp.ShowHighlightedItem(iOrder, Color.Blue)


                                                        arrCorrect = Nothing
                                                        arrCorrect = Split((.Item(.ItemIndex, "CORRECT")), " ")

                                                        ' After a wrong answer, a turnaround is recorded
                                                        ' when at least glNrdownMethod '1's come right
                                                        ' before it; the loop starts at index UBound − 1 and
                                                        ' walks back. With method 2, '0 1 1 0' finds two
                                                        ' '1's and records one. '0 0 1 0' meets a '0' at
                                                        ' index 1 first. With fewer than method + 1 answers
                                                        ' there is no check.
                                                        If (UBound(arrCorrect, 1) >= Config.glNrdownMethod) Then

                                                            schieb2 = 0
                                                            For calculationArrayTo = (-1 * UBound(arrCorrect, 1) + 1) To LBound(arrCorrect, 1)
                                                                If (arrCorrect(-calculationArrayTo) = 1) Then
                                                                    schieb2 = schieb2 + 1

                                                                    If (schieb2 >= Config.glNrdownMethod) Then


                                                                        blnTurnaround = True

                                                                        If Len(.Item(.ItemIndex, "ITD FOR CALC")) = 0 Then
                                                                            .Item(.ItemIndex, "ITD FOR CALC") = TStr(lITDenv)
                                                                        Else
                                                                            .Item(.ItemIndex, "ITD FOR CALC") = .Item(.ItemIndex, "ITD FOR CALC") & " " & TStr(lITDenv)
                                                                        End If

                                                                        ' evaluate turnarounds
                                                                        arrITDcalc = Split((.Item(.ItemIndex, "ITD FOR CALC")), " ")

                                                                        frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong! Number of Turnarounds: " & TStr(UBound(arrITDcalc, 1) + 1) & "/" & TStr(Config.gsMaxNrta))
                                                                        Exit For

                                                                    End If
                                                                Else
                                                                    frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong!")
                                                                    Exit For

                                                                End If

                                                            Next
                                                        Else
                                                            frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong!")

                                                        End If

                                                    End If


                                                    If blnTurnaround Then


                                                        ' The track ends when the turnaround count reaches
                                                        ' gsMaxNrta. THR is the mean and STD the population
                                                        ' standard deviation of the last gsNrtaCalc
                                                        ' turnaround ITDs. Example: '300 250 280 240 270
                                                        ' 250', max 6, calc 4. The last four (280, 240, 270,
                                                        ' 250) give mean 260 and squared deviations 1000,
                                                        ' which /4 = 250, so STD is 15.81.
                                                        If UBound(arrITDcalc, 1) + 1 >= Config.gsMaxNrta Then


                                                            Dim thr1 As Double ' Mean of the threshold
                                                            Dim std1 As Double
                                                            thr1 = 0
                                                            std1 = 0
                                                            For calculationArrayTo = UBound(arrITDcalc, 1) - Config.gsNrtaCalc + 1 To UBound(arrITDcalc, 1)


                                                                thr1 = thr1 + Val(arrITDcalc(calculationArrayTo))

                                                            Next
                                                            thr1 = thr1 / Config.gsNrtaCalc

                                                            For calculationArrayTo = UBound(arrITDcalc, 1) - Config.gsNrtaCalc + 1 To UBound(arrITDcalc, 1)
                                                                std1 = std1 + (Val(arrITDcalc(calculationArrayTo)) - thr1) ^ 2


                                                            Next


                                                            std1 = Math.Sqrt((std1 / Config.gsNrtaCalc))

                                                            .Item(.ItemIndex, "THR") = TStr(Math.Round(thr1, 2))
                                                            .Item(.ItemIndex, "STD") = TStr(Math.Round(std1, 2))
                                                            ' A spread above twice the final step size gets a
                                                            ' note. With gsStepSizeEnd 5 that means an STD over
                                                            ' 10, as in the example above.
                                                            If (std1 > (2 * Config.gsStepSizeEnd)) Then
                                                                .Item(.ItemIndex, "Description") = "Std very high"
                                                            End If
                                                            .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedOK

                                                        End If

                                                    End If


                                                    ' After each answered trial the session waits again
                                                    ' for 256, 257 or 258 before the next one.
                                                    frmMain.SetStatus("Waiting for subject...")

                                                    ' Disable response buttons
                                                    frmExp.EnableResponse(False)

                                                    ' Wait for response
                                                    iResp = -1
                                                    Do
                                                        System.Windows.Forms.Application.DoEvents()
                                                        frmExp.GetResponse(iResp)
                                                    Loop Until (iResp = 256) Or (iResp = 258) Or (iResp = 257) Or gblnCancel

                                                    ' Disable response buttons
                                                    frmExp.DisableResponse()

                                                    If gblnCancel Then GoTo lblCancel
                                                    ' Cancel experiment if subject pressed cancel
                                                    If iResp = 258 Then GoTo lblCancel
                                                End If

                                            End If
                                        End If

                                    End If

                                End If

                            End If

                        End If
                        ' Check if it's time to stop the experiment

                    Loop Until .NextItem(Config.gsNumberInterleaved, -1)

                End With


            ' Type 2 changes AMP L and AMP R of each row by key choice and plays the row on
            ' request from the reference pair plus the silence files, so each play uses the values
            ' edited so far. It starts at row lRow and moves on with NextItem(-1). The first wait
            ' accepts only 256 or 258.
            Case 2 'Fixed Trap interval

                ' Show status text
                frmMain.SetStatus("Waiting for subject...")

                ' Disable response buttons
                frmExp.EnableResponse(False)

                ' Wait for response
                iResp = -1
                Do
                    System.Windows.Forms.Application.DoEvents()
                    frmExp.GetResponse(iResp)
                Loop Until (iResp = 256) Or (iResp = 258) Or gblnCancel

                ' Disable response buttons
                frmExp.DisableResponse()

                If gblnCancel Then GoTo lblCancel
                ' Cancel experiment if subject pressed cancel
                If iResp = 258 Then GoTo lblCancel

                With ItemList

                    ' Starts at the row the caller passed, and NextItem(-1) chooses the rows after
                    ' it.
                    .ItemIndex = lRow

                    Do

                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing

                        ' Inner loop per row: each answer is applied, and the loop repeats. Answer
                        ' 5 and playback failures leave it through Exit Do.
                        Do

                            frmExp.ShowStimScreen(256, 0)

                            ' Update progress indicator
                            frmMain.SetStatus("Waiting for subject response...")


                            ' Enable response buttons
                            frmExp.EnableResponse(True)

                            ' Get response
                            iResp = -1
                            Do
                                System.Windows.Forms.Application.DoEvents()
                                frmExp.GetResponse(iResp)
                            Loop Until (iResp >= 0 And iResp < glExpAFC(INISettings.glExpType)) _
                                                        Or (iResp = 258) Or gblnCancel

                            ' Disable response buttons
                            frmExp.DisableResponse()

                            If gblnCancel Then GoTo lblCancel

                            ' Cancel experiment if subject pressed cancel
                            If iResp = 258 Then GoTo lblCancel

                            ' Adjust the amplitudes according to the response
                            If ((Val(.Item(.ItemIndex, "CHANNEL")) = 0) Or (Val(.Item(.ItemIndex, "CHANNEL")) = 2)) Then
                                ' Answers 0 and 1 move one side by 1. CHANNEL 0 or 2 changes AMP L
                                ' (0 gives +1, 1 gives −1), and CHANNEL 1 changes AMP R (0 gives
                                ' −1, 1 gives +1). With AMP L '-41' on CHANNEL 0, answer 0 gives
                                ' -40.
                                If iResp = 0 Then

                                    currentAmpL = Val(.Item(.ItemIndex, "AMP L"))
                                    .Item(.ItemIndex, "AMP L") = (currentAmpL + 1)


                                ElseIf iResp = 1 Then

                                    currentAmpL = Val(.Item(.ItemIndex, "AMP L"))
                                    .Item(.ItemIndex, "AMP L") = (currentAmpL - 1)


                                End If
                            ElseIf (Val(.Item(.ItemIndex, "CHANNEL")) = 1) Then
                                If iResp = 0 Then

                                    currentAmpR = Val(.Item(.ItemIndex, "AMP R"))
                                    .Item(.ItemIndex, "AMP R") = (currentAmpR - 1)


                                ElseIf iResp = 1 Then

                                    currentAmpR = Val(.Item(.ItemIndex, "AMP R"))
                                    .Item(.ItemIndex, "AMP R") = (currentAmpR + 1)


                                End If
                            End If
                            ' Answers 2 and 3 move both sides by ±1, and 6 and 7 by ±8. AMP L -41
                            ' and AMP R -39 with answer 7 become -49 and -47.
                            If iResp = 2 Then


                                currentAmpL = Val(.Item(.ItemIndex, "AMP L"))
                                .Item(.ItemIndex, "AMP L") = (currentAmpL + 1)
                                currentAmpR = Val(.Item(.ItemIndex, "AMP R"))
                                .Item(.ItemIndex, "AMP R") = (currentAmpR + 1)


                            ElseIf iResp = 3 Then


                                currentAmpL = Val(.Item(.ItemIndex, "AMP L"))
                                .Item(.ItemIndex, "AMP L") = (currentAmpL - 1)
                                currentAmpR = Val(.Item(.ItemIndex, "AMP R"))
                                .Item(.ItemIndex, "AMP R") = (currentAmpR - 1)


                            ElseIf iResp = 6 Then


                                currentAmpL = Val(.Item(.ItemIndex, "AMP L"))
                                .Item(.ItemIndex, "AMP L") = (currentAmpL + 8)

                                currentAmpR = Val(.Item(.ItemIndex, "AMP R"))
                                .Item(.ItemIndex, "AMP R") = (currentAmpR + 8)

                            ElseIf iResp = 7 Then


                                currentAmpL = Val(.Item(.ItemIndex, "AMP L"))
                                .Item(.ItemIndex, "AMP L") = (currentAmpL - 8)
                                currentAmpR = Val(.Item(.ItemIndex, "AMP R"))
                                .Item(.ItemIndex, "AMP R") = (currentAmpR - 8)

                            ElseIf iResp = 5 Then

                                ' Answer 5 ends this row and leaves the choice of the next row to
                                ' NextItem.
                                Exit Do


                            ElseIf iResp = 4 Then

                                ' Answer 4 plays the current row once with its present amplitudes.
                                frmExp.ShowStimScreen(256, 0)

                                ' Preview Stimuli
                                WaitHP(StartTime, 0)


                                ' Determine trap interval

                                totalinttime = Val(.Item(.ItemIndex, "TRAP INTERVAL")) - ((Val(.Item(.ItemIndex, "OFF TIME")) * 1000))

                                ' iResp is overwritten with 2 here, so the load below takes its
                                ' final Else branch and plays both reference sides.
                                iResp = 2

                                ppvalue = Val(.Item(.ItemIndex, "PULSE PERIOD"))

                                offtValue = Val(.Item(.ItemIndex, "OFF TIME"))

                                ' The same silence length as in OnStimulateSelected: 345.66,
                                ' stored as 346 with the defaults.
                                otime = Val(.Item(.ItemIndex, "TRAP INTERVAL")) / 1000 * Config.glTrapNumber - offtValue + (INISettings.glOffsetL / 1000)

                                ' The silence files are rebuilt only while gblnSilenceCreated is
                                ' False, and the second one only after the first succeeded.
                                If Not gblnSilenceCreated Then
                                    szErr = CreateSilence(0, ppvalue, otime, "silence_00")
                                    If Len(szErr) = 0 Then szErr = CreateSilence(1, ppvalue, otime, "silence_01")
                                End If

                                If Len(szErr) Then
                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError

                                    ' Store error in results
                                    .Item(.ItemIndex, "DESCRIPTION") = szErr


                                    ' Wait for response - otherwise the program will terminate
                                    frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                    ' Cancel experiment if subject pressed cancel
                                    If gblnCancel Then GoTo lblCancel
                                    If iResp = 258 Then GoTo lblCancel
                                    Exit Do

                                End If


                                ' Create, buffer to the SD-Card and load a complete stimulus sequence
                                szErr = CreateStimSequence(.ItemIndex, szLeft, szRight, szLeft0, szRight0, 1, 0)
                                ' The sequence is built with channel 1 and ITD 0, and only the
                                ' reference outputs szLeft0/szRight0 are played afterwards.
                                If Len(szErr) Then

                                    ' Restore item status
                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError

                                    ' Store error in results
                                    .Item(.ItemIndex, "DESCRIPTION") = szErr


                                    ' Wait for response - otherwise the program will terminate
                                    frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                    ' Cancel experiment if subject pressed cancel
                                    If gblnCancel Then GoTo lblCancel
                                    If iResp = 258 Then GoTo lblCancel
                                    Exit Do

                                End If


                                ' Determine timeout

                                lto = (totalinttime / 1000.0F + Val(.Item(.ItemIndex, "TRAP INTERVAL")) * (Val(.Item(.ItemIndex, "TRAP NR")) - 1) + INISettings.glOffsetL) / 1000

                                ' lto above uses the type-0 formula, giving 330 with the defaults,
                                ' so WaitForReady below allows 660.
                                If iResp = 0 Then


                                    ' Load stimulation file (directly from HDisk to FiFo)
                                    szErr = LoadStimulationFile(szLeft0, "silence_01", 0, 0)


                                ElseIf iResp = 1 Then


                                    ' Load stimulation file (directly from HDisk to FiFo)
                                    szErr = LoadStimulationFile("silence_00", szRight0, 0, 0)
                                Else
                                    ' Load stimulation file (directly from HDisk to FiFo)
                                    szErr = LoadStimulationFile(szLeft0, szRight0, 0, 0)
                                End If

                                ' Catch possible error
                                If Len(szErr) Then

                                    ' Restore item status and set error
                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError

                                    ' Result error
                                    .Item(.ItemIndex, "DESCRIPTION") = szErr

                                    ' Wait for response - otherwise the program will terminate
                                    frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                    ' Cancel experiment if subject pressed cancel
                                    If gblnCancel Then GoTo lblCancel
                                    If iResp = 258 Then GoTo lblCancel
                                    Exit Do

                                End If


                                ' The volume is sent before each play, with entry 0 of both
                                ' gfreqPar arrays plus 100.
                                If gStimOutput = STIM.GENMODE.genAcoustical Then

                                    ' Send gain commands to left and right amplifier
                                    ' Subtract sSPLOffset and set volume to play
                                    Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPLeft - 1), gfreqParL(0).sSPLOffset + 100)
                                    Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPRight - 1), gfreqParR(0).sSPLOffset + 100)

                                End If

                                ' Page 1 - Show fixation point
                                frmMain.SetOutputStatus(STIM.CHANNEL.chLeft, STIM.ISRSTATUS.isrpreview)
                                frmMain.SetOutputStatus(STIM.CHANNEL.chRight, STIM.ISRSTATUS.isrpreview)
                                If WaitHP(StartTime, INISettings.glPreStimBreak) Then
                                    GoTo lblCancel
                                End If

                                ' Display item 0 in the experiment
                                frmExp.ShowStimScreen(0, 0)

                                ' Page 1 - Show fixation point
                                If WaitHP(StartTime, INISettings.glPreStimVisu) Then
                                    GoTo lblCancel
                                End If
                                ' Start stimulation of first page
                                frmMain.SetStatus("Starting stimulation 1")
                                szErr = StartStimulation()

                                ' Catch possible error
                                If Len(szErr) Then
                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                    .Item(.ItemIndex, "DESCRIPTION") = szErr
                                    ' Wait for response - otherwise the program will terminate
                                    frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                    ' Cancel experiment if subject pressed cancel
                                    If gblnCancel Then GoTo lblCancel
                                    If iResp = 258 Then GoTo lblCancel
                                    Exit Do

                                End If


                                szErr = WaitForReady(2 * lto, 0)
                                If Len(szErr) Then
                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                    .Item(.ItemIndex, "DESCRIPTION") = szErr
                                    ' Wait for response - otherwise the program will terminate
                                    frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

                                    ' Cancel experiment if subject pressed cancel
                                    If gblnCancel Then GoTo lblCancel
                                    If iResp = 258 Then GoTo lblCancel
                                    Exit Do


                                End If


                                ' Once playback has finished, the loop goes back to showing the
                                ' hidden screen and waiting for the next answer.
                                If WaitHP(StartTime, 0) Then
                                    GoTo lblCancel
                                End If


                            End If
                        Loop Until iResp = 257


                        ' Check if it's time to stop the experiment

                    Loop Until .NextItem(-1)

                    ' Hide stimulus
                    frmExp.ShowStimScreen(256, 0)

                End With

        End Select

        ' Reached only when the loop of the chosen type ends normally, and both progress displays
        ' are set to 100.
        frmMain.SetStatus("Experiment finished.")
        frmMain.SetProgressbar(100)
        With frmExp
            .SetProgress(100, "")
        End With

        OnStartExperiment = ""
        Exit Function

' Every cancel path lands here and returns the text; row statuses stay as they were at that
' moment.
lblCancel:
        ' Return a message to show that experiment was canceled
        OnStartExperiment = "Experiment Canceled"

    End Function

    ''' <summary>
    ''' Empty handler, so calling it has no effect.
    ''' </summary>
    Public Sub OnSnapshot()

    End Sub

    ''' <summary>
    ''' Sets both connect flags to True and does nothing else.
    ''' </summary>
    Public Sub OnConnect()

        gblnConnectLeft = True
        gblnConnectRight = True

    End Sub

    ''' <summary>
    ''' Clearing the flag makes the next type-2 playback build the silence files again.
    ''' </summary>
    Public Sub OnDisconnect()

        gblnSilenceCreated = False

    End Sub

    ''' <summary>
    ''' Takes a command and its arguments but has no body.
    ''' </summary>
    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)

    End Sub

End Module
