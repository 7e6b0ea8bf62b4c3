''' <summary>
''' The program's main window: the item list, the status, and the menus that start every job.
''' </summary>
Public Class frmMain
    Inherits Form

    Public pbStatus As New ProgressBar
    Private mGrid As New DataGridView
    Private mMenu As New MenuStrip
    Private mmnuResults As New ToolStripMenuItem("&Results")
    Private mlblStatus As New Label
    Private mlblOutput(1) As Label

    Public Sub New()
        Dim mnuJob As ToolStripMenuItem
        Dim pnlStatus As New Panel

        Text = "ExpSuite"
        Size = New Size(900, 600)

        mMenu.Items.Add("&Settings", Nothing, Sub() frmSettings.ShowDialog(Me))
        mnuJob = New ToolStripMenuItem("&Items")
        ' These menu jobs run through StartJob, which records the grid selection in ItemList
        ' before the job starts.
        mnuJob.DropDownItems.Add("Create &Item List", Nothing, Sub() StartJob(AddressOf CreateItemList))
        mMenu.Items.Add(mnuJob)
        mnuJob = New ToolStripMenuItem("S&timulation")
        mnuJob.DropDownItems.Add("Create &All Stimuli", Nothing, Sub() StartJob(AddressOf CreateAllStimuli))
        mnuJob.DropDownItems.Add("Stimulate &Selected", Nothing, Sub() StartJob(AddressOf StimulateSelected))
        mnuJob.DropDownItems.Add("Stimulate A&ll", Nothing, Sub() StartJob(AddressOf StimulateAll))
        mMenu.Items.Add(mnuJob)
        mnuJob = New ToolStripMenuItem("&Experiment")
        mnuJob.DropDownItems.Add("&Start Experiment", Nothing, Sub() StartJob(AddressOf StartExperiment))
        ' Cancel only sets the shared flag and does not go through StartJob, so it takes effect at
        ' once; the stimulation, experiment and result jobs clear the flag when they start.
        mnuJob.DropDownItems.Add("&Cancel", Nothing, Sub() gblnCancel = True)
        mMenu.Items.Add(mnuJob)
        mnuJob = New ToolStripMenuItem("&Device")
        mnuJob.DropDownItems.Add("&Connect", Nothing, Sub() ConnectDevice())
        mnuJob.DropDownItems.Add("&Disconnect", Nothing, Sub() DisconnectDevice())
        mMenu.Items.Add(mnuJob)
        mMenu.Items.Add(mmnuResults)

        mGrid.Dock = DockStyle.Fill
        mGrid.VirtualMode = True
        mGrid.ReadOnly = True
        mGrid.AllowUserToAddRows = False
        mGrid.AllowUserToDeleteRows = False
        mGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        AddHandler mGrid.CellValueNeeded, AddressOf Grid_CellValueNeeded

        pnlStatus.Dock = DockStyle.Bottom
        pnlStatus.Height = 24
        mlblStatus.Dock = DockStyle.Fill
        mlblStatus.TextAlign = ContentAlignment.MiddleLeft
        pbStatus.Dock = DockStyle.Right
        pbStatus.Width = 150
        pnlStatus.Controls.Add(mlblStatus)
        For lCh As Integer = 0 To 1
            mlblOutput(lCh) = New Label
            mlblOutput(lCh).Dock = DockStyle.Right
            mlblOutput(lCh).Width = 140
            mlblOutput(lCh).TextAlign = ContentAlignment.MiddleLeft
            pnlStatus.Controls.Add(mlblOutput(lCh))
        Next
        ' Docked controls are laid out from the last added to the first, so the progress bar takes
        ' the far right, the right-channel label sits left of it, the left-channel label left of
        ' that, and the status label fills the rest.
        pnlStatus.Controls.Add(pbStatus)

        ' The grid is added first so it is docked last and fills only the space the menu and the
        ' status panel leave.
        Controls.Add(mGrid)
        Controls.Add(pnlStatus)
        Controls.Add(mMenu)
        MainMenuStrip = mMenu
        ' The channel values index mlblOutput, so they must be 0 and 1.
        SetOutputStatus(STIM.CHANNEL.chLeft, STIM.ISRSTATUS.isrIdle)
        SetOutputStatus(STIM.CHANNEL.chRight, STIM.ISRSTATUS.isrIdle)
        RefreshList()
    End Sub

    ''' <summary>
    ''' Also refreshes the grid, so a job that reports through here shows the list's new state as
    ''' well.
    ''' </summary>
    Public Sub SetStatus(ByVal szText As String)
        mlblStatus.Text = szText
        RefreshList()
    End Sub

    Public Sub SetProgressbar(ByVal sPercent As Double)
        ' CInt rounds to the nearest integer, ties to even, before clamping: 123.7 gives 124 and
        ' then 100, -5 gives 0, and 50.5 gives 50.
        pbStatus.Value = Math.Max(0, Math.Min(100, CInt(sPercent)))
    End Sub

    Public Sub SetOutputStatus(ByVal lCh As Integer, ByVal lStatus As Integer)
        ' lCh must be 0 or 1, where 0 is the left label. lStatus is shown by its ISRSTATUS name,
        ' so the idle value shows as "Left: isrIdle".
        mlblOutput(lCh).Text = IIf(lCh = 0, "Left: ", "Right: ") & [Enum].GetName(GetType(STIM.ISRSTATUS), lStatus)
    End Sub

    ''' <summary>
    ''' Fills the Results menu; entry N calls Result.Execute(N).
    ''' </summary>
    Public Sub SetResultList(ByVal szList As String)
        ' A list "A;B;C" gives three entries that call Execute with 0, 1 and 2.
        Dim szNames() As String = Split(szList, ";")
        mmnuResults.DropDownItems.Clear()
        For lIndex As Integer = 0 To UBound(szNames)
            ' Copied on each pass so each menu lambda keeps its own index instead of sharing the
            ' loop variable.
            Dim lEntry As Integer = lIndex
            mmnuResults.DropDownItems.Add(szNames(lIndex), Nothing, Sub() StartJob(Sub()
                                                                                     ' Cleared here so a Cancel from an earlier job does
                                                                                     ' not stop this result at once.
                                                                                     gblnCancel = False
                                                                                     Result.Execute(lEntry)
                                                                                 End Sub))
        Next
    End Sub

    ''' <summary>
    ''' Shows the item list anew: one column for the status, then the list's columns.
    ''' </summary>
    Private Sub RefreshList()
        ' Columns change while a run writes new ones; that must not move the selection
        If mGrid.ColumnCount = 0 Then mGrid.Columns.Add("Status", "Status")
        ' Existing grid columns are renamed in place and only missing ones are added, so list
        ' column N lives in grid column N+1.
        For lCol As Integer = 0 To ItemList.ColCount - 1
            If lCol + 1 < mGrid.ColumnCount Then
                mGrid.Columns(lCol + 1).HeaderText = ItemList.ColName(lCol)
            Else
                mGrid.Columns.Add("c" & lCol, ItemList.ColName(lCol))
            End If
        Next
        ' Drops grid columns beyond the list's. With 6 grid columns and 3 list columns, grid
        ' columns 5 and 4 are removed.
        Do While mGrid.ColumnCount > ItemList.ColCount + 1
            mGrid.Columns.RemoveAt(mGrid.ColumnCount - 1)
        Loop
        ' The row count is set only when it differs. Invalidate then makes the virtual grid ask
        ' again for every visible cell.
        If mGrid.RowCount <> ItemList.ItemCount Then mGrid.RowCount = ItemList.ItemCount
        mGrid.Invalidate()
    End Sub

    Private Sub Grid_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs)
        ' The grid can ask for a row the list no longer holds; such cells stay blank.
        If e.RowIndex >= ItemList.ItemCount Then Exit Sub
        If e.ColumnIndex = 0 Then
            e.Value = ItemList.ItemStatus(e.RowIndex, "").ToString()
        ElseIf e.ColumnIndex <= ItemList.ColCount Then
            e.Value = ItemList.Item(e.RowIndex, e.ColumnIndex - 1)
        End If
    End Sub

    ''' <summary>
    ''' Starts a job of a menu once the menu has closed (a job run inside the click keeps the menu
    ''' active), with the items the grid marks: the current row and the marked rows.
    ''' </summary>
    Private Sub StartJob(ByVal job As MethodInvoker)
        Dim lFirst As Integer = -1
        Dim lLast As Integer = -1
        For Each row As DataGridViewRow In mGrid.SelectedRows
            ' Keeps the lowest and highest selected row index, so rows between them count as
            ' selected even if they are not marked. With nothing selected, both stay -1.
            If lFirst < 0 Or row.Index < lFirst Then lFirst = row.Index
            If row.Index > lLast Then lLast = row.Index
        Next
        ItemList.SelectedItemFirst = lFirst
        ItemList.SelectedItemLast = lLast
        ' Without a current cell, ItemIndex keeps its previous value.
        If Not IsNothing(mGrid.CurrentCell) Then ItemList.ItemIndex = mGrid.CurrentCell.RowIndex
        ' Posts the job to the window's message queue, so it runs after the menu click handler has
        ' returned.
        BeginInvoke(job)
    End Sub

    ''' <summary>
    ''' Creates the item list, then repeats its rows glRepetition times.
    ''' </summary>
    Public Sub CreateItemList()
        Dim lCount As Integer
        ' A zero return from the event means the list was created; any other value skips the
        ' repetition and the status text.
        If ExpSuite.Events.OnCreateItemList() = 0 Then
            lCount = ItemList.ItemCount
            ' With 3 items and a repetition of 2, the list grows to 6. A repetition of 1 adds
            ' nothing, and 0 empties the list.
            ItemList.ItemCount = lCount * INISettings.glRepetition
            For lRow As Integer = lCount To ItemList.ItemCount - 1
                For lCol As Integer = 0 To ItemList.ColCount - 1
                    ' Row 4 copies row 4 Mod 3 = 1, so each added block repeats the original rows
                    ' in order.
                    ItemList.Item(lRow, lCol) = ItemList.Item(lRow Mod lCount, lCol)
                Next
                ' The copied INDEX is overwritten with the 1-based row number, so row 4 gets "5".
                ItemList.Item(lRow, "INDEX") = TStr(lRow + 1)
            Next
            SetStatus(TStr(ItemList.ItemCount) & " items created.")
        End If
        ' Refreshes even when creation failed, so the grid matches whatever the list now holds.
        RefreshList()
    End Sub

    Public Sub CreateAllStimuli()
        gblnCancel = False
        ExpSuite.Events.OnCreateAllStimuli()
        RefreshList()
    End Sub

    Public Sub StimulateSelected()
        Dim lTO As Integer
        Dim szLeft As String = ""
        Dim szRight As String = ""
        ' ItemIndex is the current row that StartJob recorded.
        If ItemList.ItemCount = 0 Then Exit Sub
        gblnCancel = False
        ExpSuite.Events.OnStimulateSelected(ItemList.ItemIndex, lTO, szLeft, szRight)
    End Sub

    Public Sub StimulateAll()
        gblnCancel = False
        ExpSuite.Events.OnStimulateAll()
    End Sub

    Public Sub StartExperiment()
        Dim rectPos As RECT
        Dim szRet As String
        If ItemList.ItemCount = 0 Then Exit Sub
        gblnCancel = False
        ' The experiment window gets the primary screen's working area, which excludes the
        ' taskbar.
        With Screen.PrimaryScreen.WorkingArea
            rectPos.Left = .Left
            rectPos.Top = .Top
            rectPos.Width = .Width
            rectPos.Height = .Height
        End With
        ExpSuite.Events.OnExpShow(INISettings.glExpType, rectPos)
        szRet = ExpSuite.Events.OnStartExperiment(ItemList.ItemIndex)
        ' A non-empty text returned by the run is shown as the status.
        If Len(szRet) Then SetStatus(szRet)
        frmExp.Close()
        gblnCancel = False
        RefreshList()
    End Sub

    Public Sub ConnectDevice()
        ' Connect returns an error text, which is empty on success; OnConnect runs only after a
        ' successful connect.
        Dim szErr As String = STIM.Connect()
        If Len(szErr) Then
            MsgBox(szErr, MsgBoxStyle.Critical, "Connect")
        Else
            ExpSuite.Events.OnConnect()
            SetStatus("Connected.")
        End If
    End Sub

    Public Sub DisconnectDevice()
        ' Disconnect and OnDisconnect run with no check of whether a device was connected.
        STIM.Disconnect()
        ExpSuite.Events.OnDisconnect()
        SetStatus("Disconnected.")
    End Sub

End Class
