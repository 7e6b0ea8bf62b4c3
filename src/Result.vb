' Turns the rows of the shared item list FWintern.ItemList into summaries for the user, chosen by
' Execute from the requested index and the experiment type in INISettings.glExpType. Three report
' routines group rows whose stimulus parameters match into records of the private Item structure.
' They accumulate counts or value lists per group, then fill a new frmResult's ResultList with one
' row per group and show the form. ResponseDistribution instead counts responses into a message
' box, and ShowAdaptiveProcedure sends each selected row's columns to STIM.Matlab, one figure per
' row. The routines show run-time errors in their own message boxes, and the longer loops yield
' with DoEvents so the global gblnCancel can stop them.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Module Result

    ''' <summary>
    ''' Dispatches on two keys: lIndex selects the report slot and glExpType picks which report
    ''' fills it. Index 0 maps types 0, 1 and 2 to the percent-correct table, the adaptive plots and
    ''' the mean-amplitude table. Index 1 maps type 0 to the response count and type 1 to the
    ''' threshold table. A known index paired with an unlisted type matches no inner Case and does
    ''' nothing; only an index other than 0 or 1 shows the message box. lIndex is ByRef but only
    ''' read.
    ''' </summary>
    Public Sub Execute(ByRef lIndex As Integer)

        Select Case lIndex
            Case 0
                Select Case INISettings.glExpType
                    Case 0
                        '---ADAPTIVE ITD ENV---
                        ShowAverageResults()
                    Case 1
                        '---ADAPTIVE ITD ENV ROVE---
                        ShowAdaptiveProcedure()
                    Case 2
                        ShowMeanAmps()
                End Select
            Case 1
                Select Case INISettings.glExpType
                    Case 1
                        ShowResults()
                    Case 0
                        '---ADAPTIVE ITD ENV---
                        ResponseDistribution()
                End Select

            Case Else
                MsgBox("Execute #" & lIndex & " not provided", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Result: Execute")
        End Select

    End Sub

    ''' <summary>
    ''' Counts the RESPONSE column of every row into two bins, 0 shown as Left and 1 as Right, and
    ''' reports each bin's count and share of the valid total in one message box. Empty cells are
    ''' skipped before conversion and values are rounded by CInt, so "0.7" counts as Right, while
    ''' "2" or "-1" fall outside 0..1 and are ignored.
    ''' </summary>
    Private Sub ResponseDistribution()

        '<EhHeader>
        On Error GoTo ResponseDistribution_Err
        '</EhHeader>

        Dim lTotal As Integer
        ' Index 0 holds the Left count and index 1 the Right count; the range check before the
        ' increment keeps lResp inside these two slots.
        Dim lSum(1) As Integer
        Dim lResp As Integer
        Dim lCounter As Integer
        Dim iitem As clsItemList

        iitem = FWintern.ItemList

        For lCounter = 0 To FWintern.ItemList.ItemCount - 1
            If iitem.item(lCounter, "RESPONSE") <> "" Then
                lResp = CInt(Val(iitem.item(lCounter, "RESPONSE")))
                If (lResp > -1) And (lResp < 2) Then
                    lSum(lResp) = lSum(lResp) + 1
                    lTotal = lTotal + 1
                End If
            End If
        Next lCounter

        ' Guards the percentage division below: with no valid response lTotal is 0 and only a
        ' notice is shown.
        If lTotal < 1 Then
            MsgBox("Couldn't find any valid response.")

        Else
            ' Each share is formatted with one decimal and a locale comma is replaced by a dot;
            ' for example 3 Left and 1 Right give 75.0% and 25.0% with Total 4.
            MsgBox("Left:" & Chr(9) & lSum(0) & " items   " & Replace(VB6.Format(lSum(0) / lTotal * 100, "0.0"), ",", ".") & "%" & vbCrLf & _
                "Right:" & Chr(9) & lSum(1) & " items   " & Replace(VB6.Format(lSum(1) / lTotal * 100, "0.0"), ",", ".") & "%" & _
                vbCrLf & vbCrLf & "Total: " & Chr(9) & lTotal & " items", MsgBoxStyle.OkOnly, "Distribution of Responses")
        End If

        iitem = Nothing

        '<EhFooter>
        Exit Sub

' Any run-time error in the counting loop jumps here, so no distribution is shown, only the error
' text.
ResponseDistribution_Err:
        MsgBox(Err.Description & vbCrLf & _
               "in ExpSuite.Result.Results_ResponseDistribution " & _
               "at line " & Erl(), _
               MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Modul Result - Error")
        '</EhFooter>
    End Sub


    ''' <summary>
    ''' Plots one figure per selected row by reading eight columns, wrapping each in square
    ''' brackets, and passing them in fixed order as the arguments of a PlotAdaptiveProcedure
    ''' command to STIM.Matlab. A non-empty string returned by that call is treated as an error
    ''' message. Control leaves through the labels at the end: ExitSub after a full run, ERR_ to
    ''' show a message, CANCEL_ after the user cancels or declines.
    ''' </summary>
    Public Sub ShowAdaptiveProcedure()

        '<EhHeader>
        On Error GoTo ShowAdaptiveProcedure_Err
        '</EhHeader>

        Dim lFirstItem As Integer
        Dim lLastItem As Integer
        Dim lCounter As Integer
        Dim strInfo As String
        Dim strCorr As String
        Dim strITD As String
        Dim strTHR As String
        Dim strStd As String
        Dim strSlope As String
        Dim strOffTime As String
        Dim strAmp As String
        Dim strAll As String

        strInfo = ""
        lFirstItem = FWintern.ItemList.SelectedItemFirst
        lLastItem = FWintern.ItemList.SelectedItemLast

        ' Both selection bounds negative means nothing is selected; strInfo is set so the ERR_
        ' block shows it.
        If lFirstItem < 0 And lLastItem < 0 Then
            strInfo = "No item selected!"
            GoTo ERR_
        End If

        ' The prompt appears from eleven rows on: a selection from row 2 to row 12 gives a
        ' difference of 10 and asks about 11 figures, and choosing Cancel skips all plotting.
        If lLastItem - lFirstItem >= 10 Then
            If MsgBox("You selected many items! Do you want to create " & TStr(lLastItem - lFirstItem + 1) & " figures?", _
                      MsgBoxStyle.Question + MsgBoxStyle.OkCancel, "Many figures will be plotted") = MsgBoxResult.Cancel Then
                GoTo CANCEL_
            End If
        End If

        With FWintern.ItemList
            For lCounter = lFirstItem To lLastItem
                strAll = .item(lCounter, "All ITDs")
                strITD = .item(lCounter, "ITD for calc")
                strCorr = .item(lCounter, "Correct")
                strTHR = .item(lCounter, "THR")
                strStd = .item(lCounter, "Std")
                strSlope = .item(lCounter, "Slope")
                strOffTime = .item(lCounter, "Off Time")
                strAmp = .item(lCounter, "Amp L")

                ' The brackets make each cell's text an array literal in the command, so a cell
                ' holding "1 2 3" becomes [1 2 3] and an empty cell becomes [] instead of leaving
                ' a gap between commas.
                strAll = "[" & strAll & "]"
                strITD = "[" & strITD & "]"
                strCorr = "[" & strCorr & "]"
                strTHR = "[" & strTHR & "]"
                strStd = "[" & strStd & "]"
                strSlope = "[" & strSlope & "]"
                strOffTime = "[" & strOffTime & "]"
                strAmp = "[" & strAmp & "]"

                ' Yielding before and after each plot lets the form process pending events,
                ' including whatever sets gblnCancel, so cancelling takes effect between figures.
                System.Windows.Forms.Application.DoEvents()
                If gblnCancel = True Then GoTo CANCEL_
                strInfo = STIM.Matlab("PlotAdaptiveProcedure(" & strAll & "," & strITD & "," & strCorr & "," & strTHR & "," & strStd & "," & strSlope & "," & strOffTime & "," & strAmp & ");")

                ' Stops at the first row whose command returns text; later rows are not plotted.
                If Len(strInfo) Then GoTo ERR_

                System.Windows.Forms.Application.DoEvents()
                If gblnCancel = True Then GoTo CANCEL_

            Next lCounter

        End With

        ' Jumps over the ERR_ and CANCEL_ blocks so a completed run shows no message.
        GoTo ExitSub

ERR_:
        If Len(strInfo) Then
            MsgBox(strInfo, MsgBoxStyle.Critical, "Show Adaptive Procedure")
            GoTo ExitSub
        End If

CANCEL_:
        MsgBox("Show adaptive procedure canceled", MsgBoxStyle.Exclamation, "Show adaptive procedure")

ExitSub:

        '<EhFooter>
        Exit Sub

ShowAdaptiveProcedure_Err:
        MsgBox(Err.Description & vbCrLf & _
               "in ExpSuite.Result.Results_ShowAdaptiveProcedure " & _
               "at line " & Erl(), _
               MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Modul Result - Error")
        '</EhFooter>
    End Sub

    ''' <summary>
    ''' Groups all rows by trap interval, slope, off time, pulse period, channel and trap number,
    ''' and collects both amplitude columns of each row into per-group lists. The table then shows
    ''' each group's mean and standard deviation of those amplitudes rounded to two decimals.
    ''' Amplitudes are left out of the key, so rows differing only in Amp L or Amp R land in the
    ''' same group.
    ''' </summary>
    Public Sub ShowMeanAmps()

        '<EhHeader>
        On Error GoTo ShowMeanAmps_Err
        '</EhHeader>

        Dim p As Item
        Dim List() As Item
        Dim Index As Integer
        Dim ListItem As Integer
        Dim ItemCounter As Integer
        Dim i As Integer
        Dim iitem As clsItemList
        Dim frm As New frmResult

        frm.Init()

        iitem = FWintern.ItemList
        'SEARCH ALL ITEMS FOR CORRECT ITEMS
        '------------------------------------------------------
        With iitem

            ' An empty list returns at once, with no message and no form shown.
            If .ItemCount = 0 Then Exit Sub

            Index = 0

            ' The array is sized for the worst case of one group per row; Index counts the slots
            ' in use and the array is trimmed after the loop.
            ReDim List(.ItemCount - 1)

            For ItemCounter = 0 To .ItemCount - 1
                ' Val reads the leading number of each cell and yields 0 for empty or non-numeric
                ' text, so such cells group together with real zero values.
                p.sTrapInterval = Val(.item(ItemCounter, "TRAP INTERVAL"))
                p.sOffTime = Val(.item(ItemCounter, "OFF TIME"))
                p.sPP = Val(.item(ItemCounter, "PULSE PERIOD"))
                p.sSlope = Val(.item(ItemCounter, "SLOPE"))
                p.sAmpL = Val(.item(ItemCounter, "AMP L"))
                p.sAmpR = Val(.item(ItemCounter, "AMP R"))
                p.lChannel = CInt(Val(.item(ItemCounter, "CHANNEL")))
                p.lTrapNr = CInt(Val(.item(ItemCounter, "TRAP NR")))

                ListItem = 0

                ' Linear search of the groups built so far; on a match Exit For leaves i at the
                ' matching group, which the Else branch below relies on.
                If Index > 0 Then
                    For i = 0 To Index - 1
                        If List(i).sTrapInterval = p.sTrapInterval And _
                           List(i).sSlope = p.sSlope And _
                           List(i).sOffTime = p.sOffTime And _
                           List(i).sPP = p.sPP And _
                           List(i).lChannel = p.lChannel And _
                           List(i).lTrapNr = p.lTrapNr _
                           Then ListItem = 1
                        If ListItem Then Exit For
                    Next i
                End If

                ' A new group starts with lNr = 1 and one-element amplitude lists; lNr always
                ' equals the number of stored amplitudes and so is also the next free list slot.
                If ListItem = 0 Then
                    With List(Index)
                        .sTrapInterval = p.sTrapInterval
                        .sSlope = p.sSlope
                        .sOffTime = p.sOffTime
                        .sAmpL = p.sAmpL
                        .sAmpR = p.sAmpR
                        .lChannel = p.lChannel
                        .lTrapNr = p.lTrapNr
                        .sPP = p.sPP
                        .lNr = 1
                        ReDim .sListAmpL(0)
                        ReDim .sListAmpR(0)
                        .sListAmpL(0) = p.sAmpL
                        .sListAmpR(0) = p.sAmpR
                    End With
                    Index = Index + 1
                Else
                    ' Appends at position lNr and then increments it; three rows with Amp L 10, 12
                    ' and 14 leave sListAmpL {10, 12, 14}, lNr 3 and a mean of 12.
                    With List(i)
                        ReDim Preserve .sListAmpL(.lNr)
                        ReDim Preserve .sListAmpR(.lNr)
                        .sListAmpL(.lNr) = p.sAmpL
                        .sListAmpR(.lNr) = p.sAmpR
                        .lNr = .lNr + 1
                    End With
                End If

            Next ItemCounter
        End With

        If Index = 0 Then
            MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
            frm = Nothing
            Exit Sub
        End If

        ' Trims the unused slots so List holds exactly Index groups.
        ReDim Preserve List(Index - 1)

        With frm.ResultList
            .AddCol("Index", clsItemList.ItemListFlags.ifString)
            .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString)
            .AddCol("Slope", clsItemList.ItemListFlags.ifString)
            .AddCol("Off Time", clsItemList.ItemListFlags.ifString)
            .AddCol("Amp L", clsItemList.ItemListFlags.ifString)
            .AddCol("Amp R", clsItemList.ItemListFlags.ifString)
            .AddCol("Channel", clsItemList.ItemListFlags.ifString)
            .AddCol("Trap Nr", clsItemList.ItemListFlags.ifString)
            .AddCol("Trap Interval", clsItemList.ItemListFlags.ifString)
            .AddCol("Std L", clsItemList.ItemListFlags.ifString)
            .AddCol("Std R", clsItemList.ItemListFlags.ifString)

            ' One result row per group, numbered from 1 in the Index column; the column positions
            ' written below follow the AddCol order above.
            .ItemCount = Index

            For ItemCounter = 0 To Index - 1
                .item(ItemCounter, 0) = TStr(ItemCounter + 1)
                .item(ItemCounter, 1) = TStr(List(ItemCounter).sPP)
                .item(ItemCounter, 2) = TStr(List(ItemCounter).sSlope)
                .item(ItemCounter, 3) = TStr(List(ItemCounter).sOffTime)
                .item(ItemCounter, 4) = TStr(Math.Round(Mean(List(ItemCounter).sListAmpL), 2))
                .item(ItemCounter, 5) = TStr(Math.Round(Mean(List(ItemCounter).sListAmpR), 2))
                .item(ItemCounter, 6) = TStr(List(ItemCounter).lChannel)
                .item(ItemCounter, 7) = TStr(List(ItemCounter).lTrapNr)
                .item(ItemCounter, 8) = TStr(List(ItemCounter).sTrapInterval)
                ' Std receives the group's computed mean together with the list.
                .item(ItemCounter, 9) = TStr(Math.Round(Std(List(ItemCounter).sListAmpL, Mean(List(ItemCounter).sListAmpL)), 2))
                .item(ItemCounter, 10) = TStr(Math.Round(Std(List(ItemCounter).sListAmpR, Mean(List(ItemCounter).sListAmpR)), 2))
            Next ItemCounter

        End With

        frm.Text = "ITD Env, Loudness and Centralisation: Results "
        frm.PostFix = "meanAmps"
        frm.Show()
        frm.SetOptimalColWidth()

        '<EhFooter>
        Exit Sub

ShowMeanAmps_Err:
        MsgBox(Err.Description & vbCrLf & _
               "in ExpSuite.Result.Result.Results_ShowMeanAmps " & _
               "at line " & Erl(), _
               MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Modul Result - Error")
        '</EhFooter>
    End Sub

    ''' <summary>
    ''' Builds a threshold table. Rows are grouped by pulse period, trap number, slope, off time,
    ''' trap interval and both amplitudes. Each row either adds its THR value to its group's list,
    ''' or only counts toward the group's total when THR is not numeric or DESCRIPTION reads "Std
    ''' very high". Only parameters that differ between groups get a column, followed by Mean, Std,
    ''' # Valid and # Total.
    ''' </summary>
    Private Sub ShowResults()
        '<EhHeader>
        On Error GoTo ShowResults_Err
        '</EhHeader>

        Dim Current As Item
        Dim Head As Item
        Dim List() As Item
        Dim Index As Integer
        Dim ListItem As Integer
        Dim ItemCounter As Integer
        Dim i As Integer
        Dim j As Integer
        Dim iitem As clsItemList

        Dim frm As New frmResult

        frm.Init()

        iitem = FWintern.ItemList
        'SEARCH ALL ITEMS FOR CORRECT ITEMS
        '------------------------------------------------------
        With iitem

            If .ItemCount = 0 Then Exit Sub

            Index = 0

            ReDim List(.ItemCount - 1)
            For ItemCounter = 0 To .ItemCount - 1
                ' Current persists across rows and each field is overwritten only when its cell is
                ' numeric, so a blank or text cell keeps the value read from an earlier row and
                ' the row is grouped by that value.
                If IsNumeric(.item(ItemCounter, "PULSE PERIOD")) Then Current.sPP = Val(.item(ItemCounter, "PULSE PERIOD"))
                If IsNumeric(.item(ItemCounter, "SLOPE")) Then Current.sSlope = Val(.item(ItemCounter, "SLOPE"))
                If IsNumeric(.item(ItemCounter, "OFF TIME")) Then Current.sOffTime = Val(.item(ItemCounter, "OFF TIME"))
                If IsNumeric(.item(ItemCounter, "AMP L")) Then Current.sAmpL = Val(.item(ItemCounter, "AMP L"))
                If IsNumeric(.item(ItemCounter, "AMP R")) Then Current.sAmpR = Val(.item(ItemCounter, "AMP R"))
                If IsNumeric(.item(ItemCounter, "TRAP NR")) Then Current.lTrapNr = CInt(Val(.item(ItemCounter, "TRAP NR")))
                If IsNumeric(.item(ItemCounter, "TRAP INTERVAL")) Then Current.sTrapInterval = Val(.item(ItemCounter, "TRAP INTERVAL"))

                ' Valid rows store their THR in sList and count in lNr; all other rows take the
                ' Else branch, which searches by the same key but only raises lNrTotal.
                If IsNumeric(.item(ItemCounter, "THR")) And .item(ItemCounter, "DESCRIPTION") <> "Std very high" Then
                    Current.sTHR = Val(.item(ItemCounter, "THR"))

                    ListItem = 0

                    If Index > 0 Then
                        For i = 0 To Index - 1
                            If List(i).sPP = Current.sPP And _
                                    List(i).lTrapNr = Current.lTrapNr And _
                                    List(i).sSlope = Current.sSlope And _
                                    List(i).sOffTime = Current.sOffTime And _
                                    List(i).sTrapInterval = Current.sTrapInterval And _
                                    List(i).sAmpL = Current.sAmpL And _
                                    List(i).sAmpR = Current.sAmpR Then
                                ListItem = 1
                            End If
                            If ListItem Then Exit For
                        Next i
                    End If

                    ' A group first created by a valid row starts with one THR value, lNr 1 and
                    ' lNrTotal 0.
                    If ListItem = 0 Then
                        With List(Index)
                            .sPP = Current.sPP
                            .lTrapNr = Current.lTrapNr
                            .sSlope = Current.sSlope
                            .sOffTime = Current.sOffTime
                            .sTrapInterval = Current.sTrapInterval
                            .sAmpL = Current.sAmpL
                            .sAmpR = Current.sAmpR
                            ReDim .sList(0)
                            .lNr = 1
                            .sList(0) = Current.sTHR
                            Index = Index + 1
                        End With
                    Else
                        With List(i)
                            ' If an invalid row created the group, sList is still unallocated and
                            ' lNr is 0; ReDim Preserve then allocates a one-element array, so the
                            ' first THR lands at index 0.
                            ReDim Preserve .sList(.lNr)
                            .sList(.lNr) = Current.sTHR
                            .lNr = .lNr + 1
                        End With
                    End If
                Else
                    ListItem = 0

                    If Index > 0 Then
                        For i = 0 To Index - 1

                            If List(i).sPP = Current.sPP And _
                                    List(i).lTrapNr = Current.lTrapNr And _
                                    List(i).sSlope = Current.sSlope And _
                                    List(i).sOffTime = Current.sOffTime And _
                                    List(i).sTrapInterval = Current.sTrapInterval And _
                                    List(i).sAmpL = Current.sAmpL And _
                                    List(i).sAmpR = Current.sAmpR Then

                                ListItem = 1
                            End If
                            If ListItem Then Exit For
                        Next i
                    End If

                    ' A group first created by an invalid row has lNr 0 and no THR list until a
                    ' valid row joins it.
                    If ListItem = 0 Then
                        With List(Index)
                            .sPP = Current.sPP
                            .lTrapNr = Current.lTrapNr
                            .sSlope = Current.sSlope
                            .sOffTime = Current.sOffTime
                            .sTrapInterval = Current.sTrapInterval
                            .sAmpL = Current.sAmpL
                            .sAmpR = Current.sAmpR
                            .lNrTotal = 1
                            Index = Index + 1
                        End With
                    Else
                        With List(i)
                            .lNrTotal = .lNrTotal + 1
                        End With
                    End If

                End If

                ' Checked after every row, so a cancel stops grouping and no table is shown.
                System.Windows.Forms.Application.DoEvents()
                If gblnCancel = True Then GoTo CANCEL_

            Next ItemCounter
        End With

        If Index = 0 Then
            MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
            frm = Nothing
            Exit Sub
        End If

        ReDim Preserve List(Index - 1)

        ' Sets a Head flag for each parameter whose value in any group differs from group 0;
        ' parameters shared by all groups get no column. With groups differing only in slope, only
        ' the Slope column appears between Index and Mean.
        If Index > 0 Then
            For ItemCounter = 1 To Index - 1

                If List(ItemCounter).sSlope <> List(0).sSlope Then Head.sSlope = 1
                If List(ItemCounter).lTrapNr <> List(0).lTrapNr Then Head.lTrapNr = 1
                If List(ItemCounter).sOffTime <> List(0).sOffTime Then Head.sOffTime = 1
                If List(ItemCounter).sPP <> List(0).sPP Then Head.sPP = 1
                If List(ItemCounter).sAmpL <> List(0).sAmpL Then Head.sAmpL = 1
                If List(ItemCounter).sAmpR <> List(0).sAmpR Then Head.sAmpR = 1
                If List(ItemCounter).sTrapInterval <> List(0).sTrapInterval Then Head.sTrapInterval = 1

            Next ItemCounter
        Else
            Head.sSlope = 1
            Head.lTrapNr = 1
            Head.sOffTime = 1
            Head.sPP = 1
            Head.sAmpL = 1
            Head.sAmpR = 1
            Head.sTrapInterval = 1
        End If

        ' Columns are added in the same order the values are written below; j tracks the next
        ' column so both sequences stay aligned when flags omit columns.
        With frm.ResultList
            .AddCol("Index", clsItemList.ItemListFlags.ifString)

            ItemCounter = 1

            If Head.sPP <> 0 Then .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString) : ItemCounter = ItemCounter + 1

            If Head.sSlope <> 0 Then .AddCol("Slope", clsItemList.ItemListFlags.ifString) : ItemCounter = ItemCounter + 1

            If Head.sOffTime <> 0 Then .AddCol("Off Time", clsItemList.ItemListFlags.ifString) : ItemCounter = ItemCounter + 1

            If Head.sAmpL <> 0 Then .AddCol("Amp L", clsItemList.ItemListFlags.ifString) : ItemCounter = ItemCounter + 1

            If Head.sAmpR <> 0 Then .AddCol("Amp R", clsItemList.ItemListFlags.ifString) : ItemCounter = ItemCounter + 1

            If Head.sTrapInterval <> 0 Then .AddCol("Trap Interval", clsItemList.ItemListFlags.ifString) : ItemCounter = ItemCounter + 1

            If Head.lTrapNr <> 0 Then .AddCol("Trap Nr", clsItemList.ItemListFlags.ifString) : ItemCounter = ItemCounter + 1
            .AddCol("Mean", clsItemList.ItemListFlags.ifString) : ItemCounter = ItemCounter + 1
            .AddCol("Std", clsItemList.ItemListFlags.ifString) : ItemCounter = ItemCounter + 1
            .AddCol("# Valid", clsItemList.ItemListFlags.ifString) : ItemCounter = ItemCounter + 1
            .AddCol("# Total", clsItemList.ItemListFlags.ifString)

            .ItemCount = Index

            For ItemCounter = 0 To Index - 1
                .item(ItemCounter, 0) = TStr(ItemCounter + 1)
                j = 1

                If Head.sPP <> 0 Then .item(ItemCounter, j) = TStr(List(ItemCounter).sPP) : j = j + 1

                If Head.sSlope <> 0 Then .item(ItemCounter, j) = TStr(List(ItemCounter).sSlope) : j = j + 1

                If Head.sOffTime <> 0 Then .item(ItemCounter, j) = TStr(List(ItemCounter).sOffTime) : j = j + 1

                If Head.sAmpL <> 0 Then .item(ItemCounter, j) = TStr(List(ItemCounter).sAmpL) : j = j + 1

                If Head.sAmpR <> 0 Then .item(ItemCounter, j) = TStr(List(ItemCounter).sAmpR) : j = j + 1

                If Head.sTrapInterval <> 0 Then .item(ItemCounter, j) = TStr(List(ItemCounter).sTrapInterval) : j = j + 1

                If Head.lTrapNr <> 0 Then .item(ItemCounter, j) = TStr(List(ItemCounter).lTrapNr) : j = j + 1

                ' Groups without any valid THR leave Mean and Std empty instead of averaging an
                ' unallocated list.
                If List(ItemCounter).lNr = 0 Then
                    .item(ItemCounter, j) = Nothing : j = j + 1
                    .item(ItemCounter, j) = Nothing : j = j + 1
                Else
                    .item(ItemCounter, j) = TStr(Math.Round(Mean(List(ItemCounter).sList), 2)) : j = j + 1
                    .item(ItemCounter, j) = TStr(Math.Round(Std(List(ItemCounter).sList, Mean(List(ItemCounter).sList)), 2)) : j = j + 1
                End If

                ' # Total adds the valid and invalid counts: a group with THR 10 and 14 plus one
                ' "Std very high" row shows Mean 12, # Valid 2 and # Total 3.
                .item(ItemCounter, j) = TStr(List(ItemCounter).lNr) : j = j + 1
                .item(ItemCounter, j) = TStr(List(ItemCounter).lNrTotal + List(ItemCounter).lNr) : j = j + 1
            Next ItemCounter
        End With

        frm.Text = "ITD env adaptive: Results"
        frm.PostFix = "ITDenvadap"
        frm.Show()
        frm.SetOptimalColWidth()
        ' Skips the cancel message after a completed run.
        GoTo ExitSub
CANCEL_:
        MsgBox("Show adaptive procedure canceled.", MsgBoxStyle.Exclamation, "Show adaptive prodedure")

ExitSub:

        '<EhFooter>
        Exit Sub

ShowResults_Err:
        MsgBox(Err.Description & vbCrLf & _
               "in ExpSuite.Result.Result.ShowResults " & _
               "at line " & Erl(), _
               MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Modul Result - Error")
        '</EhFooter>
    End Sub

    ''' <summary>
    ''' Builds a percent-correct table from rows with a non-empty CORRECT cell, grouping them by
    ''' trap interval, slope, off time, Amp L, ITD FS, pulse period and ITD ENV. Each group sums the
    ''' CORRECT values in lCorrect and counts its rows in lNr, and the last column divides the two.
    ''' </summary>
    Private Sub ShowAverageResults()
        '<EhHeader>
        On Error GoTo ShowAverageResults_Err
        '</EhHeader>

        Dim p As Item
        Dim List() As Item
        Dim Index As Integer
        Dim ListItem As Integer
        Dim ItemCounter As Integer
        Dim i As Integer
        Dim iitem As clsItemList

        Dim frm As New frmResult

        frm.Init()

        iitem = FWintern.ItemList
        'SEARCH ALL ITEMS FOR CORRECT ITEMS
        '------------------------------------------------------
        With iitem

            If .ItemCount = 0 Then Exit Sub

            Index = 0

            ReDim List(.ItemCount - 1)
            For ItemCounter = 0 To .ItemCount - 1
                p.sTrapInterval = Val(.item(ItemCounter, "TRAP INTERVAL"))
                p.sOffTime = Val(.item(ItemCounter, "OFF TIME"))
                p.sPP = Val(.item(ItemCounter, "PULSE PERIOD"))
                p.sSlope = Val(.item(ItemCounter, "SLOPE"))
                p.sAmpL = Val(.item(ItemCounter, "AMP L"))
                p.sITDfs = Val(.item(ItemCounter, "ITD FS"))
                p.sITDenv = Val(.item(ItemCounter, "ITD ENV"))
                ' Rows with an empty CORRECT cell are skipped and count toward no group.
                If .item(ItemCounter, "CORRECT") <> "" Then

                    ' CORRECT is summed rather than tested, so each cell adds its rounded numeric
                    ' value, normally 0 or 1, to the group.
                    p.lCorrect = CInt(Val(.item(ItemCounter, "CORRECT")))

                    ListItem = 0

                    If Index > 0 Then
                        For i = 0 To Index - 1

                            If List(i).sTrapInterval = p.sTrapInterval And _
                                    List(i).sSlope = p.sSlope And _
                                    List(i).sOffTime = p.sOffTime And _
                                    List(i).sAmpL = p.sAmpL And _
                                    List(i).sITDfs = p.sITDfs And _
                                    List(i).sPP = p.sPP And _
                                    List(i).sITDenv = p.sITDenv Then

                                ListItem = 1
                            End If
                            If ListItem Then Exit For
                        Next i
                    End If

                    ' A new group counts its first row, so lNr is at least 1 for every group and
                    ' the percentage below never divides by zero.
                    If ListItem = 0 Then
                        With List(Index)
                            .sTrapInterval = p.sTrapInterval
                            .sSlope = p.sSlope
                            .sOffTime = p.sOffTime
                            .sAmpL = p.sAmpL
                            .sITDfs = p.sITDfs
                            .sITDenv = p.sITDenv
                            .sPP = p.sPP
                            .lCorrect = p.lCorrect
                            .lNr = 1
                            Index = Index + 1
                        End With
                    Else
                        With List(i)
                            .lCorrect = .lCorrect + p.lCorrect
                            .lNr = .lNr + 1
                        End With
                    End If

                End If
            Next ItemCounter
        End With

        If Index = 0 Then
            MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
            frm = Nothing
            Exit Sub
        End If

        ReDim Preserve List(Index - 1)

        With frm.ResultList
            .AddCol("Index", clsItemList.ItemListFlags.ifString)
            .AddCol("Slope", clsItemList.ItemListFlags.ifString)
            .AddCol("Offtime", clsItemList.ItemListFlags.ifString)
            .AddCol("Amp L", clsItemList.ItemListFlags.ifString)
            .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString)
            .AddCol("ITD Fs", clsItemList.ItemListFlags.ifString)
            .AddCol("ITD Env", clsItemList.ItemListFlags.ifString)
            .AddCol("# of Items", clsItemList.ItemListFlags.ifString)
            .AddCol("# of Correct", clsItemList.ItemListFlags.ifString)
            .AddCol("% Correct", clsItemList.ItemListFlags.ifString)

            .ItemCount = Index

            For ItemCounter = 0 To Index - 1
                .item(ItemCounter, 0) = TStr(ItemCounter + 1)
                .item(ItemCounter, 1) = TStr(List(ItemCounter).sSlope)
                .item(ItemCounter, 2) = TStr(List(ItemCounter).sOffTime)
                .item(ItemCounter, 3) = TStr(List(ItemCounter).sAmpL)
                .item(ItemCounter, 4) = TStr(List(ItemCounter).sPP)
                .item(ItemCounter, 5) = TStr(List(ItemCounter).sITDfs)
                .item(ItemCounter, 6) = TStr(List(ItemCounter).sITDenv)
                .item(ItemCounter, 7) = TStr(List(ItemCounter).lNr)
                .item(ItemCounter, 8) = TStr(List(ItemCounter).lCorrect)
                ' Example: 3 correct out of 4 items gives 3 / 4 * 100 = 75, written as 75.0 with a
                ' dot even where the locale formats a comma.
                .item(ItemCounter, 9) = Replace(VB6.Format(CSng(List(ItemCounter).lCorrect) / CSng(List(ItemCounter).lNr) * 100, "0.0"), ",", ".")
            Next ItemCounter

        End With

        frm.Text = "Discrimination, Env: Percentage Correct "
        frm.PostFix = "correct"
        frm.Show()
        frm.SetOptimalColWidth()

        '<EhFooter>
        Exit Sub

ShowAverageResults_Err:
        MsgBox(Err.Description & vbCrLf & _
               "in ExpSuite.Result.Result.ShowAverageResults " & _
               "at line " & Erl(), _
               MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Modul Result - Error")
        '</EhFooter>
    End Sub

    'NOT USED ANYMORE
    Private Function BubbleSortArray(ByVal NumericArray As Object) As Object

        Dim NOELEMENTE As Integer
        Dim I As Integer
        Dim J As Integer
        Dim TEMP As Object
        Dim SWITCH As Boolean
        Dim SortArray As Object

        'In case it is not an array...
        SortArray = NumericArray
        ' A non-array argument returns VariantType.Empty at once, before the error handler is
        ' installed.
        If Not IsArray(SortArray) = True Then
            BubbleSortArray = VariantType.Empty
            Exit Function
        End If
        On Error GoTo BubbleSortArray_Err

        J = LBound(SortArray)
        NOELEMENTE = UBound(SortArray)

        SWITCH = False
        ' Passes repeat until one completes with no swap, which leaves the array ascending by the
        ' late-bound < comparison.
        Do While SWITCH = False

            SWITCH = True
            ' Example {3, 1, 2}: the first pass swaps at I = 0 giving {1, 3, 2}, the second swaps
            ' at I = 1 giving {1, 2, 3}, and the third makes no swap and ends the loop.
            For I = NOELEMENTE - 1 To J Step -1
                If SortArray(I + 1) < SortArray(I) Then
                    System.Windows.Forms.Application.DoEvents()

                    SWITCH = False
                    TEMP = SortArray(I)
                    SortArray(I) = SortArray(I + 1)
                    SortArray(I + 1) = TEMP
                End If
            Next I
        Loop

        BubbleSortArray = SortArray

        '<EhFooter>
        Exit Function

' After the message the function returns VariantType.Empty, as in the non-array case.
BubbleSortArray_Err:
        MsgBox(Err.Description & vbCrLf & _
               "in ExpSuite.Result.Result.BubbleSortArray " & _
               "at line " & Erl(), _
               MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Modul Result - Error")
        '</EhFooter>
        BubbleSortArray = VariantType.Empty
    End Function

    ''' <summary>
    ''' Group record shared by the three table routines; each uses its own subset of fields as the
    ''' grouping key and its own counters.
    ''' </summary>
    Private Structure Item
        Public sPP As Double
        Public sSlope As Double
        Public sOffTime As Double
        Public sAmpL As Double
        Public sAmpR As Double
        Public sITDfs As Double
        Public sITDenv As Double
        Public lCorrect As Integer
        ''' <summary>
        ''' Rows merged into the group (in ShowResults only rows with a valid THR); it also marks
        ''' the next free slot of sList or the amplitude lists.
        ''' </summary>
        Public lNr As Integer
        ''' <summary>
        ''' Used only by ShowResults, counting rows whose THR was not accepted.
        ''' </summary>
        Public lNrTotal As Integer
        Public lTrapNr As Integer
        Public sTrapInterval As Double
        ''' <summary>
        ''' THR values in ShowResults; sListAmpR and sListAmpL hold the amplitudes collected by
        ''' ShowMeanAmps.
        ''' </summary>
        Public sList() As Double
        Public sListAmpR() As Double
        Public sListAmpL() As Double
        Public lChannel As Integer
        Public sTHR As Double
    End Structure

End Module
