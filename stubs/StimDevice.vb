' Stand-in for the stimulation device and acoustic player (hardware that is not to be had here):
' it connects, loads two stimulus files that must exist, starts, reports ready at once, and
' prints each file pair it plays and each volume command to the console.
Public Class StimDevice

    Private mblnConnected As Boolean
    Private mszLeft As String = ""
    Private mszRight As String = ""

    Public Function Connect() As String
        mblnConnected = True
        Console.WriteLine("Device: connected")
        Return ""
    End Function

    Public Sub Disconnect()
        mblnConnected = False
        mszLeft = ""
        mszRight = ""
        Console.WriteLine("Device: disconnected")
    End Sub

    Public Function Load(ByVal szLeft As String, ByVal szRight As String) As String
        If Not mblnConnected Then Return "Device not connected."
        If Not IO.File.Exists(szLeft) Then Return "Stimulus file not found: " & IO.Path.GetFileName(szLeft)
        If Not IO.File.Exists(szRight) Then Return "Stimulus file not found: " & IO.Path.GetFileName(szRight)
        mszLeft = szLeft
        mszRight = szRight
        Return ""
    End Function

    Public Function Start() As String
        If Len(mszLeft) = 0 Then Return "No stimulus loaded."
        Console.WriteLine("Device: playing L=" & IO.Path.GetFileName(mszLeft) & " R=" & IO.Path.GetFileName(mszRight))
        Return ""
    End Function

    Public Function IsReady() As Boolean
        Return True
    End Function

    Public Sub Send(ByVal szAddress As String, ByVal varValue As Object)
        Console.WriteLine("Device: " & szAddress & " " & TStr(varValue))
    End Sub

End Class
