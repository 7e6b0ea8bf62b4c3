''' <summary>
''' Settings window: general settings (INISettings, INIOptions), the electrode tables and the
''' visible experiment constants and variables. Every edit is written to its global at once.
''' </summary>
Public Class frmSettings
    Inherits Form

    Public Delegate Sub SettingsCallback()
    Public Delegate Sub ExpTypeCallback(ByVal lType As Integer)

    ' Shared: the default instance is re-created after it has been disposed.
    Private Shared mcbSet As SettingsCallback
    ''' <summary>
    ''' Called each time the window is shown, before the controls are filled, so it can update the
    ''' globals first.
    ''' </summary>
    Private Shared mcbLoad As SettingsCallback
    ''' <summary>
    ''' Called after each edit, once the edited global has been written.
    ''' </summary>
    Private Shared mcbChange As SettingsCallback
    ''' <summary>
    ''' Receives the new type index before the experiment grid is rebuilt.
    ''' </summary>
    Private Shared mcbExpType As ExpTypeCallback

    ''' <summary>
    ''' Set while code fills the controls, so their change handlers neither write the globals back
    ''' nor call OnChange.
    ''' </summary>
    Private mblnLoading As Boolean
    ''' <summary>
    ''' Vertical position of the next row on the General page; AddRow moves it down 28 pixels.
    ''' </summary>
    Private mlY As Integer
    ''' <summary>
    ''' Text boxes by key. The same key is the box's Tag, which txt_TextChanged uses to pick the
    ''' global.
    ''' </summary>
    Private mtxt As New Dictionary(Of String, TextBox)
    Private WithEvents cmbExpType As New ComboBox
    Private WithEvents cmbOutput As New ComboBox
    Private WithEvents chkExpOnTop As New CheckBox
    Private WithEvents chkShowStimulus As New CheckBox
    Private WithEvents dgvElL As New DataGridView
    Private WithEvents dgvElR As New DataGridView
    Private WithEvents dgvExp As New DataGridView
    Private WithEvents btnClose As New Button
    Private ttTip As New ToolTip

    Public Sub New()
        Dim tc As New TabControl
        Dim tp As TabPage
        Dim pnl As New Panel

        Me.Text = "Settings"
        Me.Size = New Size(620, 560)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False

        ' General
        tp = New TabPage("General")
        tp.AutoScroll = True
        mlY = 10
        cmbExpType.DropDownStyle = ComboBoxStyle.DropDownList
        ' Only the first three type names are offered, and the list index is the value stored in
        ' glExpType. Appending "" shows a missing name as an empty entry.
        For i As Integer = 0 To 2
            cmbExpType.Items.Add(gszExpTypeNames(i) & "")
        Next
        AddRow(tp, "Experiment Type", cmbExpType)
        cmbOutput.DropDownStyle = ComboBoxStyle.DropDownList
        ' Indexes 0 and 1 are the values stored in gStimOutput.
        cmbOutput.Items.AddRange(New Object() {"Acoustical", "Electrical"})
        AddRow(tp, "Output", cmbOutput)
        AddField(tp, "Sampling Rate (Hz)", "SR")
        AddField(tp, "Electrode Left", "ElL")
        AddField(tp, "Electrode Right", "ElR")
        AddField(tp, "Offset Left (µs)", "OffL")
        AddField(tp, "Offset Right (µs)", "OffR")
        AddField(tp, "Item Repetition", "Rep")
        AddField(tp, "Pre-Stimulus Break (ms)", "PreBreak")
        AddField(tp, "Pre-Stimulus Visu (ms)", "PreVisu")
        AddField(tp, "Inter-Stimulus Break (ms)", "InterBreak")
        AddField(tp, "Post-Stimulus Visu (ms)", "PostVisu")
        chkExpOnTop.Text = "Experiment window on top"
        AddRow(tp, "", chkExpOnTop)
        chkShowStimulus.Text = "Show stimulus"
        AddRow(tp, "", chkShowStimulus)
        AddField(tp, "Headphone Left", "HPL")
        AddField(tp, "Headphone Right", "HPR")
        tc.TabPages.Add(tp)

        ' Electrode tables
        tp = New TabPage("Electrodes Left")
        InitElectrodeGrid(dgvElL)
        tp.Controls.Add(dgvElL)
        tc.TabPages.Add(tp)
        tp = New TabPage("Electrodes Right")
        InitElectrodeGrid(dgvElR)
        tp.Controls.Add(dgvElR)
        tc.TabPages.Add(tp)

        ' Constants and variables
        tp = New TabPage("Experiment")
        InitGrid(dgvExp)
        dgvExp.Columns.Add("Name", "Name")
        dgvExp.Columns.Add("Value", "Value")
        dgvExp.Columns.Add("Unit", "Unit")
        ' Browse button column; AddExpRow swaps in an empty read-only cell on rows that hold no
        ' file name.
        dgvExp.Columns.Add(New DataGridViewButtonColumn With {.Name = "Browse", .HeaderText = "", .Width = 30})
        ' Only Value can be edited; Name and Unit come from the globals.
        dgvExp.Columns(0).ReadOnly = True
        dgvExp.Columns(0).Width = 180
        dgvExp.Columns(1).Width = 230
        dgvExp.Columns(2).ReadOnly = True
        tp.Controls.Add(dgvExp)
        tc.TabPages.Add(tp)

        tc.Dock = DockStyle.Fill
        pnl.Dock = DockStyle.Bottom
        pnl.Height = 40
        btnClose.Text = "Close"
        btnClose.Location = New Point(10, 8)
        pnl.Controls.Add(btnClose)
        ' Pressing Escape also triggers Close.
        Me.CancelButton = btnClose
        Me.Controls.Add(tc)
        Me.Controls.Add(pnl)
    End Sub

    Public Sub SetOnSetCallback(ByVal cb As SettingsCallback)
        mcbSet = cb
    End Sub

    Public Sub SetOnLoadCallback(ByVal cb As SettingsCallback)
        mcbLoad = cb
    End Sub

    Public Sub SetOnChangeCallback(ByVal cb As SettingsCallback)
        mcbChange = cb
    End Sub

    Public Sub SetOnExpTypeCallback(ByVal cb As ExpTypeCallback)
        mcbExpType = cb
    End Sub

    ''' <summary>Sets the values of all constants and variables to their defaults, then calls OnSet.</summary>
    Public Sub SetDefaults()
        ' Sets only the globals; the controls of an open window keep their text until the next
        ' fill.
        For i As Integer = 0 To GetUbound(gconstExp)
            gconstExp(i).szValue = TStr(gconstExp(i).varDefault) ' Nothing -> "", "." as separator
        Next
        For i As Integer = 0 To GetUbound(gvarExp)
            gvarExp(i).szValue = gvarExp(i).szDefault & ""
        Next
        ' OnSet runs after all values are reset, as it does when the window closes.
        If mcbSet IsNot Nothing Then mcbSet()
    End Sub

    ' ---------- layout helpers

    Private Sub AddRow(ByVal ctl As Control, ByVal szCaption As String, ByVal c As Control)
        Dim lbl As New Label
        lbl.Text = szCaption
        ' The label sits 3 pixels lower so it lines up with the text of the control at x 200.
        lbl.Location = New Point(10, mlY + 3)
        lbl.AutoSize = True
        ctl.Controls.Add(lbl)
        c.Location = New Point(200, mlY)
        c.Width = 250
        ctl.Controls.Add(c)
        mlY += 28
    End Sub

    Private Sub AddField(ByVal ctl As Control, ByVal szCaption As String, ByVal szKey As String)
        Dim txt As New TextBox
        txt.Tag = szKey
        ' A duplicate key throws here, so each field key must be unique.
        mtxt.Add(szKey, txt)
        AddRow(ctl, szCaption, txt)
        AddHandler txt.TextChanged, AddressOf txt_TextChanged
    End Sub

    Private Sub InitGrid(ByVal dgv As DataGridView)
        dgv.Dock = DockStyle.Fill
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.RowHeadersVisible = False
        dgv.SelectionMode = DataGridViewSelectionMode.CellSelect
    End Sub

    Private Sub InitElectrodeGrid(ByVal dgv As DataGridView)
        InitGrid(dgv)
        ' Columns 1 to 5 match the cases of SetFreqPar. Column 0 is the 1-based electrode number
        ' and is read-only.
        dgv.Columns.Add("Electrode", "Electrode")
        dgv.Columns.Add("Range", "Range")
        dgv.Columns.Add("PhDur", "Phase Duration (µs)")
        dgv.Columns.Add("THR", "THR")
        dgv.Columns.Add("MCL", "MCL")
        dgv.Columns.Add("SPLOffset", "SPL Offset")
        dgv.Columns(0).ReadOnly = True
        ' Both electrode grids share one handler, which tells them apart by sender.
        AddHandler dgv.CellValueChanged, AddressOf dgvEl_CellValueChanged
    End Sub

    ' ---------- open and close

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        ' Load fires only when the handle is created; this runs each time the window opens.
        If Me.Visible Then
            ' The load callback runs first so that FillControls shows the values it has set.
            If mcbLoad IsNot Nothing Then mcbLoad()
            FillControls()
        End If
        MyBase.OnVisibleChanged(e)
    End Sub

    Private Sub frmSettings_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' commit a cell still being edited
        dgvElL.EndEdit()
        dgvElR.EndEdit()
        ' This happens before FormClosed, so an edited value reaches its global before OnSet runs.
        dgvExp.EndEdit()
    End Sub

    Private Sub frmSettings_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' OnSet runs each time the window closes, whether through Close, Escape or the title bar.
        If mcbSet IsNot Nothing Then mcbSet()
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ' ---------- fill the controls from the globals

    Private Sub FillControls()
        mblnLoading = True
        ' An out-of-range type leaves the combo's selection as it was.
        If glExpType >= 0 And glExpType < cmbExpType.Items.Count Then cmbExpType.SelectedIndex = glExpType
        ' gStimOutput must be 0 or 1; any other index throws when it is set.
        cmbOutput.SelectedIndex = CInt(gStimOutput)
        mtxt("SR").Text = TStr(glSamplingRate)
        mtxt("ElL").Text = TStr(glElectrodeL)
        mtxt("ElR").Text = TStr(glElectrodeR)
        mtxt("OffL").Text = TStr(glOffsetL)
        mtxt("OffR").Text = TStr(glOffsetR)
        mtxt("Rep").Text = TStr(glRepetition)
        mtxt("PreBreak").Text = TStr(glPreStimBreak)
        mtxt("PreVisu").Text = TStr(glPreStimVisu)
        mtxt("InterBreak").Text = TStr(glInterStimBreak)
        mtxt("PostVisu").Text = TStr(glPostStimVisu)
        chkExpOnTop.Checked = gblnExpOnTop
        chkShowStimulus.Checked = gblnShowStimulus
        mtxt("HPL").Text = TStr(INIOptions.glPlayerHPLeft)
        mtxt("HPR").Text = TStr(INIOptions.glPlayerHPRight)
        ' The electrode tables are filled while mblnLoading is still set, so Rows.Add does not
        ' write back through CellValueChanged.
        FillElectrodeGrid(dgvElL, gfreqParL)
        FillElectrodeGrid(dgvElR, gfreqParR)
        mblnLoading = False
        ' The flag is cleared before this call because FillExpGrid sets and clears it itself, and
        ' it is also called alone after a type change.
        FillExpGrid()
    End Sub

    Private Sub FillElectrodeGrid(ByVal dgv As DataGridView, ByVal fp() As FREQUENCYPARAMETER)
        dgv.Rows.Clear()
        For i As Integer = 0 To GetUbound(fp)
            ' Row i shows electrode i + 1, so the grid row index is the array index that
            ' dgvEl_CellValueChanged writes to.
            dgv.Rows.Add(TStr(i + 1), TStr(fp(i).lRange), TStr(fp(i).lPhDur), TStr(fp(i).sTHR), TStr(fp(i).sMCL), TStr(fp(i).sSPLOffset))
        Next
    End Sub

    ' Rows of the visible constants (Tag = index) and variables (Tag = -1 - index).
    Private Sub FillExpGrid()
        mblnLoading = True
        dgvExp.Rows.Clear()
        For i As Integer = 0 To GetUbound(gconstExp)
            With gconstExp(i)
                ' Hidden entries get no row, so a row's position does not give its array index;
                ' the Tag carries it.
                If (.Flags And VariableFlags.vfHidden) = 0 Then AddExpRow(i, .szName, .szValue, .szUnit, .szDescription, .Flags)
            End With
        Next
        For i As Integer = 0 To GetUbound(gvarExp)
            With gvarExp(i)
                ' Variable 0 gets Tag -1 and variable 3 gets Tag -4, so no tag collides with a
                ' constant's; -1 - Tag turns -4 back into 3.
                If (.Flags And VariableFlags.vfHidden) = 0 Then AddExpRow(-1 - i, .szName, .szValue, .szUnit, .szDescription, .Flags)
            End With
        Next
        mblnLoading = False
    End Sub

    Private Sub AddExpRow(ByVal lTag As Integer, ByVal szName As String, ByVal szValue As String, ByVal szUnit As String, ByVal szDescription As String, ByVal Flags As VariableFlags)
        Dim r As Integer = dgvExp.Rows.Add(szName, szValue, szUnit, "...")
        With dgvExp.Rows(r)
            .Tag = lTag
            If (Flags And VariableFlags.vfFileName) = 0 Then
                ' Rows without the file-name flag lose the button, because the cell becomes an
                ' empty read-only text cell.
                .Cells(3) = New DataGridViewTextBoxCell
                .Cells(3).Value = ""
                .Cells(3).ReadOnly = True
            End If
            For c As Integer = 0 To 3
                ' The description is the tooltip on all four cells; appending "" turns a missing
                ' description into empty text.
                .Cells(c).ToolTipText = szDescription & ""
            Next
        End With
    End Sub

    ' ---------- edits

    Private Sub DoChange()
        ' Each change handler calls this after writing its global.
        If mcbChange IsNot Nothing Then mcbChange()
    End Sub

    Private Sub txt_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Each keystroke writes the global at once.
        If mblnLoading Then Exit Sub
        ' Val reads the leading number and CInt rounds it: "44100 Hz" gives 44100, "12.7" gives
        ' 13, and text without a number gives 0. A value beyond the Integer range makes CInt
        ' throw.
        Dim l As Integer = CInt(Val(CType(sender, TextBox).Text))
        Select Case CStr(CType(sender, TextBox).Tag)
            Case "SR" : glSamplingRate = l
            Case "ElL" : glElectrodeL = l
            Case "ElR" : glElectrodeR = l
            Case "OffL" : glOffsetL = l
            Case "OffR" : glOffsetR = l
            Case "Rep" : glRepetition = l
            Case "PreBreak" : glPreStimBreak = l
            Case "PreVisu" : glPreStimVisu = l
            Case "InterBreak" : glInterStimBreak = l
            Case "PostVisu" : glPostStimVisu = l
            Case "HPL" : INIOptions.glPlayerHPLeft = l
            Case "HPR" : INIOptions.glPlayerHPRight = l
        End Select
        DoChange()
    End Sub

    Private Sub cmbExpType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbExpType.SelectedIndexChanged
        ' SelectedIndex is -1 while nothing is chosen, and that value is not written.
        If mblnLoading Or cmbExpType.SelectedIndex < 0 Then Exit Sub
        glExpType = cmbExpType.SelectedIndex
        ' The callback hears of the new type before the grid is rebuilt, so the rebuilt rows show
        ' the names and flags it sets.
        If mcbExpType IsNot Nothing Then mcbExpType(glExpType)
        FillExpGrid() ' names and visibility depend on the type
        DoChange()
    End Sub

    Private Sub cmbOutput_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbOutput.SelectedIndexChanged
        If mblnLoading Or cmbOutput.SelectedIndex < 0 Then Exit Sub
        gStimOutput = cmbOutput.SelectedIndex
        DoChange()
    End Sub

    Private Sub chk_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkExpOnTop.CheckedChanged, chkShowStimulus.CheckedChanged
        If mblnLoading Then Exit Sub
        ' Both flags are written from both boxes, whichever box changed.
        gblnExpOnTop = chkExpOnTop.Checked
        gblnShowStimulus = chkShowStimulus.Checked
        DoChange()
    End Sub

    Private Sub dgvEl_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' Row -1 is the header row.
        If mblnLoading Or e.RowIndex < 0 Then Exit Sub
        Dim r As Integer = e.RowIndex
        ' Appending "" turns an empty cell's Nothing into text, for which Val gives 0.
        Dim d As Double = Val(CType(sender, DataGridView).Rows(r).Cells(e.ColumnIndex).Value & "")
        If sender Is dgvElL Then
            ' The grid row index is used as the array index, matching how FillElectrodeGrid laid
            ' out the rows.
            SetFreqPar(gfreqParL(r), e.ColumnIndex, d)
        Else
            SetFreqPar(gfreqParR(r), e.ColumnIndex, d)
        End If
        DoChange()
    End Sub

    ''' <summary>
    ''' ByRef on an array element writes into the element itself. Column 0 has no case and is
    ''' ignored. Counts are rounded, so 12.6 entered in Range stores 13.
    ''' </summary>
    Private Sub SetFreqPar(ByRef fp As FREQUENCYPARAMETER, ByVal lCol As Integer, ByVal d As Double)
        Select Case lCol
            Case 1 : fp.lRange = CInt(d)
            Case 2 : fp.lPhDur = CInt(d)
            Case 3 : fp.sTHR = d
            Case 4 : fp.sMCL = d
            Case 5 : fp.sSPLOffset = d
        End Select
    End Sub

    Private Sub dgvExp_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvExp.CellValueChanged
        ' Only the Value column is written back.
        If mblnLoading Or e.RowIndex < 0 Or e.ColumnIndex <> 1 Then Exit Sub
        Dim lTag As Integer = CInt(dgvExp.Rows(e.RowIndex).Tag)
        Dim szValue As String = dgvExp.Rows(e.RowIndex).Cells(1).Value & ""
        ' Tag 2 writes constant 2; Tag -4 writes variable -1 - (-4) = 3.
        If lTag >= 0 Then
            gconstExp(lTag).szValue = szValue
        Else
            gvarExp(-1 - lTag).szValue = szValue
        End If
        DoChange()
    End Sub

    Private Sub dgvExp_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvExp.CellContentClick
        ' Reacts only to clicks in the Browse column, and not to the header.
        If e.RowIndex < 0 Or e.ColumnIndex <> 3 Then Exit Sub
        Dim lTag As Integer = CInt(dgvExp.Rows(e.RowIndex).Tag)
        Dim szUnit As String, szValue As String, Flags As VariableFlags
        If lTag >= 0 Then
            szUnit = gconstExp(lTag).szUnit : szValue = gconstExp(lTag).szValue : Flags = gconstExp(lTag).Flags
        Else
            szUnit = gvarExp(-1 - lTag).szUnit : szValue = gvarExp(-1 - lTag).szValue : Flags = gvarExp(-1 - lTag).Flags
        End If
        ' Rows without the file-name flag hold a plain text cell here and stop.
        If (Flags And VariableFlags.vfFileName) = 0 Then Exit Sub
        Dim dlg As New OpenFileDialog
        ' The unit holds the file pattern, and the current value preselects the file.
        dlg.Filter = FileFilter(szUnit & "")
        dlg.FileName = szValue & ""
        If dlg.ShowDialog(Me) = DialogResult.OK Then
            ' CellValueChanged writes .szValue and calls OnChange
            dgvExp.Rows(e.RowIndex).Cells(1).Value = dlg.FileName
        End If
        dlg.Dispose()
    End Sub

    ' "*.csv" -> "CSV (*.csv)|*.csv|All files (*.*)|*.*"
    Private Function FileFilter(ByVal szUnit As String) As String
        Dim szAll As String = "All files (*.*)|*.*"
        ' An empty unit or "*.*" offers only all files.
        If szUnit = "" Or szUnit = "*.*" Then Return szAll
        ' The name comes from the first pattern: "*.wav;*.mp3" gives "WAV
        ' (*.wav;*.mp3)|*.wav;*.mp3|All files (*.*)|*.*". A pattern without a dot is upper-cased
        ' whole.
        Dim szExt As String = szUnit.Split(";"c)(0)
        szExt = UCase(Mid(szExt, InStrRev(szExt, ".") + 1))
        Return szExt & " (" & szUnit & ")|" & szUnit & "|" & szAll
    End Function

End Class
