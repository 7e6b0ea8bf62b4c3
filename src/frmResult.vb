''' <summary>
''' Shows a result table (ResultList) and saves it as a CSV file.
''' </summary>
Public Class frmResult
    Inherits Form

    ''' <summary>
    ''' Created by Init. The caller fills it, then calls SetOptimalColWidth to show it.
    ''' </summary>
    Public ResultList As clsItemList
    ''' <summary>
    ''' Goes into the default save name: a PostFix of "A" suggests result_A.csv.
    ''' </summary>
    Public PostFix As String = ""
    Private mGrid As New DataGridView

    ''' <summary>
    ''' Must run before the other members, since it creates ResultList and the Save menu.
    ''' </summary>
    Public Sub Init()
        Dim mnuMenu As New MenuStrip
        ResultList = New clsItemList
        Size = New Size(700, 400)
        mGrid.Dock = DockStyle.Fill
        mGrid.ReadOnly = True
        mGrid.AllowUserToAddRows = False
        mnuMenu.Items.Add("&Save...", Nothing, Sub() SaveResult())
        Controls.Add(mGrid)
        Controls.Add(mnuMenu)
    End Sub

    ''' <summary>
    ''' Fills the grid from ResultList and sizes the columns to their text.
    ''' </summary>
    Public Sub SetOptimalColWidth()
        ' Rebuilds the grid from scratch on each call, so it shows ResultList as it is now; later
        ' changes need another call.
        mGrid.Columns.Clear()
        For lCol As Integer = 0 To ResultList.ColCount - 1
            mGrid.Columns.Add("c" & lCol, ResultList.ColName(lCol))
        Next
        For lRow As Integer = 0 To ResultList.ItemCount - 1
            Dim szRow(ResultList.ColCount - 1) As String
            For lCol As Integer = 0 To ResultList.ColCount - 1
                szRow(lCol) = ResultList.Item(lRow, lCol)
            Next
            mGrid.Rows.Add(szRow)
        Next
        mGrid.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
    End Sub

    Private Sub SaveResult()
        Dim dlg As New SaveFileDialog
        Dim szLines As New List(Of String)
        ' Sized once from the column count and reused for the header and for every row.
        Dim szRow(ResultList.ColCount - 1) As String
        dlg.Filter = "CSV (*.csv)|*.csv"
        dlg.FileName = "result_" & PostFix & ".csv"
        ' Cancelling the dialog writes nothing.
        If dlg.ShowDialog() <> DialogResult.OK Then Exit Sub
        For lCol As Integer = 0 To ResultList.ColCount - 1
            szRow(lCol) = ResultList.ColName(lCol)
        Next
        ' Values are joined with ";" as they are, with the header first and then one line per
        ' item.
        szLines.Add(Join(szRow, ";"))
        For lRow As Integer = 0 To ResultList.ItemCount - 1
            For lCol As Integer = 0 To ResultList.ColCount - 1
                szRow(lCol) = ResultList.Item(lRow, lCol)
            Next
            szLines.Add(Join(szRow, ";"))
        Next
        IO.File.WriteAllLines(dlg.FileName, szLines.ToArray())
    End Sub

End Class
