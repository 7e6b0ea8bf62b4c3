''' <summary>
''' The subject's window: request text, start/next screens, interval markers, response buttons
''' and keys. Inputs are queued and read with GetResponse: 0..AFC-1 a response, 256 start,
''' 257 next, 258 cancel.
''' </summary>
Public Class frmExp
    Inherits Form

    Public Enum EXPFLAGS
        expfNone = 0
    End Enum

    Private lblRequest As Label
    Private lblStatus As Label
    Private lblProgress As Label
    Private pbProgress As ProgressBar
    Private pnlButtons As Panel
    Private cmdStart As Button
    Private cmdNext As Button
    Private lblInterval() As Label
    Private cmdResp() As Button
    ''' <summary>
    ''' Slot indices that have a button, sorted by button number; ArrangeControls places them left
    ''' to right in this order.
    ''' </summary>
    Private lButtonOrder As New List(Of Integer)

    Private lAFCx As Integer
    Private lIFCx As Integer
    Private szNames() As String
    Private lKeys() As Integer
    Private lStartKey As Integer
    Private lNextKey As Integer

    Private blnKeys As Boolean
    Private blnButtons As Boolean
    Private blnStartScreen As Boolean
    Private blnNextScreen As Boolean
    ''' <summary>
    ''' Key and click handlers add codes here; GetResponse takes them out one at a time, oldest
    ''' first, and Init empties the queue so inputs from an earlier run are dropped.
    ''' </summary>
    Private qInput As New Queue(Of Integer)

    Public Sub New()
        ' The arrays start empty rather than Nothing, so the For Each loops in ClearScreen,
        ' ResetHighlight, SetButtons and ArrangeControls do nothing before Init runs.
        ReDim lblInterval(-1)
        ReDim cmdResp(-1)
        ReDim szNames(-1)
        ReDim lKeys(-1)
        Me.Text = "Experiment"
        Me.BackColor = Color.White
        ' KeyPreview sends keys to OnKeyDown first, even when a button has the focus.
        Me.KeyPreview = True
        Me.StartPosition = FormStartPosition.Manual
        Me.Size = New Size(800, 600)

        lblRequest = New Label With {.Dock = DockStyle.Top, .Height = 80, .TextAlign = ContentAlignment.MiddleCenter,
                                     .Font = New Font("Arial", 20, FontStyle.Bold)}

        Dim pnlProgress As New Panel With {.Dock = DockStyle.Bottom, .Height = 28}
        pbProgress = New ProgressBar With {.Dock = DockStyle.Fill, .Minimum = 0, .Maximum = 100}
        lblProgress = New Label With {.Dock = DockStyle.Right, .Width = 200, .TextAlign = ContentAlignment.MiddleCenter}
        pnlProgress.Controls.Add(pbProgress)
        pnlProgress.Controls.Add(lblProgress)

        pnlButtons = New Panel With {.Dock = DockStyle.Bottom, .Height = 90}
        ' Positions are computed from the panel's width and the status label's bounds, so both
        ' Resize events run ArrangeControls again.
        AddHandler pnlButtons.Resize, AddressOf OnLayoutChanged

        lblStatus = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                    .Font = New Font("Arial", 36, FontStyle.Bold)}

        cmdStart = New Button With {.Text = "Start", .Size = New Size(160, 50), .Visible = False, .TabStop = False,
                                    .Font = New Font("Arial", 16), .BackColor = SystemColors.Control}
        AddHandler cmdStart.Click, AddressOf cmdStart_Click
        cmdNext = New Button With {.Text = "Weiter", .Size = New Size(160, 50), .Visible = False, .TabStop = False,
                                   .Font = New Font("Arial", 16), .BackColor = SystemColors.Control}
        AddHandler cmdNext.Click, AddressOf cmdNext_Click

        ' The status label fills the rest; buttons and markers lie on top of it
        Me.Controls.Add(cmdStart)
        Me.Controls.Add(cmdNext)
        Me.Controls.Add(lblStatus)
        Me.Controls.Add(pnlButtons)
        Me.Controls.Add(pnlProgress)
        ' Added last, so it is docked first and takes the top; the two panels then take the
        ' bottom, and lblStatus, added before them, fills the rest.
        Me.Controls.Add(lblRequest)
        cmdStart.BringToFront()
        cmdNext.BringToFront()
        AddHandler lblStatus.Resize, AddressOf OnLayoutChanged
    End Sub

    ' lMode is an EXPMODE value (FWintern is not Public, so the type cannot appear here)
    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, ByVal lFlags As EXPFLAGS) As String
        ' A count below 1 is rejected before anything changes, so the previous setup stays in
        ' place.
        If lAFC < 1 Then Return "Invalid number of responses (AFC): " & TStr(lAFC)

        lAFCx = lAFC
        lIFCx = lIFC
        qInput.Clear()
        blnKeys = False
        blnButtons = False
        ReDim szNames(lAFC - 1)
        ReDim lKeys(lAFC - 1)
        lStartKey = 0
        lNextKey = 0

        ' Response buttons are made by SetResponseButtons
        For Each cmd As Button In cmdResp
            ' Slots that SetResponseButtons skipped are Nothing, which is why each entry is
            ' checked before it is disposed.
            If Not cmd Is Nothing Then pnlButtons.Controls.Remove(cmd) : cmd.Dispose()
        Next
        ' The new slots stay Nothing until SetResponseButtons runs, and lButtonOrder is emptied so
        ' ArrangeControls cannot reach the disposed buttons.
        ReDim cmdResp(lAFC - 1)
        lButtonOrder.Clear()

        ' Interval markers "1", "2", ...
        For Each lbl As Label In lblInterval
            Me.Controls.Remove(lbl) : lbl.Dispose()
        Next
        ' lIFC of 0 or less gives ReDim(-1), an empty array with no markers; lIFC 2 gives markers
        ' "1" and "2".
        ReDim lblInterval(Math.Max(lIFC, 0) - 1)
        For lX As Integer = 0 To lblInterval.Length - 1
            lblInterval(lX) = New Label With {.Text = TStr(lX + 1), .Size = New Size(80, 80), .Visible = False,
                                              .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.White,
                                              .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Arial", 28, FontStyle.Bold)}
            Me.Controls.Add(lblInterval(lX))
            ' The markers lie over lblStatus, which covers the same area, so they are brought to
            ' the front.
            lblInterval(lX).BringToFront()
        Next

        ClearScreen()
        ArrangeControls()
        Return ""
    End Function

    Public Sub SetResponseNames(ByVal szN() As String, ByVal a As Object, ByVal b As Object, ByVal c As Object)
        For lX As Integer = 0 To szNames.Length - 1
            ' A missing or short name list falls back to 1-based numbers; with AFC 3 and two
            ' names, the third slot is called "3". Existing buttons are renamed here, and new ones
            ' take their text from szNames.
            If Not szN Is Nothing AndAlso lX <= UBound(szN) Then szNames(lX) = szN(lX) Else szNames(lX) = TStr(lX + 1)
            If Not cmdResp(lX) Is Nothing Then cmdResp(lX).Text = szNames(lX)
        Next
    End Sub

    Public Sub SetResponseButtons(ByVal lButtons() As Integer, ByVal a As Integer, ByVal b As Integer)
        Dim lOrder As New List(Of Integer)
        For lX As Integer = 0 To cmdResp.Length - 1
            If Not cmdResp(lX) Is Nothing Then pnlButtons.Controls.Remove(cmdResp(lX)) : cmdResp(lX).Dispose() : cmdResp(lX) = Nothing
            ' A slot gets a button only when its entry is nonzero, and the entry sets its
            ' position. For example {2,0,1} keeps slots 0 and 2; sorting gives {2,0}, so slot 2 is
            ' leftmost and slot 1 has no button.
            If Not lButtons Is Nothing AndAlso lX <= UBound(lButtons) AndAlso lButtons(lX) <> 0 Then lOrder.Add(lX)
        Next
        ' Ascending order of the button numbers
        lOrder = lOrder.OrderBy(Function(lR) lButtons(lR)).ToList()
        For Each lR As Integer In lOrder
            ' Tag holds the slot index that cmdResp_Click queues, and Enabled follows the current
            ' response state so new buttons match the old ones.
            cmdResp(lR) = New Button With {.Text = szNames(lR), .Tag = lR, .Size = New Size(160, 60), .TabStop = False,
                                           .Font = New Font("Arial", 16), .Enabled = blnButtons, .BackColor = SystemColors.Control}
            AddHandler cmdResp(lR).Click, AddressOf cmdResp_Click
            pnlButtons.Controls.Add(cmdResp(lR))
        Next
        lButtonOrder = lOrder
        ArrangeControls()
    End Sub

    Public Sub SetResponseKeys(ByVal lK() As Integer, ByVal lStart As Integer, ByVal lNext As Integer)
        For lX As Integer = 0 To lKeys.Length - 1
            ' Slots beyond lK get key 0, which OnKeyDown never matches.
            If Not lK Is Nothing AndAlso lX <= UBound(lK) Then lKeys(lX) = lK(lX) Else lKeys(lX) = 0
        Next
        lStartKey = lStart
        lNextKey = lNext
    End Sub

    Public Sub SetRequestText(ByVal sz As String, ByVal col As Color)
        lblRequest.Text = sz
        lblRequest.ForeColor = col
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        ' A zero or negative size is ignored and the window keeps its bounds.
        If lWidth <= 0 Or lHeight <= 0 Then Exit Sub
        Me.Bounds = New Rectangle(lLeft, lTop, lWidth, lHeight)
        ArrangeControls()
    End Sub

    Public Sub SetProgress(ByVal sPercent As Double, ByVal sz As String)
        ' The value is clamped because the bar throws outside 0..100; 120 shows as 100.
        pbProgress.Value = CInt(Math.Max(0, Math.Min(100, sPercent)))
        lblProgress.Text = sz
    End Sub

    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        ClearScreen()
        Me.TopMost = blnOnTop
    End Sub

    Public Sub ShowStartScreen()
        ClearScreen()
        lblStatus.ForeColor = Color.Black
        lblStatus.Text = "Zum Starten bitte Start drücken"
        blnStartScreen = True
        cmdStart.Visible = True
        ArrangeControls()
    End Sub

    Public Sub EnableResponse(ByVal blnBtn As Boolean)
        ' Keys are accepted in either case; buttons only when blnBtn is True.
        blnKeys = True
        SetButtons(blnBtn)
    End Sub

    Public Sub DisableResponse()
        blnKeys = False
        SetButtons(False)
    End Sub

    Public Sub GetResponse(ByRef iResp As Integer)
        ' When the queue is empty, iResp is left unchanged, so the caller must preset it to a
        ' value that no input produces.
        If qInput.Count > 0 Then iResp = qInput.Dequeue()
    End Sub

    ' lInterval 0 or 1 is marked as playing; 256 = none marked. Replaces a start or next screen.
    Public Sub ShowStimScreen(ByVal lInterval As Integer, ByVal lFlags As Integer)
        ' This also clears the start and next flags, so the Start and Next keys stop acting.
        HideStartNext()
        lblStatus.Text = ""
        ResetHighlight()
        For lX As Integer = 0 To lblInterval.Length - 1
            ' 256 matches no marker index, so every marker is shown white.
            lblInterval(lX).BackColor = If(lX = lInterval, Color.Yellow, Color.White)
            lblInterval(lX).Visible = True
        Next
        ' Refresh paints at once, before the caller goes on to play the stimulus.
        Me.Refresh()
    End Sub

    Public Sub ShowNextScreen(ByVal sz As String, ByVal col As Color)
        HideStartNext()
        lblStatus.ForeColor = col
        lblStatus.Text = sz
        blnNextScreen = True
        cmdNext.Visible = True
        ArrangeControls()
        Me.Refresh()
    End Sub

    Public Sub ShowHighlightedItem(ByVal lResponse As Integer, ByVal col As Color)
        ' A slot with a button colours that button; otherwise the index is taken as a marker. With
        ' two markers and no button for slot 1, lResponse 1 colours marker "2".
        If lResponse >= 0 And lResponse < cmdResp.Length AndAlso Not cmdResp(lResponse) Is Nothing Then
            cmdResp(lResponse).BackColor = col
        ElseIf lResponse >= 0 And lResponse < lblInterval.Length Then
            lblInterval(lResponse).BackColor = col
            lblInterval(lResponse).Visible = True
        End If
    End Sub

    ' Input handling
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Dim lKey As Integer = CInt(e.KeyCode)
        Dim blnUsed As Boolean = True

        ' Escape cancels in every state.
        If e.KeyCode = Keys.Escape Then
            QueueCancel()
        ElseIf blnStartScreen And lKey = lStartKey And lStartKey <> 0 Then
            DoStart()
        ElseIf blnNextScreen And lKey = lNextKey And lNextKey <> 0 Then
            DoNext()
        Else
            blnUsed = False
            If blnKeys And lKey <> 0 Then
                ' When two slots share a key, the lower slot wins.
                For lX As Integer = 0 To Math.Min(lKeys.Length, lAFCx) - 1
                    If lKeys(lX) = lKey Then qInput.Enqueue(lX) : blnUsed = True : Exit For
                Next
            End If
        End If
        ' Keep known keys away from a focused button (Space would click it)
        If blnUsed Or lKey = lStartKey Or lKey = lNextKey Or Array.IndexOf(lKeys, lKey) >= 0 Then
            ' SuppressKeyPress also stops the KeyPress and KeyUp events for this key.
            e.Handled = True
            e.SuppressKeyPress = True
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Only the user closing the window queues a cancel; closing it from code does not.
        If e.CloseReason = CloseReason.UserClosing Then QueueCancel()
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub QueueCancel()
        qInput.Enqueue(258)
        ' Setting gblnCancel also ends any WaitHP loop that is running.
        gblnCancel = True
    End Sub

    Private Sub DoStart()
        qInput.Enqueue(256)
        ' The flag is cleared so a second press of the key or button does not queue 256 again.
        blnStartScreen = False
        cmdStart.Visible = False
        lblStatus.Text = ""
    End Sub

    Private Sub DoNext()
        qInput.Enqueue(257)
        blnNextScreen = False
        cmdNext.Visible = False
        lblStatus.Text = ""
    End Sub

    Private Sub cmdStart_Click(ByVal sender As Object, ByVal e As EventArgs)
        If blnStartScreen Then DoStart()
        ' Removing the focus keeps Space or Enter from clicking the button again.
        Me.ActiveControl = Nothing
    End Sub

    Private Sub cmdNext_Click(ByVal sender As Object, ByVal e As EventArgs)
        If blnNextScreen Then DoNext()
        Me.ActiveControl = Nothing
    End Sub

    Private Sub cmdResp_Click(ByVal sender As Object, ByVal e As EventArgs)
        If blnButtons Then qInput.Enqueue(CInt(CType(sender, Button).Tag))
        Me.ActiveControl = Nothing
    End Sub

    ' Screen helpers
    Private Sub ClearScreen()
        HideStartNext()
        lblStatus.Text = ""
        ResetHighlight()
        For Each lbl As Label In lblInterval
            lbl.Visible = False
        Next
    End Sub

    Private Sub HideStartNext()
        blnStartScreen = False
        blnNextScreen = False
        cmdStart.Visible = False
        cmdNext.Visible = False
    End Sub

    Private Sub ResetHighlight()
        For Each cmd As Button In cmdResp
            If Not cmd Is Nothing Then cmd.BackColor = SystemColors.Control
        Next
        For Each lbl As Label In lblInterval
            lbl.BackColor = Color.White
        Next
    End Sub

    Private Sub SetButtons(ByVal blnOn As Boolean)
        blnButtons = blnOn
        For Each cmd As Button In cmdResp
            If Not cmd Is Nothing Then cmd.Enabled = blnOn
        Next
    End Sub

    Private Sub OnLayoutChanged(ByVal sender As Object, ByVal e As EventArgs)
        ArrangeControls()
    End Sub

    ' Centres the markers and the Start/Next button in the status area and the response buttons in their row
    Private Sub ArrangeControls()
        Dim rc As Rectangle = lblStatus.Bounds
        Dim lX As Integer
        ' Markers are 80 wide and placed 100 apart, so n markers span n*100-20; two span 180,
        ' centred. With no markers the loop does not run.
        Dim lW As Integer = lblInterval.Length * 100 - 20
        For lX = 0 To lblInterval.Length - 1
            lblInterval(lX).Location = New Point(rc.Left + (rc.Width - lW) \ 2 + lX * 100, rc.Top + 10)
        Next
        ' Start and Next share one spot at the bottom of the status area; only one of them is
        ' shown at a time.
        cmdStart.Location = New Point(rc.Left + (rc.Width - cmdStart.Width) \ 2, rc.Bottom - cmdStart.Height - 10)
        cmdNext.Location = cmdStart.Location

        ' Buttons are 160 wide and placed 180 apart; three span 520, centred across the panel, and
        ' in the 90-high row their top is (90-60)\2 = 15.
        lW = lButtonOrder.Count * 180 - 20
        For lX = 0 To lButtonOrder.Count - 1
            cmdResp(lButtonOrder(lX)).Location = New Point((pnlButtons.Width - lW) \ 2 + lX * 180, (pnlButtons.Height - 60) \ 2)
        Next
    End Sub

End Class
