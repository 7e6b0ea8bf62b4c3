''' <summary>
''' Checks how stimuli are written and played: CreateAllStimuli writes one file per stimulus and
''' prints the engine calls, and the menu entries of the main window run their jobs only once the
''' click has returned. ConsoleOf captures console output while message boxes are closed, and
''' StimDevice prints each pair of files it plays, so the tests compare those lines.
''' </summary>
Public Class StimulationTests

    ''' <summary>
    ''' Swaps Console.Out for a string writer around job and restores it even if job throws; the
    ''' text printed meanwhile is returned.
    ''' </summary>
    Private Function ConsoleOf(ByVal job As Action) As String
        Dim writer As New IO.StringWriter
        Dim previous As IO.TextWriter = Console.Out
        Console.SetOut(writer)
        Try
            WithMsgBoxes(job)
        Finally
            Console.SetOut(previous)
        End Try
        Return writer.ToString()
    End Function

    Private Sub StartWithList(ByVal lType As Integer)
        ' Removes all stimulus files so this test's run writes them again.
        If IO.Directory.Exists(STIM.StimFolder) Then IO.Directory.Delete(STIM.StimFolder, True)
        StartProgram(lType)
        WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
    End Sub

    <Fact>
    Public Sub CreateAllStimuliWritesTheEngineCallsOfEachItem()
        StartWithList(0)
        ' Turned on so the plot call is printed, then off again whatever happens.
        INISettings.gblnShowStimulus = True
        Dim szOut As String
        Try
            szOut = ConsoleOf(Sub() Forms.frmMain.CreateAllStimuli())
        Finally
            INISettings.gblnShowStimulus = False
        End Try
        ' two reference files and one active file per ITD and channel
        Assert.Equal(12, IO.Directory.GetFiles(STIM.StimFolder).Length)
        Dim szActive As String = IO.Path.Combine(STIM.StimFolder, "Env100Fs0El1stim_PP115TI36666p12OT21Amp-41T#10#0_0")
        Assert.Contains("AppendItdEnvSin(-41, 0, 1, 1, 6, 48, 0, 5, -100, -100, 10, 1760, 12, 21);", IO.File.ReadAllLines(szActive))
        Assert.True(STIM.CheckStimulationFile("Env0Fs0El1stim_PP115TI36666p12OT21Amp-41T#10#0_1"))
        Assert.Contains("FW_PlotStimulus", szOut)
        Assert.Equal(95, Forms.frmMain.pbStatus.Value)          ' the last of 20 items starts at 95 %
        ' a file that exists is not made again
        Assert.DoesNotContain("FW_NewStimulus", ConsoleOf(Sub() Forms.frmMain.CreateAllStimuli()))
    End Sub

    ' Clicks an entry of the main window's menu; its job runs once the click is over.
    Private Sub ClickMenu(ByVal szText As String)
        ' Searches the drop-down entries of every top-level menu; Single fails unless exactly one
        ' has this text.
        Forms.frmMain.MainMenuStrip.Items.Cast(Of ToolStripMenuItem).SelectMany(Function(m) m.DropDownItems.Cast(Of ToolStripItem)).Single(Function(m) m.Text = szText).PerformClick()
    End Sub

    <Fact>
    Public Sub MenuJobsRunAfterTheClickAndStimulateTheItemTheGridMarks()
        StartWithList(0)
        Forms.frmMain.ConnectDevice()
        Forms.frmMain.Show()
        Dim grid As DataGridView = Forms.frmMain.Controls.OfType(Of DataGridView).Single()
        grid.CurrentCell = grid(1, 3)           ' ORDER 1, CHANNEL 1: reference first
        ' Changed after the list was built, so rebuilding it gives 40 rows.
        INISettings.glRepetition = 2
        WithMsgBoxes(Sub()
                         ClickMenu("Create &Item List")
                         ' Still 20 right after the click: the rebuild only runs when DoEvents
                         ' processes the pending messages.
                         Assert.Equal(20, FWintern.ItemList.ItemCount)
                         Application.DoEvents()
                     End Sub)
        Assert.Equal(40, FWintern.ItemList.ItemCount)
        Dim szPlayed = ConsoleOf(Sub()
                                     ClickMenu("Stimulate &Selected")
                                     Application.DoEvents()
                                 End Sub).Split({vbLf}, StringSplitOptions.None).Where(Function(sz) sz.StartsWith("Device: playing")).ToArray()
        Forms.frmMain.Hide()
        ' The marked item is played twice, first with the reference file on both sides, then with
        ' the active file on the right.
        Assert.Equal({"Device: playing L=Env0Fs0El1stim_PP115TI36666p12OT21Amp-41T#10#0_0 R=Env0Fs0El1stim_PP115TI36666p12OT21Amp-41T#10#0_1",
                      "Device: playing L=Env0Fs0El1stim_PP115TI36666p12OT21Amp-41T#10#0_0 R=Env100Fs0El1stim_PP115TI36666p12OT21Amp-41T#10#0_1"}, szPlayed)
    End Sub

    <Fact>
    Public Sub StimulateSelectedOfType2MakesTheSilenceFilesFirst()
        StartWithList(2)
        Forms.frmMain.ConnectDevice()
        FWintern.ItemList.ItemIndex = 1         ' CHANNEL 1: silence left
        ' Item 1 needs silence on the left, so the silence file is written and the flag set before
        ' the pair is played.
        Dim szOut As String = ConsoleOf(Sub() Forms.frmMain.StimulateSelected())
        Assert.True(STIM.CheckStimulationFile("silence_00"))
        Assert.True(Config.gblnSilenceCreated)
        Assert.Contains("Device: playing L=silence_00 R=Env0Fs0El1stim_PP115TI36666p12OT21Amp-41T#10#0_1", szOut)
    End Sub

    <Fact>
    Public Sub LoadingNeedsAConnectedSideAndExistingFiles()
        StartWithList(0)
        Forms.frmMain.DisconnectDevice()
        ' Disconnected, StimulateSelected shows only this message.
        Assert.Equal({"Left output not connected."}, WithMsgBoxes(Sub() Forms.frmMain.StimulateSelected()))
        Forms.frmMain.ConnectDevice()
        ' Connected again, loading names the file that does not exist in its error.
        Assert.Equal("Stimulus file not found: missing", STIM.LoadStimulationFile("missing", "missing", 0, 0))
    End Sub

End Class
