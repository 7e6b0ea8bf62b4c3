''' <summary>
''' Test helpers: the program's start without its message loop, and message boxes closed from a
''' Windows Forms timer.
''' </summary>
Module TestSupport

    Public ReadOnly Property Forms() As ExpSuite.My.MyProject.MyForms
        Get
            Return ExpSuite.My.MyProject.Forms
        End Get
    End Property

    ''' <summary>
    ''' As Sub Main: Events.OnLoad and the defaults through OnSet; then the settings window is
    ''' opened and closed once, which applies the type's slots (OnLoad) and Config (OnSet).
    ''' </summary>
    Public Sub StartProgram(ByVal lType As Integer)
        INISettings.glExpType = lType
        INISettings.glRepetition = 1
        INISettings.glPreStimBreak = 0
        INISettings.glPreStimVisu = 0
        INISettings.glInterStimBreak = 0
        INISettings.glPostStimVisu = 0
        FWintern.gblnCancel = False
        ExpSuite.Events.OnLoad()
        Forms.frmSettings.SetDefaults()
        Forms.frmSettings.Show()
        Forms.frmSettings.Close()
    End Sub

    ''' <summary>
    ''' Sets a variable as an edit in the settings window does.
    ''' </summary>
    Public Sub SetVariable(ByVal lIndex As Integer, ByVal szValue As String)
        FWintern.gvarExp(lIndex).szValue = szValue
        EventsSettings.OnChange()
    End Sub

    Public Sub SetConstant(ByVal lIndex As Integer, ByVal szValue As String)
        FWintern.gconstExp(lIndex).szValue = szValue
        EventsSettings.OnChange()
    End Sub

    ''' <summary>
    ''' Runs job while a timer closes every message box; returns their texts.
    ''' </summary>
    Public Function WithMsgBoxes(ByVal job As Action) As List(Of String)
        Dim szTexts As New List(Of String)
        Dim tmr As New Timer
        tmr.Interval = 30
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                     If frm.GetType().Name = "MessageBoxForm" Then
                                         szTexts.Add(frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm))
                                         frm.Close()
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Try
            job()
        Finally
            tmr.Stop()
            tmr.Dispose()
        End Try
        Return szTexts
    End Function

    Public Function Column(ByVal szName As String) As String()
        Dim szValues(FWintern.ItemList.ItemCount - 1) As String
        For i As Integer = 0 To FWintern.ItemList.ItemCount - 1
            szValues(i) = FWintern.ItemList.Item(i, szName)
        Next
        Return szValues
    End Function

End Module
