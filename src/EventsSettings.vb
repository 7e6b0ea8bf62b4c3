''' <summary>
''' The callbacks that Events.OnLoad hands to frmSettings: they set the slots of each experiment
''' type and copy the values now set into Config.
''' </summary>
Module EventsSettings

    ''' <summary>
    ''' Sets the constants and variables for experiment type lType.
    ''' </summary>
    Public Sub OnExpTypeChange(ByVal lType As Integer)
        Dim szNames() As String = {"ITD Env Start", "Step Size Begin", "Step Size Factor", "Step Size End", "Number Down", "Max ITD", "Max Turnarounds", "Turnarounds For Threshold", "Number Interleaved"}
        Dim szUnits() As String = {"µs", "µs", "", "µs", "", "µs", "", "", ""}
        Dim varDefaults() As Object = {400, 80, 0.5, 10, 2, 500, 6, 4, 1}

        ' Constants 3..11: the adaptive parameters of type 1, hidden for the other types
        For i As Integer = 3 To 11
            With gconstExp(i)
                If lType = 1 Then
                    If .szName <> szNames(i - 3) Then
                        .szName = szNames(i - 3)
                        .szDescription = szNames(i - 3) & " of the adaptive procedure."
                        .szUnit = szUnits(i - 3)
                        .varDefault = varDefaults(i - 3)
                        .szValue = TStr(.varDefault)
                    End If
                    .Flags = VariableFlags.vfNumeric
                Else
                    .Flags = VariableFlags.vfHidden
                End If
            End With
        Next

        ' Variable 5: Order for types 0 and 1, Channel for type 2
        With gvarExp(5)
            If lType = 2 And .szName <> "Channel" Then
                .szName = "Channel"
                .szDescription = "Sets the channel of the item (0: left, 1: right, 2: both)."
                .szUnit = "0: left, 1: right, 2: both"
                .szDefault = "0;1;2"
                .szValue = .szDefault
            ElseIf lType <> 2 And .szName <> "Order" Then
                .szName = "Order"
                .szDescription = "Sets the position of the active stimulus." & vbCrLf & "(0: first stimulus is active, second stimulus is reference)"
                .szUnit = "0;1"
                .szDefault = "0;1"
                .szValue = .szDefault
            End If
        End With

        ' Variables a type does not use: ITDenv and Order (type 1), ITDfs and ITDenv (type 2)
        For i As Integer = 3 To 5
            With gvarExp(i)
                If (lType = 1 And i >= 4) Or (lType = 2 And i <= 4) Then
                    .Flags = .Flags Or VariableFlags.vfHidden
                Else
                    .Flags = .Flags And Not VariableFlags.vfHidden
                End If
            End With
        Next
    End Sub

    Public Sub OnLoad()
        OnExpTypeChange(INISettings.glExpType)
    End Sub

    ''' <summary>
    ''' Copies the values now set into Config.
    ''' </summary>
    Public Sub OnSet()
        Config.gPP = ValList(gvarExp(0).szValue)
        Config.gAmpL = ValList(gvarExp(1).szValue)
        Config.gAmpR = ValList(gvarExp(2).szValue)
        Config.gITDfs = ValList(gvarExp(3).szValue)
        Config.gITDenv = ValList(gvarExp(4).szValue)
        If INISettings.glExpType = 2 Then
            Config.gChannel = ValList(gvarExp(5).szValue)
        Else
            Config.gOrder = ValList(gvarExp(5).szValue)
        End If
        Config.gslope = ValList(gvarExp(6).szValue)
        Config.gOffTime = ValList(gvarExp(7).szValue)

        Config.glTrapNumber = Val(gconstExp(0).szValue)
        Config.gsTrapInterval = Val(gconstExp(1).szValue)
        Config.gszAmpFileName = gconstExp(2).szValue & ""

        Config.gsITDenvStart = Val(gconstExp(3).szValue)
        Config.gsStepSizeBegin = Val(gconstExp(4).szValue)
        Config.gsStepSizeFactor = Val(gconstExp(5).szValue)
        Config.gsStepSizeEnd = Val(gconstExp(6).szValue)
        Config.glNrdownMethod = Val(gconstExp(7).szValue)
        Config.gsMaxITD = Val(gconstExp(8).szValue)
        Config.gsMaxNrta = Val(gconstExp(9).szValue)
        Config.gsNrtaCalc = Val(gconstExp(10).szValue)
        Config.gsNumberInterleaved = Val(gconstExp(11).szValue)

        If GetUbound(Config.gITDfs) >= 0 Then Config.gsITDfs = Config.gITDfs(0) Else Config.gsITDfs = 0
    End Sub

    Public Sub OnChange()
        OnSet()
    End Sub

    ''' <summary>
    ''' A ";"-separated entry as numbers; Nothing when the entry is empty.
    ''' </summary>
    Private Function ValList(ByVal szValue As String) As Double()
        Dim szParts() As String
        Dim dValues() As Double
        If Len(Trim(szValue)) = 0 Then Return Nothing
        szParts = Split(szValue, ";")
        ReDim dValues(UBound(szParts))
        For i As Integer = 0 To UBound(szParts)
            dValues(i) = Val(szParts(i))
        Next
        Return dValues
    End Function

End Module
