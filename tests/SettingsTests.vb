''' <summary>
''' Checks that edits made in the settings window reach Config, INISettings and the item list.
''' Helpers find controls the way a user sees them: the grid with a Value column holds the constants
''' and variables, and a caption label locates its text box. One test switches the experiment type
''' through the combo box and checks which parameter rows become visible and which defaults Config
''' takes.
''' </summary>
Public Class SettingsTests

    ''' <summary>
    ''' Names of the adaptive-track parameters, visible only while type 1 is chosen.
    ''' </summary>
    Private ReadOnly szAdaptive() As String = {"ITD Env Start", "Step Size Begin", "Step Size Factor", "Step Size End", "Number Down", "Max ITD", "Max Turnarounds", "Turnarounds For Threshold", "Number Interleaved"}

    ' The controls of the window, found as a user sees them: all children, nested.
    Private Function AllControls(ByVal ctl As Control) As IEnumerable(Of Control)
        ' Depth first: each control followed by all of its descendants.
        Return ctl.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Private Function ExpGrid() As DataGridView
        ' Single fails unless exactly one grid has a Value column.
        Return AllControls(Forms.frmSettings).OfType(Of DataGridView).Single(Function(g) g.Columns.Contains("Value"))
    End Function

    ' Names of the rows now shown in the constants/variables grid.
    Private Function GridNames() As String()
        ' Hidden rows are left out, since switching type hides the other types' parameters.
        Return ExpGrid().Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Visible).Select(Function(r) CStr(r.Cells("Name").Value)).ToArray()
    End Function

    Private Function GridRow(ByVal szName As String) As DataGridViewRow
        Return ExpGrid().Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("Name").Value) = szName)
    End Function

    ' The text box on the same line as the caption.
    Private Function Field(ByVal szCaption As String) As TextBox
        Dim lbl As Label = AllControls(Forms.frmSettings).OfType(Of Label).Single(Function(l) l.Text = szCaption)
        ' The text box in the label's container whose top lies within 10 pixels of the label's
        ' top.
        Return lbl.Parent.Controls.OfType(Of TextBox).Single(Function(t) Math.Abs(t.Top - lbl.Top) < 10)
    End Function

    <Fact>
    Public Sub AValueEditedInTheGridReachesConfigAndTheItemList()
        StartProgram(0)
        Forms.frmSettings.Show()
        Try
            ' Setting the cell updates Config.gPP at once, before the window closes.
            GridRow("Pulse Period").Cells("Value").Value = "100;200"
        Finally
            Forms.frmSettings.Close()
        End Try
        Assert.Equal(New Double() {100, 200}, Config.gPP)
        WithMsgBoxes(Sub() Forms.frmMain.CreateItemList())
        ' Two pulse periods double the default 20 rows.
        Assert.Equal(40, FWintern.ItemList.ItemCount)
        Assert.Equal({"100", "200"}, Column("Pulse Period").Distinct().ToArray())
    End Sub

    <Fact>
    Public Sub SwitchingTheTypeShowsItsParametersAndSetsConfig()
        StartProgram(0)
        Forms.frmSettings.Show()
        Try
            ' The type selector is the combo box that lists the name of type 1.
            Dim cmb As ComboBox = AllControls(Forms.frmSettings).OfType(Of ComboBox).Single(Function(c) c.Items.Contains(gszExpTypeNames(1)))
            Assert.Empty(GridNames().Intersect(szAdaptive))

            ' Choosing type 1 sets glExpType, shows the adaptive rows, hides ITDenv and Order, and
            ' loads the adaptive defaults into Config.
            cmb.SelectedIndex = 1
            Assert.Equal(1, INISettings.glExpType)
            Assert.Equal(szAdaptive, GridNames().Intersect(szAdaptive).ToArray())
            Assert.DoesNotContain("ITDenv", GridNames())
            Assert.DoesNotContain("Order", GridNames())
            Assert.Equal(400.0, Config.gsITDenvStart)
            Assert.Equal(80.0, Config.gsStepSizeBegin)
            Assert.Equal(2, Config.glNrdownMethod)
            Assert.Equal(6.0, Config.gsMaxNrta)
            Assert.Equal(1.0, Config.gsNumberInterleaved)

            cmb.SelectedIndex = 2
            ' Type 2 fills Channel with 0;1;2.
            Assert.Equal("0;1;2", CStr(GridRow("Channel").Cells("Value").Value))
            Assert.Equal(New Double() {0, 1, 2}, Config.gChannel)
            Assert.Empty(GridNames().Intersect(szAdaptive))

            cmb.SelectedIndex = 0
            Assert.Empty(GridNames().Intersect(szAdaptive))
            Assert.Contains("ITDenv", GridNames())
            Assert.Contains("Order", GridNames())
        Finally
            ' Type 0 is set back even if an assertion fails.
            Forms.frmSettings.Close()
            INISettings.glExpType = 0
        End Try
    End Sub

    <Fact>
    Public Sub AGeneralSettingEditedInTheWindowReachesINISettings()
        StartProgram(0)
        Forms.frmSettings.Show()
        Try
            ' Typing into the field alone updates glRepetition.
            Field("Item Repetition").Text = "2"
            Assert.Equal(2, INISettings.glRepetition)
        Finally
            Forms.frmSettings.Close()
            ' Put back to 1 even if the assertion fails.
            INISettings.glRepetition = 1
        End Try
    End Sub

End Class
