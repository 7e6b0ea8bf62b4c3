''' <summary>
''' Checks how the item list is built from the settings: row counts and order for each of the three
''' types, repetition, amplitudes taken from a file, and error messages that leave the previous list
''' unchanged. Each test starts the program with StartProgram, changes variables or constants
''' through SetVariable or SetConstant, and builds the list with CreateItemList while WithMsgBoxes
''' closes and collects the messages. The last two tests drive a bare clsItemList and show how
''' NextItem moves through the statuses, with and without interleaving.
''' </summary>
Public Class ItemListTests

    <Fact>
    Public Sub Type0CrossesTheVariablesWithTwoChannelsPerCombination()
        StartProgram(0)
        Dim szMsgs = WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
        Assert.Equal(20, FWintern.ItemList.ItemCount)
        ' Exactly one message box is expected, a warning about the amplitudes, and the list is
        ' built anyway.
        Assert.Contains("Amplitudes not specified", szMsgs.Single())
        ' The first four rows share ITD Env 100 and run Order 0, 0, 1, 1 against Channel 0, 1, 0,
        ' 1, so Channel changes fastest.
        Assert.Equal({"100", "100", "100", "100", "200"}, Column("ITD Env").Take(5).ToArray())
        Assert.Equal({"0", "0", "1", "1"}, Column("Order").Take(4).ToArray())
        Assert.Equal({"0", "1", "0", "1"}, Column("Channel").Take(4).ToArray())
        Assert.All(Column("Amp L"), Sub(sz) Assert.Equal("-41", sz))
        ' INDEX counts from 1: row 19 is the 20th.
        Assert.Equal("20", FWintern.ItemList.Item(19, "INDEX"))
    End Sub

    <Fact>
    Public Sub Type1MakesOneRowPerSlopePulsePeriodAmplitudeAndOffTime()
        StartProgram(1)
        SetVariable(0, "100;200")
        SetVariable(6, "12;24")
        ' Two pulse periods by two slopes give four rows, pulse period changing fastest; type 1
        ' leaves ITD Env empty.
        WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
        Assert.Equal({"100", "200", "100", "200"}, Column("Pulse Period"))
        Assert.Equal({"12", "12", "24", "24"}, Column("Slope"))
        Assert.All(Column("ITD Env"), Sub(sz) Assert.Equal("", sz))
    End Sub

    <Fact>
    Public Sub Type2MakesOneRowPerChannel()
        StartProgram(2)
        WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
        Assert.Equal({"0", "1", "2"}, Column("Channel"))
    End Sub

    <Fact>
    Public Sub RowsAreRepeatedGlRepetitionTimes()
        StartProgram(0)
        INISettings.glRepetition = 2
        WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
        ' With two repetitions the 20 rows appear twice in the same order: row 20 has INDEX 21 and
        ' the values of row 0, row 23 those of row 3.
        Assert.Equal(40, FWintern.ItemList.ItemCount)
        Assert.Equal("21", FWintern.ItemList.Item(20, "INDEX"))
        Assert.Equal(FWintern.ItemList.Item(0, "ITD Env"), FWintern.ItemList.Item(20, "ITD Env"))
        Assert.Equal(FWintern.ItemList.Item(3, "Channel"), FWintern.ItemList.Item(23, "Channel"))
    End Sub

    <Fact>
    Public Sub AmplitudeFileGivesTheMatchingRowsAmplitudes()
        Dim szFile As String = IO.Path.GetFullPath("amps.csv")
        ' A semicolon-separated file with a header and one row whose pulse period is 115.
        IO.File.WriteAllLines(szFile, {"INDEX;Pulse Period;Slope;Off Time;Amp L;Amp R;Trap Nr;Trap Interval", "1;115;12;21;-30;-35;10;36666"})
        StartProgram(0)
        SetVariable(0, "115;200")
        SetVariable(4, "100")
        SetVariable(5, "0")
        SetConstant(2, szFile)
        Dim szMsgs = WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
        ' Rows with pulse period 115 take -30 and -35 from the file; rows with 200 have no match,
        ' keep -41 on both sides, and one message is shown.
        Assert.Equal({"115", "115", "200", "200"}, Column("Pulse Period"))
        Assert.Equal({"-30", "-30", "-41", "-41"}, Column("Amp L"))
        Assert.Equal({"-35", "-35", "-41", "-41"}, Column("Amp R"))
        Assert.StartsWith("2 3 for these columns", szMsgs.Single())
    End Sub

    ''' <summary>
    ''' Each case changes one input; lVariable -1 instead writes a file with only three of the
    ''' expected columns and sets it as constant 2.
    ''' </summary>
    <Theory>
    <InlineData(0, "", "No Pulse Period specified")>
    <InlineData(1, "5", "Amplitude Left (=5) must not exceed MCL (=0).")>
    <InlineData(1, "-41;-42", "Amplitude Right needs at least as many values as Amplitude Left.")>
    <InlineData(4, "600", "ITDenv (=600) must not exceed Offset Left / 2 (=500).")>
    <InlineData(-1, "INDEX;Pulse Period;Slope", "At least one expected column")>
    Public Sub RejectedInputLeavesTheListAsItWas(ByVal lVariable As Integer, ByVal szValue As String, ByVal szMessage As String)
        StartProgram(0)
        ' A valid default list is built first, so the later checks can show that the failing build
        ' left these 20 rows untouched.
        WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
        If lVariable < 0 Then
            ' Written to the working directory; GetFullPath resolves the same relative name
            ' against it.
            IO.File.WriteAllLines("short.csv", {szValue, "1;115;12"})
            SetConstant(2, IO.Path.GetFullPath("short.csv"))
        Else
            SetVariable(lVariable, szValue)
        End If
        Dim szMsgs = WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
        Assert.Contains(szMessage, szMsgs.Last())
        Assert.Equal(20, FWintern.ItemList.ItemCount)
        Assert.Equal("100", FWintern.ItemList.Item(0, "ITD Env"))
    End Sub

    <Fact>
    Public Sub Type1ChecksTheAmplitudeCountsAndWithAFileTheElectrodes()
        IO.File.WriteAllLines("amps.csv", {"INDEX;Pulse Period;Slope;Off Time;Amp L;Amp R;Trap Nr;Trap Interval", "1;115;12;21;-30;-35;10;36666"})
        StartProgram(1)
        SetVariable(1, "-41;-42")
        ' With variable 1 set to two values the build is rejected with the Amplitude Right
        ' message.
        Assert.Contains("Amplitude Right needs at least as many values", WithMsgBoxes(Sub() Forms.frmMain.CreateItemList()).Last())
        SetVariable(1, "-41")
        SetConstant(2, IO.Path.GetFullPath("amps.csv"))
        ' With an amplitude file, electrode 0 on the left side is rejected; the Finally puts back
        ' 1 even when the assertion fails.
        INISettings.glElectrodeL = 0
        Try
            Assert.Contains("No Electrodes specified", WithMsgBoxes(Sub() Forms.frmMain.CreateItemList()).Last())
        Finally
            INISettings.glElectrodeL = 1
        End Try
    End Sub

    <Fact>
    Public Sub NextItemFinishesAProcessingItemAndMovesToTheNextUnfinished()
        Dim list As New clsItemList
        list.AddCol("Index", clsItemList.ItemListFlags.ifIndex)
        ' Three rows in a list whose one column has the flag ifIndex: row 0 processing, row 1
        ' finished with an error, row 2 not set.
        list.ItemCount = 3
        list.ItemStatus(1, "") = clsItemList.Status.FinishedError
        list.ItemStatus(0, "") = clsItemList.Status.Processing
        ' NextItem marks the processing row 0 FinishedOK, passes over the finished row 1, lands on
        ' row 2 and returns False because a row is left; once row 2 is processing, the next call
        ' returns True.
        Assert.False(list.NextItem(-1))
        Assert.Equal(clsItemList.Status.FinishedOK, list.ItemStatus(0, ""))
        Assert.Equal(2, list.ItemIndex)
        list.ItemStatus(2, "") = clsItemList.Status.Processing
        Assert.True(list.NextItem(-1))
    End Sub

    <Fact>
    Public Sub InterleavedNextItemLeavesStatusesAndEndsWhenAllAreFinished()
        Dim list As New clsItemList
        list.AddCol("Index", clsItemList.ItemListFlags.ifIndex)
        ' Row 0 processing, row 1 finished, rows 2 and 3 not set.
        list.ItemCount = 4
        list.ItemStatus(0, "") = clsItemList.Status.Processing
        list.ItemStatus(1, "") = clsItemList.Status.FinishedOK
        For i As Integer = 1 To 20
            ' With 2 interleaved, twenty calls keep choosing between rows 0 and 2, never row 3,
            ' and row 0 stays processing.
            Assert.False(list.NextItem(2, -1))
            Assert.Contains(list.ItemIndex, {0, 2})
        Next
        Assert.Equal(clsItemList.Status.Processing, list.ItemStatus(0, ""))
        For i As Integer = 0 To 3
            list.ItemStatus(i, "") = clsItemList.Status.FinishedOK
        Next
        ' Only when all four rows are FinishedOK does it return True.
        Assert.True(list.NextItem(2, -1))
    End Sub

End Class
