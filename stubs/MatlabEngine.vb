' Stand-in for the numeric engine (a host program that is not to be had here), made by
' CreateObject("Matlab.Application"). Execute prints each command to the console, keeps the
' stimulus calls of the open buffer and writes them into the named file when told to save; a
' plot command is only printed. It returns "" or an error text.
<System.Runtime.InteropServices.ProgId("Matlab.Application")>
Public Class MatlabEngine

    Private mBuffer As List(Of String)

    Public Function Execute(ByVal szCommand As String) As String
        Console.WriteLine(">> " & szCommand)
        If szCommand.StartsWith("FW_NewStimulus(") Then
            mBuffer = New List(Of String)
            mBuffer.Add(szCommand)
        ElseIf szCommand.StartsWith("FW_SaveStimulus('") Then
            If IsNothing(mBuffer) Then Return "FW_SaveStimulus: no stimulus buffer open."
            Dim szFile As String = szCommand.Substring(17, szCommand.LastIndexOf("'"c) - 17)
            IO.File.WriteAllLines(szFile, mBuffer.ToArray())
        ElseIf szCommand.StartsWith("FW_CloseStimulus") Then
            mBuffer = Nothing
        ElseIf szCommand.StartsWith("FW_Plot") Or szCommand.StartsWith("Plot") Then
            ' a plot is only printed
        ElseIf Not IsNothing(mBuffer) Then
            mBuffer.Add(szCommand)
        End If
        Return ""
    End Function

End Class
