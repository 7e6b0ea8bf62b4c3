''' <summary>
''' General settings, edited in frmSettings. The defaults let the default experiment run.
''' </summary>
Module INISettings

    ''' <summary>
    ''' One entry of an electrode table (index = electrode - 1).
    ''' </summary>
    Public Structure FREQUENCYPARAMETER
        Public lRange As Integer
        Public lPhDur As Integer            ' µs
        Public sTHR As Double
        Public sMCL As Double
        Public sSPLOffset As Double
    End Structure

    ''' <summary>
    ''' glExpType picks the slot layout in EventsSettings.OnExpTypeChange and, in OnSet, whether
    ''' variable 5 fills gChannel (type 2) or gOrder (any other type).
    ''' </summary>
    Public glExpType As Integer = 0
    Public gStimOutput As STIM.GENMODE = STIM.GENMODE.genAcoustical
    Public glSamplingRate As Integer = 48000
    ''' <summary>
    ''' The table entry for this electrode is gfreqParL(glElectrodeL - 1), so 1 reaches index 0.
    ''' </summary>
    Public glElectrodeL As Integer = 1      ' 1-based
    Public glElectrodeR As Integer = 1
    Public glOffsetL As Integer = 1000      ' µs
    Public glOffsetR As Integer = 1000
    Public glRepetition As Integer = 1
    Public glPreStimBreak As Integer = 500  ' ms
    Public glPreStimVisu As Integer = 100
    Public glInterStimBreak As Integer = 300
    Public glPostStimVisu As Integer = 100
    Public gblnExpOnTop As Boolean = False
    Public gblnShowStimulus As Boolean = False
    ''' <summary>
    ''' Each call to DefaultElectrodes builds a new array, so the left and right tables start equal
    ''' but are separate arrays.
    ''' </summary>
    Public gfreqParL() As FREQUENCYPARAMETER = DefaultElectrodes()
    Public gfreqParR() As FREQUENCYPARAMETER = DefaultElectrodes()

    Private Function DefaultElectrodes() As FREQUENCYPARAMETER()
        ' Twelve entries, indices 0..11, cover electrodes 1 to 12.
        Dim arr(11) As FREQUENCYPARAMETER
        For i As Integer = 0 To 11
            arr(i).lRange = 0
            arr(i).lPhDur = 25
            arr(i).sTHR = -100
            arr(i).sMCL = 0
            arr(i).sSPLOffset = 0
        Next
        Return arr
    End Function

End Module
