''' <summary>
''' The experiment's own values, filled from the settings by EventsSettings.OnSet. A list is
''' Nothing when its entry is empty.
''' </summary>
Module Config

    ' Stimulus types used by create.vb; the same numbers as the experiment types.
    Public Const MIDLinitINT As Integer = 0
    Public Const MIDLinitWS As Integer = 1
    Public Const MIDLinitPT As Integer = 2

    ' Variables
    Public gPP() As Double
    Public gAmpL() As Double
    Public gAmpR() As Double
    Public gITDfs() As Double
    Public gITDenv() As Double
    Public gOrder() As Double
    Public gslope() As Double
    Public gOffTime() As Double
    Public gChannel() As Double

    ' Constants
    Public glTrapNumber As Integer
    Public gsTrapInterval As Double
    Public gszAmpFileName As String = ""
    Public gsITDfs As Double

    ' Adaptive procedure (type 1)
    Public gsITDenvStart As Double
    Public gsStepSizeBegin As Double
    Public gsStepSizeFactor As Double
    Public gsStepSizeEnd As Double
    Public glNrdownMethod As Integer
    Public gsMaxITD As Double
    Public gsMaxNrta As Double
    Public gsNrtaCalc As Double
    Public gsNumberInterleaved As Double

    Public gblnSilenceCreated As Boolean

End Module
