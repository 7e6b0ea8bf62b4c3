''' <summary>
''' Framework globals, shared helpers and the program's start.
''' </summary>
Module FWintern

    Public ItemList As New clsItemList

    Public Enum EXPMODE
        expAFC = 0
    End Enum

    ' Per experiment type (index = type)
    Public gszExpTypeNames(2) As String
    Public glExpAFC(2) As Integer
    Public glExpIFC(2) As Integer
    Public glExpMode(2) As EXPMODE
    Public gszExpResponseNames(2) As String
    Public gszExpRequestText(2) As String

    <Flags()> Public Enum VariableFlags
        vfNumeric = 1
        vfNonZero = 2
        vfUnsigned = 4
        vfInteger = 8
        vfFileName = 16
        vfHidden = 32
        vfSeries = 64
        vfSampled = 128
        vfCharMultiple = 256
        vfSigned = 512
        vfMin = 1024
    End Enum

    ''' <summary>
    ''' A constant or variable of the experiment; szValue holds the value now set.
    ''' </summary>
    Public Structure EXPVARIABLE
        Public szName As String
        Public szDescription As String
        Public szUnit As String
        Public Flags As VariableFlags
        Public dMin As Double
        Public dMax As Double
        Public varDefault As Object
        Public szDefault As String
        Public szValue As String
    End Structure

    Public gconstExp() As EXPVARIABLE
    Public gvarExp() As EXPVARIABLE

    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Width As Integer
        Public Height As Integer
    End Structure

    Public gblnCancel As Boolean
    Public gblnConnectLeft As Boolean
    Public gblnConnectRight As Boolean

    Private mTimer As Stopwatch = Stopwatch.StartNew()

    ''' <summary>
    ''' A number as text with "." as decimal separator in any locale.
    ''' </summary>
    Public Function TStr(ByVal varValue As Object) As String
        If IsNothing(varValue) Then Return ""
        If TypeOf varValue Is String Then Return varValue
        Return Convert.ToString(varValue, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function GetUbound(ByVal arr As Array) As Integer
        If IsNothing(arr) Then Return -1
        If arr.Length = 0 Then Return -1
        Return UBound(arr)
    End Function

    Public Function Mean(ByVal arr() As Double) As Double
        Dim dSum As Double
        For Each dValue As Double In arr
            dSum = dSum + dValue
        Next
        Return dSum / arr.Length
    End Function

    ''' <summary>
    ''' Population standard deviation (divided by N).
    ''' </summary>
    Public Function Std(ByVal arr() As Double, ByVal dMean As Double) As Double
        Dim dSum As Double
        For Each dValue As Double In arr
            dSum = dSum + (dValue - dMean) ^ 2
        Next
        Return Math.Sqrt(dSum / arr.Length)
    End Function

    ''' <summary>
    ''' Waits until lTime ms have passed since lStart, then sets lStart to now. True when
    ''' gblnCancel was set meanwhile.
    ''' </summary>
    Public Function WaitHP(ByRef lStart As Long, ByVal lTime As Integer) As Boolean
        Do While mTimer.ElapsedMilliseconds < lStart + lTime
            System.Windows.Forms.Application.DoEvents()
            If gblnCancel Then Exit Do
            Threading.Thread.Sleep(1)
        Loop
        lStart = mTimer.ElapsedMilliseconds
        Return gblnCancel
    End Function

    Public Sub Main()
        Events.OnLoad()
        frmSettings.SetDefaults()
        Application.Run(frmMain)
    End Sub

End Module
