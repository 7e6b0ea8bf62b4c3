''' <summary>
''' Reads a CSV file into a two-dimensional array of text.
''' </summary>
Public Class CSVParser

    ''' <summary>
    ''' Reads szFile into arr(row, column), row 0 = header. The separator is ";" or ",", whichever
    ''' the header uses. Returns the error text or "".
    ''' </summary>
    Public Function ReadArr(ByVal szFile As String, ByRef arr(,) As String, ByVal pb As ProgressBar) As String
        Dim szLines() As String
        Dim szFields() As String
        Dim chSep As Char
        Dim lCols As Integer

        Try
            szLines = IO.File.ReadAllLines(szFile)
        Catch ex As Exception
            Return ex.Message
        End Try
        ' Blank lines at the end are not rows
        Dim lRows As Integer = szLines.Length
        Do While lRows > 0 AndAlso Len(Trim(szLines(lRows - 1))) = 0
            lRows = lRows - 1
        Loop
        If lRows = 0 Then Return "The file is empty: " & szFile

        If InStr(szLines(0), ";") > 0 Then chSep = ";"c Else chSep = ","c
        lCols = Split(szLines(0), chSep).Length
        ReDim arr(lRows - 1, lCols - 1)

        For lRow As Integer = 0 To lRows - 1
            szFields = Split(szLines(lRow), chSep)
            If szFields.Length <> lCols Then
                Return "Line " & TStr(lRow + 1) & " has " & TStr(szFields.Length) & " columns instead of " & TStr(lCols) & "."
            End If
            For lCol As Integer = 0 To lCols - 1
                arr(lRow, lCol) = Trim(szFields(lCol).Trim(""""c))
            Next
            If Not IsNothing(pb) Then pb.Value = CInt(100 * (lRow + 1) / lRows)
        Next
        Return ""
    End Function

End Class
