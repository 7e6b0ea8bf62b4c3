''' <summary>
''' The item list: rows are items, columns are named and hold text. Column names match without
''' regard to case.
''' </summary>
Public Class clsItemList

    <Flags()> Public Enum ItemListFlags
        ifIndex = 1
        ifNumeric = 2
        ifNonZero = 4
        ifString = 8
        ifInteger = 16
    End Enum

    Public Enum Status
        Fresh = 0
        Processing = 1
        FinishedOK = 2
        FinishedError = 3
    End Enum

    Private mszColNames As New List(Of String)
    Private mlColFlags As New List(Of ItemListFlags)
    Private mszColDefaults As New List(Of String)
    Private mRows As New List(Of List(Of String))
    Private mStatus As New List(Of Status)

    Public ItemIndex As Integer
    Public SelectedItemFirst As Integer = -1
    Public SelectedItemLast As Integer = -1

    ''' <summary>
    ''' No columns, no rows.
    ''' </summary>
    Public Sub Reset()
        mszColNames.Clear()
        mlColFlags.Clear()
        mszColDefaults.Clear()
        Clear()
    End Sub

    ''' <summary>
    ''' No rows; the columns stay.
    ''' </summary>
    Public Sub Clear()
        mRows.Clear()
        mStatus.Clear()
        ItemIndex = 0
        SelectedItemFirst = -1
        SelectedItemLast = -1
    End Sub

    Public Sub AddCol(ByVal szName As String, ByVal lFlags As ItemListFlags, Optional ByVal szUnit As String = "", Optional ByVal varDefault As Object = Nothing)
        mszColNames.Add(szName)
        mlColFlags.Add(lFlags)
        mszColDefaults.Add(TStr(varDefault))
        For Each row As List(Of String) In mRows
            row.Add(TStr(varDefault))
        Next
    End Sub

    Public ReadOnly Property ColCount() As Integer
        Get
            Return mszColNames.Count
        End Get
    End Property

    Public ReadOnly Property ColName(ByVal lCol As Integer) As String
        Get
            Return mszColNames(lCol)
        End Get
    End Property

    ''' <summary>
    ''' Setting it adds Fresh rows (columns filled with their defaults) or drops rows.
    ''' </summary>
    Public Property ItemCount() As Integer
        Get
            Return mRows.Count
        End Get
        Set(ByVal value As Integer)
            Do While mRows.Count > value And mRows.Count > 0
                mRows.RemoveAt(mRows.Count - 1)
                mStatus.RemoveAt(mStatus.Count - 1)
            Loop
            Do While mRows.Count < value
                mRows.Add(New List(Of String)(mszColDefaults))
                mStatus.Add(Status.Fresh)
            Loop
        End Set
    End Property

    Private Function ColIndex(ByVal szName As String) As Integer
        For i As Integer = 0 To mszColNames.Count - 1
            If String.Compare(mszColNames(i), szName, True) = 0 Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' A cell by column name. Reading a missing column gives ""; writing one adds it. A number
    ''' is stored as TStr gives it, Nothing as "".
    ''' </summary>
    Public Property Item(ByVal lRow As Integer, ByVal szName As String) As Object
        Get
            Dim lCol As Integer = ColIndex(szName)
            If lCol < 0 Then Return ""
            Return mRows(lRow)(lCol)
        End Get
        Set(ByVal value As Object)
            If ColIndex(szName) < 0 Then AddCol(szName, ItemListFlags.ifString)
            mRows(lRow)(ColIndex(szName)) = TStr(value)
        End Set
    End Property

    Public Property Item(ByVal lRow As Integer, ByVal lCol As Integer) As Object
        Get
            Return mRows(lRow)(lCol)
        End Get
        Set(ByVal value As Object)
            mRows(lRow)(lCol) = TStr(value)
        End Set
    End Property

    ''' <summary>
    ''' The status of an item; szCol "" means the whole item.
    ''' </summary>
    Public Property ItemStatus(ByVal lRow As Integer, ByVal szCol As String) As Status
        Get
            Return mStatus(lRow)
        End Get
        Set(ByVal value As Status)
            mStatus(lRow) = value
        End Set
    End Property

    Private Function IsFinished(ByVal lRow As Integer) As Boolean
        Return mStatus(lRow) = Status.FinishedOK Or mStatus(lRow) = Status.FinishedError
    End Function

    ''' <summary>
    ''' A Processing current item becomes FinishedOK; ItemIndex moves to the next item that is
    ''' not finished. True when none is left.
    ''' </summary>
    Public Function NextItem(ByVal lNext As Integer) As Boolean
        If ItemIndex < mRows.Count AndAlso mStatus(ItemIndex) = Status.Processing Then
            mStatus(ItemIndex) = Status.FinishedOK
        End If
        For i As Integer = 1 To mRows.Count
            If Not IsFinished((ItemIndex + i) Mod mRows.Count) Then
                ItemIndex = (ItemIndex + i) Mod mRows.Count
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Leaves the statuses alone; ItemIndex moves to one of the first lInterleaved unfinished
    ''' items, chosen at random. True when none is left.
    ''' </summary>
    Public Function NextItem(ByVal lInterleaved As Integer, ByVal lNext As Integer) As Boolean
        Dim lOpen As New List(Of Integer)
        For i As Integer = 0 To mRows.Count - 1
            If Not IsFinished(i) And lOpen.Count < Math.Max(lInterleaved, 1) Then lOpen.Add(i)
        Next
        If lOpen.Count = 0 Then Return True
        ItemIndex = lOpen(Int(Rnd() * lOpen.Count))
        Return False
    End Function

End Class
