''' <summary>
''' Stimulus files, made by the numeric engine, and stimulation through the device. All stimulus
''' files lie in one folder, "stimuli" in the working directory; names carry no path.
''' </summary>
Module STIM

    Public Enum GENMODE
        genAcoustical = 0
        genElectrical = 1
    End Enum

    Public Enum CHANNEL
        chLeft = 0
        chRight = 1
    End Enum

    Public Enum ISRSTATUS
        isrIdle = 0
        isrCreating = 1
        isrpreview = 2
    End Enum

    ''' <summary>
    ''' The stimulus record of one side.
    ''' </summary>
    Public Structure STIMULUSFILE
        Public szStimFile As String
        Public freqPar() As INISettings.FREQUENCYPARAMETER
        Public sTimeBase As Double          ' µs per sample
    End Structure

    Public gstLeft As STIMULUSFILE
    Public gstRight As STIMULUSFILE

    Private mEngine As Object
    Private mDevice As New StimDevice
    Private mszBufferFile As String = ""

    Public ReadOnly Property StimFolder() As String
        Get
            Dim szFolder As String = IO.Path.Combine(IO.Directory.GetCurrentDirectory(), "stimuli")
            If Not IO.Directory.Exists(szFolder) Then IO.Directory.CreateDirectory(szFolder)
            Return szFolder
        End Get
    End Property

    ''' <summary>
    ''' Runs a command in the numeric engine; returns the engine's error text or "".
    ''' </summary>
    Public Function Matlab(ByVal szCommand As String) As String
        Try
            If IsNothing(mEngine) Then mEngine = CreateObject("Matlab.Application")
            Return mEngine.Execute(szCommand) & ""
        Catch ex As Exception
            Return "Numeric engine: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Opens the stimulus buffer for st; its time base follows the sampling rate.
    ''' </summary>
    Public Function NewStimulus(ByRef st As STIMULUSFILE) As String
        st.sTimeBase = 1000000.0 / INISettings.glSamplingRate
        mszBufferFile = st.szStimFile
        Return Matlab("FW_NewStimulus(" & TStr(st.sTimeBase) & ");")
    End Function

    ''' <summary>
    ''' Sends one stimulus function call with its arguments to the open buffer.
    ''' </summary>
    Public Function MatlabStimulus(ByVal szFunction As String, ByVal ParamArray args() As Object) As String
        Dim szArgs(UBound(args)) As String
        For i As Integer = 0 To UBound(args)
            szArgs(i) = TStr(args(i))
        Next
        Return Matlab(szFunction & "(" & Join(szArgs, ", ") & ");")
    End Function

    ''' <summary>
    ''' Writes the buffer to its file in the stimulus folder, and plots it when blnShow.
    ''' </summary>
    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String
        Dim szErr As String
        szErr = Matlab("FW_SaveStimulus('" & IO.Path.Combine(StimFolder, mszBufferFile) & "');")
        If Len(szErr) = 0 And blnShow Then szErr = Matlab("FW_PlotStimulus;")
        Return szErr
    End Function

    Public Sub CloseStimulus()
        Matlab("FW_CloseStimulus;")
        mszBufferFile = ""
    End Sub

    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        Return IO.File.Exists(IO.Path.Combine(StimFolder, szName))
    End Function

    Public Function Connect() As String
        Return mDevice.Connect()
    End Function

    Public Sub Disconnect()
        mDevice.Disconnect()
        gblnConnectLeft = False
        gblnConnectRight = False
    End Sub

    ''' <summary>
    ''' Loads both files into the device; an error when a side is not connected or a file is
    ''' missing.
    ''' </summary>
    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, ByVal lLeftPos As Integer, ByVal lRightPos As Integer) As String
        If Not gblnConnectLeft Then Return "Left output not connected."
        If Not gblnConnectRight Then Return "Right output not connected."
        Return mDevice.Load(IO.Path.Combine(StimFolder, szLeft), IO.Path.Combine(StimFolder, szRight))
    End Function

    Public Function StartStimulation() As String
        Return mDevice.Start()
    End Function

    ''' <summary>
    ''' Waits until the device has played the loaded files or lTimeout ms have passed.
    ''' </summary>
    Public Function WaitForReady(ByVal lTimeout As Integer, ByVal lFlags As Integer) As String
        Dim lStart As Long
        Dim lWaited As Integer
        WaitHP(lStart, 0)
        Do Until mDevice.IsReady()
            If lWaited >= lTimeout Then Return "Timeout: the device did not finish within " & TStr(lTimeout) & " ms."
            WaitHP(lStart, 10)
            lWaited = lWaited + 10
        Loop
        Return ""
    End Function

    Public Sub Send(ByVal szAddress As String, ByVal varValue As Object)
        mDevice.Send(szAddress, varValue)
    End Sub

End Module
