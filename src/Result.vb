''' <summary>
''' Turns the responses recorded in FWintern.ItemList into result tables, message boxes or a MATLAB
''' plot. Execute picks a view from the caller's index and the global glExpType. Each view scans the
''' item list once, skips items whose RESPONSE is empty, and folds the rest into a growing array of
''' one of the private structures, keyed by electrodes, channel and/or pulse period. The sums,
''' counts or response lists are then turned into mean percentages, means with standard deviations,
''' or medians, and written into a new frmResult or sent to MATLAB. Median and Quicksort serve the
''' median views and reorder the arrays they are given in place.
''' </summary>
Module Result

    ''' <summary>
    ''' Accumulator for one (left electrode, right electrode, pulse period) group: sSum counts the
    ''' correct responses and lCnt counts all responses, so sSum / lCnt is the fraction correct.
    ''' </summary>
    Private Structure CStimItem
        Public lElL As Integer
        Public lElR As Integer
        Public sPP As Double
        Public sSum As Double
        Public sSumSqr As Double
        Public lCnt As Integer
    End Structure

    ''' <summary>
    ''' Accumulator for one (electrode, channel, pulse period) group of estimates; sSum and sSumSqr
    ''' let mean and standard deviation be computed in one pass without keeping the individual
    ''' values.
    ''' </summary>
    Private Structure MEstItem
        Public lEl As Integer
        Public lCh As Integer
        Public sPP As Double
        Public sSum As Double
        Public sSumSqr As Double
        Public lCnt As Integer
    End Structure

    ''' <summary>
    ''' Like MEstItem but keeps every response in sArr so a median can be taken; lCnt is both the
    ''' number of responses and the next free index in sArr.
    ''' </summary>
    Private Structure MEstMedianItem
        Public lEl As Integer
        Public lCh As Integer
        Public sPP As Double
        Public sArr() As Double
        Public lCnt As Integer
    End Structure

    ''' <summary>
    ''' Accumulator for one electrode pair, stored with lEl1 as the smaller electrode so that a pair
    ''' presented in either order lands in the same group.
    ''' </summary>
    Private Structure MoStimItem
        Public lEl1 As Integer
        Public lEl2 As Integer
        Public sPP As Double
        Public sCh As Double
        Public lPc As Integer
        Public sSum As Double
        Public sSumSqr As Double
        Public lCnt As Integer
    End Structure

    ''' <summary>
    ''' Dispatches the view chosen by lIndex (0, 1 or 2) to the routine for the experiment type in
    ''' glExpType; an empty item list stops before any view runs.
    ''' </summary>
    Public Sub Execute(ByRef lIndex As Integer)
        Dim i As Integer

        With FWintern.ItemList
            If .ItemCount = 0 Then
                MsgBox("No items in the current item list!", MsgBoxStyle.Critical, "Results")
                Exit Sub
            End If

            ' Scans for the first item whose electrode fields read below 1 (Val gives 0 for empty
            ' or non-numeric text); the loop exits early there, so i reaches ItemCount only if
            ' every item passes.
            If glExpType = 2 Then
                For i = 0 To .ItemCount - 1
                    If Val(.Item(i, "EL 1")) < 1 Or Val(.Item(i, "EL 2")) < 1 Then Exit For
                Next i
            Else
                For i = 0 To .ItemCount - 1
                    If Val(.Item(i, "EL LEFT")) < 1 Or Val(.Item(i, "EL RIGHT")) < 1 Then Exit For
                Next i
            End If
            ' i is reused as a flag: 1 when all items passed the electrode check, 0 otherwise.
            ' Example: with 5 items and a bad one at index 2, the loop stops at i = 2, so the flag
            ' becomes 0.
            If i = .ItemCount Then i = 1 Else i = 0
        End With
        ' Index 2 has no view for glExpType 1, so that combination does nothing.
        Select Case lIndex
            Case 0
                If glExpType = 0 Then
                    MEstShowMeanValues()
                ElseIf glExpType = 1 Then
                    CStimShowMeanValues()
                ElseIf glExpType = 2 Then
                    MoShowPercentageCorrectTable()
                End If
            Case 1
                If glExpType = 0 Then
                    MEstShowMedianValues()
                ElseIf glExpType = 1 Then
                    CStimShowRanking()
                ElseIf glExpType = 2 Then
                    MoShowPercentageCorrectMatrix()
                End If
            Case 2
                If glExpType = 0 Then
                    ' Reached only when every item has both electrode fields at 1 or more.
                    If i = 1 Then
                        MEstPlotMedianValues()
                    End If
                ElseIf glExpType = 2 Then
                    MoShowResponseDistribution()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Shows one row per (left electrode, right electrode, pulse period) with the percentage of
    ''' responses that matched the presented channel, sorted by left and then right electrode.
    ''' </summary>
    Public Sub CStimShowMeanValues()
        Dim xi As Integer
        Dim yi As Integer
        Dim lRet As Integer
        Dim lEl1 As Integer
        Dim lEl2 As Integer
        Dim sPP As Double
        Dim sPercent As Double
        Dim xResMap() As CStimItem
        Dim f As frmResult

        f = New frmResult
        xResMap = Nothing
        f.Init()

        With FWintern.ItemList
            ' lRet is the upper bound of xResMap; -1 means no group exists yet, which is also how
            ' the "no valid responses" case is detected after the scan.
            lRet = -1
            For xi = 0 To .ItemCount - 1
                If Len(.Item(xi, "RESPONSE")) > 0 Then
                    lEl1 = .Item(xi, "EL LEFT")
                    lEl2 = .Item(xi, "EL RIGHT")
                    sPP = Val(.Item(xi, "PULSE PERIOD"))
                    ' A response counts as correct when its numeric value equals the CHANNEL
                    ' value; sPercent is then added to the group sum, so the sum is the number of
                    ' correct responses.
                    If Val(.Item(xi, "RESPONSE")) = Val(.Item(xi, "CHANNEL")) Then sPercent = 1 Else sPercent = 0

                    ' Linear search for an existing group; if none matches, the loop ends with yi
                    ' = lRet + 1, which is exactly the index of the slot that is then appended.
                    If lRet > -1 Then
                        For yi = 0 To lRet
                            If xResMap(yi).lElL = lEl1 And _
                                xResMap(yi).lElR = lEl2 And _
                                xResMap(yi).sPP = sPP Then Exit For
                        Next yi
                        If yi > lRet Then
                            lRet = lRet + 1
                            ReDim Preserve xResMap(lRet)
                        End If
                    Else
                        ' yi has not been assigned by any lookup yet and is still 0, so the first
                        ' responded item goes into slot 0.
                        ReDim xResMap(0)
                        lRet = 0
                    End If

                    ' The key fields are written on every hit; for an existing group they are
                    ' rewritten with the same values, for a new slot they set the key.
                    xResMap(yi).sPP = sPP
                    xResMap(yi).lElL = lEl1
                    xResMap(yi).lElR = lEl2
                    xResMap(yi).sSum = xResMap(yi).sSum + sPercent
                    xResMap(yi).lCnt = xResMap(yi).lCnt + 1
                End If
            Next xi
        End With

        If lRet = -1 Then
            MsgBox("Valid reponses not found.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Sorting before output is needed because groups are stored in the order they first appear
        ' in the item list.
        SortArray(xResMap)

        With f.ResultList
            .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("El L", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("El R", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("Mean %", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .ItemCount = lRet + 1
            For yi = 0 To lRet
                .Item(yi, 0) = CStr(xResMap(yi).sPP)
                .Item(yi, 1) = CStr(xResMap(yi).lElL)
                .Item(yi, 2) = CStr(xResMap(yi).lElR)
                ' Mean % is correct / total × 100 to one decimal. Example: 3 correct out of 4
                ' gives 3 / 4 × 100 = 75.0.
                .Item(yi, 3) = TStr(Math.Round((xResMap(yi).sSum / xResMap(yi).lCnt) * 100, 1))
            Next yi
        End With
        f.Text = "Mean ranking values"
        f.PostFix = "mean"
        f.Show()
        f.ResultList.SetOptimalColWidth()
    End Sub

    ''' <summary>
    ''' Exchange sort on the upper bound of ItemArr: orders by lElL, and within equal lElL by lElR.
    ''' Pulse period is not part of the key. Callers pass a non-empty array; with one element the
    ''' outer loop does not run.
    ''' </summary>
    Private Sub SortArray(ByRef ItemArr() As CStimItem)
        ' One-element array used only as the swap buffer.
        Dim Hilfsfeld(0) As CStimItem

        For i As Integer = 0 To UBound(ItemArr) - 1
            For j As Integer = i + 1 To UBound(ItemArr)
                ' Each position i is compared with every later j and swapped whenever j belongs
                ' earlier, so after pass i position i holds the smallest remaining entry.
                If ItemArr(i).lElL = ItemArr(j).lElL Then
                    If ItemArr(i).lElR > ItemArr(j).lElR Then
                        Hilfsfeld(0) = ItemArr(i)
                        ItemArr(i) = ItemArr(j)
                        ItemArr(j) = Hilfsfeld(0)
                    End If
                Else
                    If ItemArr(i).lElL > ItemArr(j).lElL Then
                        Hilfsfeld(0) = ItemArr(i)
                        ItemArr(i) = ItemArr(j)
                        ItemArr(j) = Hilfsfeld(0)
                    End If
                End If
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Builds a matrix with one row per (pulse period, left electrode) and one column per right
    ''' electrode, each cell holding the percentage of correct responses for that combination;
    ''' header row and columns are then sorted numerically.
    ''' </summary>
    Public Sub CStimShowRanking()
        Dim xi As Integer
        Dim yi As Integer
        Dim zi As Integer
        Dim lRet As Integer
        Dim lRetPp As Integer
        Dim lEl1 As Integer
        Dim lEl2 As Integer
        Dim sPP As Double
        Dim sPercent As Double
        Dim sPps() As Double = Nothing
        Dim xResMap() As CStimItem
        Dim f As frmResult
        Dim arrEl1() As Integer
        Dim arrEl2() As Integer
        Dim lRetEl1 As Integer
        Dim lRetEl2 As Integer
        Dim sArr() As String
        Dim i, j, k As Integer

        f = New frmResult
        xResMap = Nothing
        f.Init()
        With FWintern.ItemList
            lRet = -1
            lRetPp = -1
            For xi = 0 To .ItemCount - 1
                If Len(.Item(xi, "RESPONSE")) > 0 Then
                    lEl1 = .Item(xi, "EL LEFT")
                    lEl2 = .Item(xi, "EL RIGHT")
                    sPP = Val(.Item(xi, "PULSE PERIOD"))
                    If Val(.Item(xi, "RESPONSE")) = Val(.Item(xi, "CHANNEL")) Then sPercent = 1 Else sPercent = 0

                    ' With lRet = -1 this loop does not run and yi stays 0, which is greater than
                    ' -1, so the first item creates slot 0 without touching the still-empty
                    ' xResMap.
                    For yi = 0 To lRet
                        If xResMap(yi).lElL = lEl1 And _
                            xResMap(yi).lElR = lEl2 And _
                            xResMap(yi).sPP = sPP Then Exit For
                    Next yi
                    ' New group: yi is moved to the appended slot and the key is set once, so
                    ' later hits only add to sSum and lCnt.
                    If yi > lRet Then
                        lRet = lRet + 1
                        yi = lRet
                        ReDim Preserve xResMap(yi)
                        xResMap(yi).sPP = sPP
                        xResMap(yi).lElL = lEl1
                        xResMap(yi).lElR = lEl2
                    End If
                    xResMap(yi).sSum = xResMap(yi).sSum + sPercent
                    xResMap(yi).lCnt = xResMap(yi).lCnt + 1

                    ' Collects the distinct pulse periods in first-seen order; they decide how
                    ' many row blocks the matrix gets.
                    For yi = 0 To lRetPp
                        If sPP = sPps(yi) Then Exit For
                    Next yi
                    If yi > lRetPp Then
                        ReDim Preserve sPps(yi)
                        lRetPp = yi
                        sPps(yi) = sPP
                    End If
                End If
            Next xi
        End With

        If lRet = -1 Then
            MsgBox("Valid reponses not found.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Collects the distinct left and right electrodes over all groups; left ones become rows
        ' within each pulse-period block, right ones become columns.
        lRetEl1 = -1
        lRetEl2 = -1
        arrEl1 = Nothing
        arrEl2 = Nothing
        For i = 0 To lRet
            For yi = 0 To lRetEl1
                If xResMap(i).lElL = arrEl1(yi) Then Exit For
            Next yi
            If yi > lRetEl1 Then
                ReDim Preserve arrEl1(yi)
                lRetEl1 = yi
                arrEl1(yi) = xResMap(i).lElL
            End If

            For yi = 0 To lRetEl2
                If xResMap(i).lElR = arrEl2(yi) Then Exit For
            Next yi
            If yi > lRetEl2 Then
                ReDim Preserve arrEl2(yi)
                lRetEl2 = yi
                arrEl2(yi) = xResMap(i).lElR
            End If
        Next i

        With f.ResultList
            ' Two label columns plus one per distinct right electrode: lRetEl2 + 3 columns in all.
            For j = 0 To lRetEl2 + 2
                .AddCol("", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Next j
            ' One header row plus one row per pulse period × left electrode. Example: 2 pulse
            ' periods and 3 left electrodes give 1 + 3 × 2 = 7 rows.
            .ItemCount = 1 + (lRetEl1 + 1) * (lRetPp + 1)
            .Item(0, 0) = "Pulse Period"
            .Item(0, 1) = "El L \ El R"
            ' For each right-electrode column, rows are walked in the same order (pulse period
            ' outer, left electrode inner), so zi lands on the same row every pass; the label
            ' columns are rewritten with identical values.
            For j = 0 To lRetEl2
                .Item(0, j + 2) = CStr(arrEl2(j))
                zi = 1
                For yi = 0 To lRetPp
                    For xi = 0 To lRetEl1
                        .Item(zi, 0) = CStr(sPps(yi))
                        .Item(zi, 1) = CStr(arrEl1(xi))
                        ' A cell stays empty when that combination never occurred with a response.
                        For k = 0 To lRet
                            If xResMap(k).lElL = arrEl1(xi) And _
                                xResMap(k).lElR = arrEl2(j) And _
                                xResMap(k).sPP = sPps(yi) Then
                                .Item(zi, j + 2) = TStr(Math.Round((xResMap(k).sSum / xResMap(k).lCnt) * 100, 1))
                                Exit For
                            End If
                        Next k
                        zi = zi + 1
                    Next xi
                Next yi
            Next j
            ' Reorders whole columns so the right-electrode headers rise numerically from column 2
            ' onward; every row, header included, is swapped so cells stay with their header.
            For j = 2 To lRetEl2 + 1
                For k = j To lRetEl2 + 2
                    If Val(.Item(0, j)) > Val(.Item(0, k)) Then
                        ReDim sArr(.ItemCount - 1)
                        For xi = 0 To .ItemCount - 1
                            sArr(xi) = .Item(xi, j)
                            .Item(xi, j) = .Item(xi, k)
                            .Item(xi, k) = sArr(xi)
                        Next xi
                    End If
                Next k
            Next j

            ' Orders data rows by left electrode, swapping whole rows; row 0 is excluded so the
            ' header stays on top. Pulse period is not part of this key, so blocks for different
            ' periods can interleave.
            For i = 1 To .ItemCount - 1
                For j = i + 1 To .ItemCount - 1
                    If Val(.Item(i, 1)) > Val(.Item(j, 1)) Then
                        ReDim sArr(lRetEl2 + 2)
                        For xi = 0 To lRetEl2 + 2
                            sArr(xi) = .Item(i, xi)
                            .Item(i, xi) = .Item(j, xi)
                            .Item(j, xi) = sArr(xi)
                        Next xi
                    End If
                Next j
            Next i
        End With
        f.Text = "Pitch Ranking Table, Mean % Values"
        f.PostFix = "ranking"
        f.Show()
        f.ResultList.SetOptimalColWidth()
    End Sub

    ''' <summary>
    ''' Shows one row per (pulse period, channel, electrode) with the median of the numeric
    ''' responses and the full list of values in ascending order.
    ''' </summary>
    Public Sub MEstShowMedianValues()
        Dim xi As Integer
        Dim yi As Integer
        Dim lCh As Integer
        Dim lEl As Integer
        Dim sPP As Double
        Dim sResp As Double
        Dim sRet() As MEstMedianItem = Nothing
        Dim f As frmResult
        Dim lRet As Integer
        Dim sTmp As String

        f = New frmResult
        f.Init()
        With FWintern.ItemList
            lRet = -1
            For xi = 0 To .ItemCount - 1
                If Len(.Item(xi, "RESPONSE")) > 0 Then
                    sPP = Val(.Item(xi, "PULSE PERIOD"))
                    lCh = .Item(xi, "CHANNEL")
                    ' Channel 0 takes its electrode from EL LEFT and channel 1 from EL RIGHT, so
                    ' the group key names the electrode on the side that was asked about.
                    If lCh = 0 Then
                        lEl = .Item(xi, "EL LEFT")
                    ElseIf lCh = 1 Then
                        lEl = .Item(xi, "EL RIGHT")
                    End If
                    sResp = Val(.Item(xi, "RESPONSE"))

                    If lRet > -1 Then
                        For yi = 0 To lRet
                            If sRet(yi).lEl = lEl And sRet(yi).lCh = lCh And sRet(yi).sPP = sPP Then Exit For
                        Next yi
                        If yi > lRet Then
                            lRet = lRet + 1
                            ReDim Preserve sRet(lRet)
                        End If
                    Else
                        ReDim sRet(0)
                        lRet = 0
                        yi = 0
                    End If

                    With sRet(yi)
                        .sPP = sPP
                        .lCh = lCh
                        .lEl = lEl
                        ' The array grows by one per response; lCnt before the increment is the
                        ' index of the new value, so lCnt always equals the number of stored
                        ' values.
                        ReDim Preserve .sArr(.lCnt)
                        .sArr(.lCnt) = sResp
                        .lCnt = .lCnt + 1
                    End With
                End If
            Next xi
        End With

        If lRet = -1 Then
            MsgBox("Valid reponses not found.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        With f.ResultList
            .AddCol("PulsePeriod", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("Channel", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("El", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("Median", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("Values", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .ItemCount = lRet + 1
            For yi = 0 To lRet
                f.ResultList.Item(yi, 0) = CStr(sRet(yi).sPP)
                f.ResultList.Item(yi, 1) = CStr(sRet(yi).lCh)
                f.ResultList.Item(yi, 2) = CStr(sRet(yi).lEl)
                ' Median sorts the array in place only when it has three or more values, so the
                ' explicit Quicksort below is still needed to list two-value groups in order.
                f.ResultList.Item(yi, 3) = TStr(Math.Round(Median(sRet(yi).sArr), 1))
                Quicksort(sRet(yi).sArr, 0, sRet(yi).lCnt - 1)
                sTmp = ""
                ' Builds a space-separated list of every response rounded to one decimal, for
                ' example "2.5 3 4.1 ".
                For xi = 0 To sRet(yi).lCnt - 1
                    sTmp = sTmp & TStr(Math.Round(sRet(yi).sArr(xi), 1)) & " "
                Next xi
                f.ResultList.Item(yi, 4) = sTmp
            Next yi
        End With
        f.Text = "Mean estimated values"
        f.PostFix = "mean"
        f.Show()
        f.ResultList.SetOptimalColWidth()
    End Sub

    ''' <summary>
    ''' Shows one row per (pulse period, channel, electrode) with the mean and sample standard
    ''' deviation of the numeric responses.
    ''' </summary>
    Public Sub MEstShowMeanValues()
        Dim xi As Integer
        Dim yi As Integer
        Dim lCh As Integer
        Dim lEl As Integer
        Dim sPP As Double
        Dim sResp As Double
        Dim sRet() As MEstItem = Nothing
        Dim f As frmResult
        Dim lRet As Integer

        f = New frmResult
        f.Init()
        With FWintern.ItemList
            lRet = -1
            For xi = 0 To .ItemCount - 1
                If Len(.Item(xi, "RESPONSE")) > 0 Then
                    sPP = Val(.Item(xi, "PULSE PERIOD"))
                    lCh = .Item(xi, "CHANNEL")
                    If lCh = 0 Then
                        lEl = .Item(xi, "EL LEFT")
                    ElseIf lCh = 1 Then
                        lEl = .Item(xi, "EL RIGHT")
                    End If

                    If lRet > -1 Then
                        For yi = 0 To lRet
                            If sRet(yi).lEl = lEl And sRet(yi).lCh = lCh And sRet(yi).sPP = sPP Then Exit For
                        Next yi
                        If yi > lRet Then
                            lRet = lRet + 1
                            ReDim Preserve sRet(lRet)
                        End If
                    Else
                        ReDim sRet(0)
                        lRet = 0
                        yi = 0
                    End If

                    sRet(yi).sPP = sPP
                    sRet(yi).lCh = lCh
                    sRet(yi).lEl = lEl
                    sResp = Val(.Item(xi, "RESPONSE"))
                    ' Running sum and sum of squares are all that the mean and standard deviation
                    ' below need.
                    sRet(yi).sSum = sRet(yi).sSum + sResp
                    sRet(yi).sSumSqr = sRet(yi).sSumSqr + sResp * sResp
                    sRet(yi).lCnt = sRet(yi).lCnt + 1
                End If
            Next xi
        End With

        If lRet = -1 Then
            MsgBox("Valid reponses not found.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        With f.ResultList
            .AddCol("PulsePeriod", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("Channel", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("El", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("Mean", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("Std", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .ItemCount = lRet + 1
            For yi = 0 To lRet
                f.ResultList.Item(yi, 0) = CStr(sRet(yi).sPP)
                f.ResultList.Item(yi, 1) = CStr(sRet(yi).lCh)
                f.ResultList.Item(yi, 2) = CStr(sRet(yi).lEl)
                f.ResultList.Item(yi, 3) = TStr(Math.Round(sRet(yi).sSum / sRet(yi).lCnt, 1))
                If sRet(yi).lCnt > 1 Then
                    ' Sample standard deviation as sqrt((Σx² − (Σx)² / n) / (n − 1)). Example:
                    ' responses 2 and 4 give Σx = 6, Σx² = 20, n = 2, so (20 − 36 / 2) / 1 = 2 and
                    ' the result is 1.4, with mean 3.0.
                    f.ResultList.Item(yi, 4) = TStr(Math.Round(Math.Sqrt((sRet(yi).sSumSqr - sRet(yi).sSum * sRet(yi).sSum / sRet(yi).lCnt) / (sRet(yi).lCnt - 1)), 1))
                Else
                    ' With a single response n − 1 would be zero, so "NA" is shown instead.
                    f.ResultList.Item(yi, 4) = "NA"
                End If
            Next yi
        End With
        f.Text = "Mean estimated values"
        f.PostFix = "mean"
        f.Show()
        f.ResultList.SetOptimalColWidth()
    End Sub

    ''' <summary>
    ''' Returns the median of sArr; for three or more values the array is sorted in place, which
    ''' changes the caller's order.
    ''' </summary>
    Public Function Median(ByRef sArr() As Double) As Double
        Dim ci As Integer

        ' ci is the upper bound reported by GetUbound, so the element count is ci + 1; -1 yields
        ' NaN.
        ci = GetUbound(sArr)
        Select Case ci
            Case -1
                Median = Double.NaN
            Case 0
                Median = sArr(0)
            Case 1
                ' Two values are averaged as half of each rather than their halved sum.
                Median = sArr(0) / 2 + sArr(1) / 2
            Case Else
                Quicksort(sArr, 0, ci)
                ' An odd upper bound means an even count, so the two middle values are averaged.
                ' Example: ci = 3 (4 values) averages indexes 1 and 2; ci = 4 (5 values) takes
                ' index 2.
                If ci Mod 2 = 1 Then
                    Median = sArr(Math.Floor(ci / 2)) / 2 + sArr(Math.Ceiling(ci / 2)) / 2
                Else
                    Median = sArr(ci / 2)
                End If
        End Select
    End Function

    ''' <summary>
    ''' Recursive in-place quicksort of List between indexes Min and Max inclusive, with a randomly
    ''' chosen pivot; indexes are Short, so ranges must fit in that type.
    ''' </summary>
    Public Sub Quicksort(ByRef List As Double(), ByRef Min As Short, ByRef Max As Short)
        Dim X, Y As Short
        Dim Pivot As Double

        ' Ranges of zero or one element are already sorted and end the recursion.
        If Min >= Max Then Exit Sub
        ' Rnd gives a value in [0, 1), and CShort rounds, so the pivot index falls anywhere from
        ' Min to Max inclusive.
        Y = CShort((Max - Min) * Rnd() + Min)
        ' The pivot value is lifted out and List(Min) is copied into its slot, leaving a hole at
        ' Min. The partition then fills that hole alternately from the right and from the left.
        Pivot = List(Y) : List(Y) = List(Min)
        X = Min : Y = Max
        Do
            ' Scans from the right past values not smaller than the pivot; values equal to the
            ' pivot therefore stay on the right side.
            While List(Y) >= Pivot
                Y = Y - 1
                If Y <= X Then Exit While
            End While
            ' When the pointers meet, the hole at X is the pivot's final place.
            If Y <= X Then List(X) = Pivot : Exit Do
            List(X) = List(Y)
            X = X + 1
            While List(X) < Pivot
                X = X + 1
                If X >= Y Then Exit While
            End While
            ' The same stop from the left scan: the hole has moved to Y, so the pivot goes there
            ' and X records its position for the recursion.
            If X >= Y Then X = Y : List(Y) = Pivot : Exit Do
            List(Y) = List(X)
        Loop
        ' The pivot at X is in its final place, so only the ranges on either side are sorted
        ' further.
        Quicksort(List, Min, X - 1)
        Quicksort(List, X + 1, Max)
    End Sub

    ''' <summary>
    ''' Groups responses as in MEstShowMedianValues, then hands every group's values to MATLAB as
    ''' two cell arrays (channel 0 and others) and calls PlotPitchEst to draw them.
    ''' </summary>
    Public Sub MEstPlotMedianValues()
        Dim xi As Integer
        Dim yi As Integer
        Dim lCh As Integer
        Dim lEl As Integer
        Dim sPP As Double
        Dim sResp As Double
        Dim sRet() As MEstMedianItem = Nothing
        Dim lRet As Integer
        Dim sTmp As String
        Dim lCnt1 As Integer
        Dim lCnt2 As Integer
        Dim sL, sR As String
        Dim sRes As String

        ' The MATLAB link must be up (gblnOutputStable) before any command is sent.
        If gblnOutputStable = False Then
            MsgBox("You must be connected to MATLAB for this operation.")
            Exit Sub
        End If

        With FWintern.ItemList
            lRet = -1
            For xi = 0 To .ItemCount - 1
                If Len(.Item(xi, "RESPONSE")) > 0 Then
                    sPP = Val(.Item(xi, "PULSE PERIOD"))
                    lCh = .Item(xi, "CHANNEL")
                    If lCh = 0 Then
                        lEl = .Item(xi, "EL LEFT")
                    ElseIf lCh = 1 Then
                        lEl = .Item(xi, "EL RIGHT")
                    End If
                    sResp = Val(.Item(xi, "RESPONSE"))

                    If lRet > -1 Then
                        For yi = 0 To lRet
                            If sRet(yi).lEl = lEl And sRet(yi).lCh = lCh And sRet(yi).sPP = sPP Then Exit For
                        Next yi
                        If yi > lRet Then
                            lRet = lRet + 1
                            ReDim Preserve sRet(lRet)
                        End If
                    Else
                        ReDim sRet(0)
                        lRet = 0
                        yi = 0
                    End If

                    With sRet(yi)
                        .sPP = sPP
                        .lCh = lCh
                        .lEl = lEl
                        ReDim Preserve .sArr(.lCnt)
                        .sArr(.lCnt) = sResp
                        .lCnt = .lCnt + 1
                    End With

                End If
            Next xi
        End With

        If lRet = -1 Then
            MsgBox("Valid reponses not found.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' sL and sR collect one MATLAB assignment per group; lCnt1 and lCnt2 are the 1-based cell
        ' indexes for each side.
        sL = ""
        lCnt1 = 0
        sR = ""
        lCnt2 = 0
        For yi = 0 To lRet
            If sRet(yi).lCh = 0 Then
                lCnt1 = lCnt1 + 1
                ' Each cell holds the electrode followed by all raw responses. Example: a
                ' channel-0 group for electrode 5 with responses 1.5 and 2 becomes "cellL{1}=[5
                ' 1.5 2];".
                sL = sL & "cellL{" & lCnt1 & "}=[" & sRet(yi).lEl
                For xi = 0 To sRet(yi).lCnt - 1
                    ' InvariantCulture keeps a dot as the decimal separator, which MATLAB needs
                    ' whatever the local number format is.
                    sL = sL & " " & sRet(yi).sArr(xi).ToString(Globalization.CultureInfo.InvariantCulture)
                Next xi
                sL = sL & "];"
            Else
                lCnt2 = lCnt2 + 1
                sR = sR & "cellR{" & lCnt2 & "}=[" & sRet(yi).lEl
                For xi = 0 To sRet(yi).lCnt - 1
                    sR = sR & " " & sRet(yi).sArr(xi).ToString(Globalization.CultureInfo.InvariantCulture)
                Next xi
                sR = sR & "];"
            End If
        Next yi
        ' Clearing first keeps cells from an earlier call from surviving when the new data has
        ' fewer groups.
        sTmp = "clear cellL cellR;"
        sRes = Matlab(sTmp)
        If Len(sRes) > 0 Then
            MsgBox("Error clearing arguments MATLAB. Command line:" & vbNewLine & sTmp & vbNewLine & "Error:" & sRes)
            Exit Sub
        End If
        ' Any non-empty reply from Matlab is treated as an error text, and each step stops the
        ' sequence so PlotPitchEst never runs on partial data.
        sRes = Matlab(sL)
        If Len(sRes) > 0 Then
            MsgBox("Error passing left cell to MATLAB. Command line:" & vbNewLine & sL & vbNewLine & "Error:" & sRes)
            Exit Sub
        End If
        sRes = Matlab(sR)
        If Len(sRes) > 0 Then
            MsgBox("Error passing right cell to MATLAB. Command line:" & vbNewLine & sR & vbNewLine & "Error:" & sRes)
            Exit Sub
        End If
        ' The plot is requested only after both cell arrays were assigned without error.
        sRes = Matlab("PlotPitchEst(cellL,cellR);")
        If Len(sRes) > 0 Then
            MsgBox("Error passing right cell to MATLAB. Command line:" & vbNewLine & sR & vbNewLine & "Error:" & sRes)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Shows one row per (channel, pulse period, electrode pair) with the percentage correct and
    ''' the number of items behind it.
    ''' </summary>
    Public Sub MoShowPercentageCorrectTable()
        Dim xi As Integer
        Dim yi As Integer
        Dim lRet As Integer
        Dim lEl1 As Integer
        Dim lEl2 As Integer
        Dim sPP As Double
        Dim sCh As Double
        Dim sPercent As Double
        Dim xRes() As MoStimItem
        Dim f As frmResult

        f = New frmResult
        xRes = Nothing
        f.Init()

        With FWintern.ItemList
            lRet = -1
            For xi = 0 To .ItemCount - 1
                If Len(.Item(xi, "RESPONSE")) > 0 Then
                    sPP = Val(.Item(xi, "PULSE PERIOD"))
                    sCh = Val(.Item(xi, "CHANNEL"))
                    ' The pair is stored smaller electrode first, so items presenting 4/8 and 8/4
                    ' fall into the same group.
                    If Val(.Item(xi, "EL 1")) > Val(.Item(xi, "EL 2")) Then
                        lEl1 = .Item(xi, "EL 2")
                        lEl2 = .Item(xi, "EL 1")
                    Else
                        lEl1 = .Item(xi, "EL 1")
                        lEl2 = .Item(xi, "EL 2")
                    End If
                    ' Response 0 is correct when EL 1 is not below EL 2, response 1 when EL 2 is
                    ' not below EL 1; with equal electrodes either response scores 1. Example: EL
                    ' 1 = 8, EL 2 = 4, response 0 is correct and counted under pair (4, 8).
                    If Val(.Item(xi, "EL 1")) >= Val(.Item(xi, "EL 2")) And Val(.Item(xi, "RESPONSE")) = 0 Then
                        sPercent = 1
                    ElseIf Val(.Item(xi, "EL 2")) >= Val(.Item(xi, "EL 1")) And Val(.Item(xi, "RESPONSE")) = 1 Then
                        sPercent = 1
                    Else
                        sPercent = 0
                    End If

                    ' Same lookup-or-append pattern as in CStimShowMeanValues, with channel added
                    ' to the key.
                    If lRet > -1 Then
                        For yi = 0 To lRet
                            If xRes(yi).lEl1 = lEl1 And _
                                xRes(yi).lEl2 = lEl2 And _
                                xRes(yi).sPP = sPP And _
                                xRes(yi).sCh = sCh Then Exit For
                        Next yi
                        If yi > lRet Then
                            lRet = lRet + 1
                            ReDim Preserve xRes(lRet)
                        End If
                    Else
                        ReDim xRes(0)
                        lRet = 0
                    End If

                    xRes(yi).sPP = sPP
                    xRes(yi).lEl1 = lEl1
                    xRes(yi).lEl2 = lEl2
                    xRes(yi).sCh = sCh
                    xRes(yi).sSum = xRes(yi).sSum + sPercent
                    xRes(yi).lCnt = xRes(yi).lCnt + 1
                End If
            Next xi
        End With

        If lRet = -1 Then
            MsgBox("Valid reponses not found.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        With f.ResultList
            .AddCol("Channel", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("Pulse Period", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("El 1", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("El 2", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("Pc", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .AddCol("# of items", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .ItemCount = lRet + 1
            For yi = 0 To lRet
                .Item(yi, 0) = CStr(xRes(yi).sCh)
                .Item(yi, 1) = CStr(xRes(yi).sPP)
                .Item(yi, 2) = CStr(xRes(yi).lEl1)
                .Item(yi, 3) = CStr(xRes(yi).lEl2)
                ' Example: 7 correct out of 10 items shows Pc 70.0 and 10 in the "# of items"
                ' column.
                .Item(yi, 4) = TStr(Math.Round((xRes(yi).sSum / xRes(yi).lCnt) * 100, 1))
                .Item(yi, 5) = CStr(xRes(yi).lCnt)
            Next yi
        End With
        f.Text = "Percentage Correct Monaural Pitch Ranking"
        f.PostFix = "PcTable"
        f.Show()
        f.ResultList.SetOptimalColWidth()
    End Sub

    ''' <summary>
    ''' Shows a matrix of percentage correct per electrode pair, lower electrode in rows and higher
    ''' electrode in columns; unlike the table view, channel and pulse period are ignored, so all of
    ''' them are pooled per pair.
    ''' </summary>
    Public Sub MoShowPercentageCorrectMatrix()
        Dim xi As Integer
        Dim yi As Integer
        Dim zi As Integer
        Dim wi As Integer
        Dim lEl1 As Integer
        Dim lEl2 As Integer
        Dim sPercent As Double
        Dim xRes() As MoStimItem
        Dim f As frmResult
        Dim arrLEl1() As Integer
        Dim arrLEl2() As Integer
        Dim lRetEl1 As Integer
        Dim lRetEl2 As Integer
        Dim lRetPp As Integer
        Dim lRet As Integer

        f = New frmResult
        xRes = Nothing
        f.Init()

        With FWintern.ItemList
            lRet = -1
            lRetPp = -1
            For xi = 0 To .ItemCount - 1
                If Len(.Item(xi, "RESPONSE")) > 0 Then
                    If Val(.Item(xi, "EL 1")) > Val(.Item(xi, "EL 2")) Then
                        lEl1 = .Item(xi, "EL 2")
                        lEl2 = .Item(xi, "EL 1")
                    Else
                        lEl1 = .Item(xi, "EL 1")
                        lEl2 = .Item(xi, "EL 2")
                    End If
                    ' Same scoring rule as the table view, written with <= for the second case.
                    If Val(.Item(xi, "EL 1")) >= Val(.Item(xi, "EL 2")) And Val(.Item(xi, "RESPONSE")) = 0 Then
                        sPercent = 1
                    ElseIf Val(.Item(xi, "EL 1")) <= Val(.Item(xi, "EL 2")) And Val(.Item(xi, "RESPONSE")) = 1 Then
                        sPercent = 1
                    Else
                        sPercent = 0
                    End If

                    ' Groups by the ordered pair alone; with lRet = -1 the loop does not run and
                    ' yi = 0 creates the first slot.
                    For yi = 0 To lRet
                        If xRes(yi).lEl1 = lEl1 And _
                            xRes(yi).lEl2 = lEl2 Then Exit For
                    Next yi
                    If yi > lRet Then
                        lRet = lRet + 1
                        yi = lRet
                        ReDim Preserve xRes(yi)
                        xRes(yi).lEl1 = lEl1
                        xRes(yi).lEl2 = lEl2
                    End If
                    xRes(yi).sSum = xRes(yi).sSum + sPercent
                    xRes(yi).lCnt = xRes(yi).lCnt + 1
                End If
            Next xi
        End With

        If lRet = -1 Then
            MsgBox("Valid reponses not found.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        lRetEl1 = -1
        lRetEl2 = -1
        arrLEl1 = Nothing
        arrLEl2 = Nothing
        ' Collects distinct lower and higher electrodes in first-seen order; rows keep that order,
        ' columns are ordered below.
        For xi = 0 To lRet
            For yi = 0 To lRetEl1
                If xRes(xi).lEl1 = arrLEl1(yi) Then Exit For
            Next yi
            If yi > lRetEl1 Then
                ReDim Preserve arrLEl1(yi)
                lRetEl1 = yi
                arrLEl1(yi) = xRes(xi).lEl1
            End If
            For yi = 0 To lRetEl2
                If xRes(xi).lEl2 = arrLEl2(yi) Then Exit For
            Next yi
            If yi > lRetEl2 Then
                ReDim Preserve arrLEl2(yi)
                lRetEl2 = yi
                arrLEl2(yi) = xRes(xi).lEl2
            End If
        Next xi

        With f.ResultList
            .AddCol("", clsItemList.ItemListFlags.ifString, "", 0, 0)
            ' One header row plus one row per distinct lower electrode (lRetEl1 + 1 of them).
            .ItemCount = 2 + lRetEl1
            .Item(0, 0) = "El 1 \ El 2"
            For yi = 1 To lRetEl2 + 1
                .AddCol("", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Next yi
            ' lEl1 and lEl2 are reused here as the current column and row cursors, not as
            ' electrodes.
            lEl1 = 1
            zi = 1
            ' Columns are placed in ascending order by trying every higher-electrode value from 1
            ' through 12; only values in that range get a header and cells.
            Do
                For yi = 0 To lRetEl2
                    If arrLEl2(yi) = zi Then
                        .Item(0, lEl1) = CStr(arrLEl2(yi))
                        lEl2 = 1
                        For xi = 0 To lRetEl1
                            .Item(lEl2, 0) = CStr(arrLEl1(xi))
                            For wi = 0 To lRet
                                If xRes(wi).lEl1 = arrLEl1(xi) And _
                                    xRes(wi).lEl2 = arrLEl2(yi) Then
                                    ' A cell is left empty when that pair never occurred with a
                                    ' response.
                                    .Item(lEl2, lEl1) = TStr(Math.Round((xRes(wi).sSum / xRes(wi).lCnt) * 100, 1))
                                    Exit For
                                End If
                            Next wi
                            lEl2 = lEl2 + 1
                        Next xi
                        lEl1 = lEl1 + 1
                    End If
                Next yi
                zi = zi + 1
            Loop While zi <= 12
        End With
        f.Text = "Percentage Correct Monaural Pitch Ranking Matrix"
        f.PostFix = "Ranking"
        f.Show()
    End Sub

    ''' <summary>
    ''' Reports how many responses were 0 (shown as Left) and 1 (shown as Right), with their shares
    ''' of all valid responses.
    ''' </summary>
    Public Sub MoShowResponseDistribution()
        Dim ci As Integer
        Dim xi As Integer
        Dim arrRes(1) As Integer
        Dim lResp As Integer
        With FWintern.ItemList
            For xi = 0 To .ItemCount - 1
                If .Item(xi, "RESPONSE") <> "" Then
                    lResp = .Item(xi, "RESPONSE")
                    ' Only responses 0 and 1 count; other values are skipped and do not enter the
                    ' total ci.
                    If lResp > -1 And lResp < 2 Then
                        arrRes(lResp) = arrRes(lResp) + 1
                        ci = ci + 1
                    End If
                End If
            Next xi
            ' Without any valid response the percentages below would divide by zero.
            If ci < 1 Then
                MsgBox("Couldn't find any valid response.")
                Exit Sub
            End If
            ' Example: 6 responses of 0 and 2 of 1 give ci = 8, shown as 75.0% and 25.0%.
            MsgBox("Left:" & vbTab & arrRes(0) & " items" & vbTab & TStr(Math.Round(arrRes(0) / ci * 100, 1)) & "%" & vbNewLine & _
                    "Right:" & vbTab & arrRes(1) & " items" & vbTab & TStr(Math.Round(arrRes(1) / ci * 100, 1)) & "%", , "Distribution of Responses")
        End With
    End Sub

End Module
