''' <summary>
''' Experiment runs of the three types, driven by keys sent to the experiment window from a timer.
''' </summary>
Public Class ExperimentTests

    ''' <summary>
    ''' Compared with the latest status text, so it has to match the main window's text exactly for
    ''' the answer keys to be sent.
    ''' </summary>
    Private Const WAITRESPONSE As String = "Waiting for subject response..."

    ''' <summary>
    ''' Gives each run the defaults of type lType, an item list built from them, and a connected
    ''' device; message boxes raised while building the list are closed and their texts dropped.
    ''' </summary>
    Private Shared Sub Prepare(ByVal lType As Integer)
        StartProgram(lType)
        WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
        Forms.frmMain.ConnectDevice()
    End Sub

    ' The label of the main window that SetStatus writes to
    Private Shared Function StatusLabel() As Label
        ' Collects every label of the main window depth first, then writes a probe text through
        ' SetStatus; the one label now reading "probe" is the status label, and Single fails if
        ' none or several do.
        Dim lbls As New List(Of Label)
        Dim walk As Action(Of Control) = Sub(ctl)
                                             If TypeOf ctl Is Label Then lbls.Add(ctl)
                                             For Each child As Control In ctl.Controls
                                                 walk(child)
                                             Next
                                         End Sub
        walk(Forms.frmMain)
        Forms.frmMain.SetStatus("probe")
        Return lbls.Single(Function(lbl) lbl.Text = "probe")
    End Function

    ''' <summary>
    ''' Runs StartExperiment while a timer hands the keys that fnKeys returns (given the status
    ''' texts so far) to the experiment window; after 20 s it presses Escape. Returns the status texts.
    ''' </summary>
    Private Shared Function RunExperiment(ByVal fnKeys As Func(Of List(Of String), Keys())) As List(Of String)
        Dim szStatus As New List(Of String)
        Dim lbl As Label = StatusLabel()
        Dim hnd As EventHandler = Sub() szStatus.Add(lbl.Text)
        ' OnKeyDown is not public, so it is fetched by reflection and invoked directly on the
        ' experiment window, which hands it keys without that window needing focus.
        Dim miKeyDown As MethodInfo = GetType(frmExp).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' A 20 ms Windows Forms timer whose ticks run on the thread that runs StartExperiment, so
        ' keys arrive only while that call processes messages.
        Dim tmr As New Timer With {.Interval = 20}
        AddHandler tmr.Tick, Sub()
                                 ' After 20 s Escape replaces the subject's keys, ending a run
                                 ' that would otherwise go on; the assertion after the run then
                                 ' fails the test.
                                 Dim lKeys As Keys() = If(sw.ElapsedMilliseconds > 20000, {Keys.Escape}, fnKeys(szStatus))
                                 For Each lKey As Keys In lKeys
                                     miKeyDown.Invoke(Forms.frmExp, {New KeyEventArgs(lKey)})
                                 Next
                             End Sub
        ' Hooked before the timer starts, so the first status the run sets is already recorded.
        AddHandler lbl.TextChanged, hnd
        tmr.Start()
        Try
            WithMsgBoxes(Sub() Forms.frmMain.StartExperiment())
        Finally
            ' Stopped and unhooked even when StartExperiment throws, so no later test receives
            ' keys or status texts from this run.
            tmr.Stop()
            tmr.Dispose()
            RemoveHandler lbl.TextChanged, hnd
        End Try
        Assert.True(sw.ElapsedMilliseconds < 20000, "The experiment did not end")
        Return szStatus
    End Function

    ''' <summary>
    ''' Adaptive run: Add on each tick; one answer per trial, once the responses are waited for.
    ''' The correct answer follows the order shown in "Channel/ITD: order/itd"; fnCorrect(trial)
    ''' tells whether to give it.
    ''' </summary>
    Private Shared Function AdaptiveSubject(ByVal fnCorrect As Func(Of Integer, Boolean)) As Func(Of List(Of String), Keys())
        ' Shared by every call of the returned function: the number of answers given so far, one
        ' per trial whose status has appeared.
        Dim lAnswered As Integer = 0
        Return Function(szStatus)
                   Dim szTrials = szStatus.Where(Function(sz) sz.StartsWith("Channel/ITD: ")).ToList()
                   ' Answers only while responses are awaited and a trial is still unanswered; the
                   ' count check keeps one trial from getting two answers on consecutive ticks.
                   If szStatus.Count > 0 AndAlso szStatus.Last() = WAITRESPONSE AndAlso lAnswered < szTrials.Count Then
                       ' Skips the 13 characters of "Channel/ITD: " and takes the part before the
                       ' slash, the order of the latest trial.
                       Dim blnOrder0 As Boolean = szTrials.Last().Substring(13).Split("/"c)(0) = "0"
                       Dim blnCorrect As Boolean = fnCorrect(lAnswered)
                       lAnswered += 1
                       ' NumPad6 is the correct key when the order is 0 and NumPad4 otherwise;
                       ' e.g. order 1 with blnCorrect False gives NumPad6, a wrong answer.
                       Return {If(blnOrder0 = blnCorrect, Keys.NumPad6, Keys.NumPad4)}
                   End If
                   Return {Keys.Add}
               End Function
    End Function

    Private Shared Function Statuses() As clsItemList.Status()
        Return Enumerable.Range(0, FWintern.ItemList.ItemCount).Select(Function(i) FWintern.ItemList.ItemStatus(i, "")).ToArray()
    End Function

    <Fact>
    Public Sub ConstantStimuliStoresEachResponseAndItsCorrectness()
        Prepare(0)
        ' Each tick sends Add and then the answer NumPad6, so every stored Response is "1".
        RunExperiment(Function(sz) {Keys.Add, Keys.NumPad6})
        Assert.All(Statuses(), Sub(st) Assert.Equal(clsItemList.Status.FinishedOK, st))
        Assert.All(Column("Response"), Sub(sz) Assert.Equal("1", sz))
        Dim szChannel = Column("Channel"), szOrder = Column("Order"), szCorrect = Column("Correct")
        For i As Integer = 0 To FWintern.ItemList.ItemCount - 1
            ' Expected correctness is Channel itself when Order is 0, else its complement; e.g.
            ' Order 1 and Channel 0 give 1.
            Dim lCorrect As Integer = If(Val(szOrder(i)) <> 0, 1 - Val(szChannel(i)), Val(szChannel(i)))
            Assert.Equal(If(lCorrect = 1, "1", "0"), szCorrect(i))
        Next
        ' Both values must occur, so the loop above has checked correct as well as wrong answers.
        Assert.Contains("0", szCorrect)
        Assert.Contains("1", szCorrect)
    End Sub

    <Fact>
    Public Sub AdaptiveTrackStepsAndEndsWithThresholdOfTheLastTurnarounds()
        Prepare(1)
        Assert.Equal(1, FWintern.ItemList.ItemCount)
        ' Correct, correct, wrong, repeating, as the CORRECT string shows; in the ITDs two correct
        ' answers lower the ITD and each wrong one raises it, the step going 80, 40, 20, 10 and
        ' then staying at 10.
        RunExperiment(AdaptiveSubject(Function(lTrial) lTrial Mod 3 <> 2))
        Assert.Equal("400 400 320 360 360 340 350 350 340 350 350", FWintern.ItemList.Item(0, "ALL ITDs"))
        Assert.Equal("1 1 0 1 1 0 1 1 0 1 1", FWintern.ItemList.Item(0, "CORRECT"))
        Assert.Equal("320 360 340 350 340 350", FWintern.ItemList.Item(0, "ITD FOR CALC"))
        ' The six values above are the turnaround ITDs; 345 and 5 are the mean and population
        ' standard deviation of the last four, 340 350 340 350.
        Assert.Equal("345", FWintern.ItemList.Item(0, "THR"))
        Assert.Equal("5", FWintern.ItemList.Item(0, "STD"))
        Assert.Equal(clsItemList.Status.FinishedOK, FWintern.ItemList.ItemStatus(0, ""))
    End Sub

    <Fact>
    Public Sub AdaptiveTrackEndsWithErrorWhenTheItdExceedsMaxItd()
        Prepare(1)
        ' Every answer wrong: 400 rises by 80 to 480 and then to 560, which ends the track with an
        ' error instead of a third trial.
        RunExperiment(AdaptiveSubject(Function(lTrial) False))
        Assert.Equal("400 480", FWintern.ItemList.Item(0, "ALL ITDs"))
        Assert.Equal(clsItemList.Status.FinishedError, FWintern.ItemList.ItemStatus(0, ""))
        Assert.Equal("ITD out of range: 560", FWintern.ItemList.Item(0, "DESCRIPTION"))
    End Sub

    <Fact>
    Public Sub LoudnessKeysAdjustTheAmplitudesAndSpaceMakesTheSilenceFiles()
        Prepare(2)
        ' The silence files are deleted first, so the checks below show that this run made them.
        For Each szFile As String In {"silence_00", "silence_01"}
            IO.File.Delete(IO.Path.Combine(STIM.StimFolder, szFile))
        Next
        ' Index of the last item answered, so the keys go to each item only once.
        Dim lLast As Integer = -1
        RunExperiment(Function(szStatus)
                          ' Add is sent whenever the subject is awaited.
                          If szStatus.Last() = "Waiting for subject..." Then Return {Keys.Add}
                          ' Nothing is sent until responses are awaited for an item not yet
                          ' handled.
                          If szStatus.Last() <> WAITRESPONSE OrElse FWintern.ItemList.ItemIndex = lLast Then Return {}
                          lLast = FWintern.ItemList.ItemIndex
                          If lLast > 0 Then Return {Keys.Add}
                          ' Only the first item gets the loudness keys and Space before Add; items
                          ' 1 and 2 keep the default -41 on both sides, as the assertions below
                          ' show.
                          Return {Keys.NumPad4, Keys.NumPad8, Keys.PageDown, Keys.Space, Keys.Add}
                      End Function)
        Assert.Equal({"0", "1", "2"}, Column("Channel"))
        Assert.All(Statuses(), Sub(st) Assert.Equal(clsItemList.Status.FinishedOK, st))
        Assert.Equal({"-47", "-41", "-41"}, Column("AMP L"))
        Assert.Equal({"-48", "-41", "-41"}, Column("AMP R"))
        Assert.True(Config.gblnSilenceCreated)
        Assert.True(IO.File.Exists(IO.Path.Combine(STIM.StimFolder, "silence_00")))
        Assert.True(IO.File.Exists(IO.Path.Combine(STIM.StimFolder, "silence_01")))
    End Sub

    <Fact>
    Public Sub EscapeCancelsTheExperiment()
        Prepare(0)
        ' The first tick sends Add, every later tick Escape.
        Dim blnStarted As Boolean = False
        Dim szStatus = RunExperiment(Function(sz)
                                         If blnStarted Then Return {Keys.Escape}
                                         blnStarted = True
                                         Return {Keys.Add}
                                     End Function)
        Assert.Equal("Experiment Canceled", szStatus.Last())
        Assert.DoesNotContain(clsItemList.Status.FinishedOK, Statuses())
        ' Once the canceled run is over, gblnCancel is found reset.
        Assert.False(FWintern.gblnCancel)
    End Sub

End Class
