''' <summary>
''' The parameters of one stimulus as create.vb compiles them (times in time-base ticks).
''' </summary>
Public Class clsSTIMULUS
    Public lElectrode As Integer
    Public sAmp As Double
    Public lRange As Integer
    Public lPhDur As Integer
    Public lPulsePeriod As Integer
End Class
