''' <summary>
''' Checks the result views of each experiment type: StartWithList builds a list, the test writes
''' answers, thresholds or amplitudes into chosen rows, and Execute runs a view and picks up the
''' table of the result window it opens. Rows whose grouping cells ZeroCells sets to 0 form a group
''' of their own, which shows up as an extra last row of the table. Views that answer with a message
''' box are checked through the returned texts.
''' </summary>
Public Class ResultTests

    ''' <summary>
    ''' Runs result view lIndex; returns the message texts and the shown table (Nothing without).
    ''' </summary>
    Private Function Execute(ByVal lIndex As Integer, ByRef table As clsItemList) As List(Of String)
        ' Every open result window is closed after its list is taken, so a later Execute sees only
        ' its own; if none opened, table stays Nothing.
        Dim szMsgs = WithMsgBoxes(Sub() ExpSuite.Result.Execute(lIndex))
        table = Nothing
        For Each frm In Application.OpenForms.OfType(Of frmResult).ToArray()
            table = frm.ResultList
            frm.Close()
        Next
        Return szMsgs
    End Function

    Private Function Row(ByVal table As clsItemList, ByVal lRow As Integer) As String()
        ' All columns of one row as strings, for whole-row comparisons.
        Return Enumerable.Range(0, table.ColCount).Select(Function(lCol) CStr(table.Item(lRow, lCol))).ToArray()
    End Function

    ''' <summary>
    ''' Sets the grouping cells of row lRow to 0, a group that comes after the others.
    ''' </summary>
    Private Sub ZeroCells(ByVal lRow As Integer, ByVal ParamArray szCols() As String)
        For Each szCol As String In szCols
            FWintern.ItemList.Item(lRow, szCol) = "0"
        Next
    End Sub

    Private Sub StartWithList(ByVal lType As Integer, ByVal lRepetition As Integer)
        StartProgram(lType)
        INISettings.glRepetition = lRepetition
        WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
    End Sub

    <Fact>
    Public Sub AverageResultsGivePercentCorrectPerCondition()
        Dim table As clsItemList = Nothing
        StartWithList(0, 1)
        ' items 0..3 share ITD Env 100, items 4..7 ITD Env 200; the rest have no answer
        For i As Integer = 0 To 7
            ' Item 3 is the only wrong answer: 3 of 4 correct gives 75.0 for ITD Env 100, and 4 of
            ' 4 gives 100.0 for ITD Env 200.
            FWintern.ItemList.Item(i, "CORRECT") = IIf(i = 3, "0", "1")
        Next
        Execute(0, table)
        Assert.Equal(2, table.ItemCount)
        Assert.Equal({"1", "12", "21", "-41", "115", "0", "100", "4", "3", "75.0"}, Row(table, 0))
        Assert.Equal("100.0", table.Item(1, 9))
        ' Answering item 8 and zeroing its grouping cells adds a third group, with a count of 1 in
        ' column 7.
        FWintern.ItemList.Item(8, "CORRECT") = "1"
        ZeroCells(8, "TRAP INTERVAL", "SLOPE", "OFF TIME", "AMP L", "ITD FS", "ITD ENV", "PULSE PERIOD")
        Execute(0, table)
        Assert.Equal(3, table.ItemCount)
        Assert.Equal("1", table.Item(2, 7))
    End Sub

    <Fact>
    Public Sub ResponseDistributionCountsLeftAndRight()
        Dim table As clsItemList = Nothing
        StartWithList(0, 1)
        ' With no RESPONSE anywhere the view shows only this message.
        Assert.Equal({"Couldn't find any valid response."}, Execute(1, table))
        FWintern.ItemList.Item(0, "RESPONSE") = "0"
        FWintern.ItemList.Item(1, "RESPONSE") = "1"
        FWintern.ItemList.Item(2, "RESPONSE") = "1"
        Dim szMsg As String = Execute(1, table).Single()
        ' One left answer of three is 33.3 %, two right answers 66.7 %.
        Assert.Contains("Left:" & vbTab & "1 items   33.3%", szMsg)
        Assert.Contains("Right:" & vbTab & "2 items   66.7%", szMsg)
        Assert.EndsWith("Total: " & vbTab & "3 items", szMsg)
    End Sub

    <Fact>
    Public Sub AdaptiveProcedureIsSentToTheEnginePerSelectedItem()
        Dim table As clsItemList = Nothing
        Dim writer As New IO.StringWriter
        Dim previous As IO.TextWriter = Console.Out
        StartWithList(1, 2)
        With FWintern.ItemList
            .Item(1, "All ITDs") = "400 400 320"
            .Item(1, "ITD FOR CALC") = "320"
            .Item(1, "CORRECT") = "1 1 0"
            .SelectedItemFirst = 1
            .SelectedItemLast = 1
        End With
        ' The engine call is written to the console; it is captured and the old writer restored
        ' even if Execute throws.
        Console.SetOut(writer)
        Try
            Execute(0, table)
        Finally
            Console.SetOut(previous)
        End Try
        ' Only the selected item 1 is sent, its ITDs, ITD FOR CALC and CORRECT filling the first
        ' three brackets.
        Assert.Equal(">> PlotAdaptiveProcedure([400 400 320],[320],[1 1 0],[],[],[12],[21],[-41]);", writer.ToString().Trim())
    End Sub

    <Fact>
    Public Sub AdaptiveResultsAverageTheValidThresholds()
        Dim table As clsItemList = Nothing
        StartWithList(1, 3)
        FWintern.ItemList.Item(0, "THR") = "340"
        FWintern.ItemList.Item(1, "THR") = "350"
        FWintern.ItemList.Item(2, "THR") = "360"
        ' The description leaves item 2's threshold out: mean and population std of 340 and 350
        ' are 345 and 5, with 2 valid of 3.
        FWintern.ItemList.Item(2, "DESCRIPTION") = "Std very high"
        Execute(1, table)
        Assert.Equal({"Index", "Mean", "Std", "# Valid", "# Total"}, Enumerable.Range(0, table.ColCount).Select(Function(lCol) table.ColName(lCol)).ToArray())
        Assert.Equal({"1", "345", "5", "2", "3"}, Row(table, 0))
        FWintern.ItemList.Item(2, "DESCRIPTION") = ""
        ' Without the description and with zeroed grouping cells item 2 becomes its own group:
        ' mean 360, std 0, 1 valid of 1.
        ZeroCells(2, "PULSE PERIOD", "SLOPE", "OFF TIME", "AMP L", "AMP R", "TRAP NR", "TRAP INTERVAL")
        Execute(1, table)
        Assert.Equal(2, table.ItemCount)
        Assert.Equal({"360", "0", "1", "1"}, Row(table, 1).Skip(table.ColCount - 4).ToArray())
    End Sub

    <Fact>
    Public Sub MeanAmplitudesPerCondition()
        Dim table As clsItemList = Nothing
        ' Type 2 with two repetitions gives six items in three channel groups; items 0 and 3 are
        ' the two repetitions of channel 0, so their AMP L values -47 and -45 average to -46.
        StartWithList(2, 2)
        FWintern.ItemList.Item(0, "AMP L") = -47
        FWintern.ItemList.Item(3, "AMP L") = -45
        Execute(0, table)
        Assert.Equal(3, table.ItemCount)
        Assert.Equal({"1", "115", "12", "21", "-46", "-41", "0", "10", "36666", "1", "0"}, Row(table, 0))
        ' Item 5 with zeroed cells forms a fourth group, its AMP L still the default -41.
        ZeroCells(5, "TRAP INTERVAL", "SLOPE", "OFF TIME", "PULSE PERIOD", "CHANNEL", "TRAP NR")
        Execute(0, table)
        Assert.Equal(4, table.ItemCount)
        Assert.Equal("-41", table.Item(3, 4))
    End Sub

End Class
