''' <summary>
''' Each test fills the current item list, sets the experiment type and calls Result.Execute as
''' the start does, then reads the result window or the message that the view opened.
''' </summary>
Public Class ResultTests
    Implements IDisposable

    ''' <summary>
    ''' Field order matches the item strings below; sMEst serves experiment types 0 and 1, sMo type
    ''' 2.
    ''' </summary>
    Private Const sMEst As String = "EL LEFT,EL RIGHT,PULSE PERIOD,CHANNEL,RESPONSE"
    Private Const sMo As String = "EL 1,EL 2,PULSE PERIOD,CHANNEL,RESPONSE"

    ''' <summary>
    ''' Sets the same globals that Main fills but without trimming fields. Each item string must
    ''' split into no more fields than the header, because rows get exactly one cell per column. A
    ''' trailing comma gives an empty last field, which the tests use as a missing response.
    ''' </summary>
    Private Sub SetItems(ByVal lExpType As Integer, ByVal sHeader As String, ByVal ParamArray sItems() As String)
        Dim sFields() As String
        Dim xi As Integer
        Dim yi As Integer

        FWintern.ItemList = New clsItemList
        glExpType = lExpType
        With FWintern.ItemList
            sFields = Split(sHeader, ",")
            For yi = 0 To UBound(sFields)
                .AddCol(sFields(yi), clsItemList.ItemListFlags.ifString, "", 0, 0)
            Next yi
            ' Rows must exist before Item can write their cells; the setter only adds rows, and
            ' with no items the list stays empty.
            .ItemCount = sItems.Length
            For xi = 0 To sItems.Length - 1
                sFields = Split(sItems(xi), ",")
                For yi = 0 To UBound(sFields)
                    .Item(xi, yi) = sFields(yi)
                Next yi
            Next xi
        End With
    End Sub

    ''' <summary>Runs the view and gives the rows of the result window, cells joined by "|".</summary>
    Private Function ShowRows(ByVal lView As Integer) As String()
        Dim f As frmResult
        Dim sRows() As String
        Dim xi As Integer
        Dim yi As Integer

        Result.Execute(lView)
        ' The view's window is taken as the most recently opened form.
        f = Application.OpenForms(Application.OpenForms.Count - 1)
        With f.ResultList
            ' With no rows this is ReDim sRows(-1), an empty array; elements start as Nothing,
            ' which & joins as empty text.
            ReDim sRows(.ItemCount - 1)
            For xi = 0 To .ItemCount - 1
                For yi = 0 To .Columns.Count - 1
                    If yi > 0 Then sRows(xi) = sRows(xi) & "|"
                    sRows(xi) = sRows(xi) & .Item(xi, yi)
                Next yi
            Next xi
        End With
        ShowRows = sRows
    End Function

    ''' <summary>Runs the view and gives the text of the message box that it opened.</summary>
    Private Function ShowMessage(ByVal lView As Integer) As String
        Dim sText As String = Nothing
        Dim tmr As New Timer

        ' The timer ticks while the modal message box pumps messages; the handler reads the box
        ' text through reflection and closes the box so Execute can return. If no box opens, the
        ' result stays Nothing.
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms
                                     If frm.GetType().Name = "MessageBoxForm" Then
                                         sText = frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm)
                                         frm.Close()
                                         Exit For
                                     End If
                                 Next frm
                             End Sub
        tmr.Interval = 50
        tmr.Start()
        Result.Execute(lView)
        ' Stopping here keeps a late tick from closing a box shown by a later test.
        tmr.Stop()
        ShowMessage = sText
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing a form removes it from OpenForms, so the loop ends; xUnit disposes the class
        ' after each test.
        Do While Application.OpenForms.Count > 0
            Application.OpenForms(0).Close()
        Loop
    End Sub

    <Fact>
    Public Sub MeanValuesGiveMeanAndStdWithNAForASingleValue()
        ' Channel 0 responses 2 and 4 (the empty one skipped) give mean 3.0 and sample deviation
        ' √2 ≈ 1.4; channel 1's single 20 gives NA. The third cell is the left electrode for
        ' channel 0 and the right for channel 1.
        SetItems(0, sMEst, "3,4,100,0,2", "3,4,100,0,4", "3,4,100,0,", "3,4,100,1,20")
        Assert.Equal({"100|0|3|3.0|1.4", "100|1|4|20.0|NA"}, ShowRows(0))
    End Sub

    <Fact>
    Public Sub MedianValuesListTheSortedValues()
        SetItems(0, sMEst, "3,4,100,0,70", "3,4,100,0,50", "3,4,100,0,60", "3,4,100,1,40", "3,4,100,1,20")
        ' Three values give the middle one, 60; two give their average, 30.
        Assert.Equal({"100|0|3|60.0|50.0 60.0 70.0 ", "100|1|4|30.0|20.0 40.0 "}, ShowRows(1))
    End Sub

    <Fact>
    Public Sub MeanPercentCorrectIsSortedByElectrodes()
        ' A response counts as correct when it equals the channel: (2,7) gets one of two, 50.0.
        SetItems(1, sMEst, "4,5,100,0,1", "2,7,100,0,0", "2,7,100,1,0", "2,5,100,1,1")
        Assert.Equal({"100|2|5|100.0", "100|2|7|50.0", "100|4|5|0.0"}, ShowRows(0))
    End Sub

    <Fact>
    Public Sub RankingTableSortsRightElectrodeColumns()
        SetItems(1, sMEst, "2,7,100,0,0", "2,7,100,1,0", "2,5,100,0,0", "2,5,200,1,1", "4,7,200,1,1", "4,5,100,0,1")
        ' Rows are ordered by left electrode, then pulse period; right electrodes become columns,
        ' with empty cells for untested pairs.
        Assert.Equal({"Pulse Period|El L \ El R|5|7", "100|2|100.0|50.0", "200|2|100.0|", "100|4|0.0|", "200|4||100.0"}, ShowRows(1))
    End Sub

    <Fact>
    Public Sub PlotSendsTheMedianCellsToMatlab()
        Dim sFile As String = IO.Path.GetTempFileName()
        Dim sOut As New IO.StringWriter
        Dim oldOut As IO.TextWriter = Console.Out
        Dim oldCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        IO.File.WriteAllLines(sFile, {sMEst, "3,4,100,0,50.5", "3,4,100,0,70", "3,4,100,1,20", "5,6,100,0,30"})
        ' A culture with a decimal comma must not change the numbers that MATLAB reads.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Console.SetOut(sOut)
        ' Each cell array starts with the electrode followed by its responses, and numbers keep a
        ' decimal point under de-DE.
        FWintern.Main({sFile, "0", "2"})
        Console.SetOut(oldOut)
        Threading.Thread.CurrentThread.CurrentCulture = oldCulture
        IO.File.Delete(sFile)
        Assert.Equal({"clear cellL cellR;", "cellL{1}=[3 50.5 70];cellL{2}=[5 30];", "cellR{1}=[4 20];", "PlotPitchEst(cellL,cellR);"}, Split(sOut.ToString().Trim(), Environment.NewLine))
    End Sub

    <Fact>
    Public Sub PercentageCorrectTableKeepsFirstSeenOrder()
        ' 5,3 pools into the 3,5 row and 6,2 is shown as 2|6; rows keep first-seen order, so
        ' period 200 comes last.
        SetItems(2, sMo, "3,5,100,0,1", "5,3,100,0,1", "4,4,100,1,0", "6,2,200,0,0")
        Assert.Equal({"0|100|3|5|50.0|2", "1|100|4|4|100.0|1", "0|200|2|6|100.0|1"}, ShowRows(0))
    End Sub

    <Fact>
    Public Sub PercentageCorrectMatrixPoolsEachPair()
        SetItems(2, sMo, "3,5,100,0,1", "5,3,200,1,1", "2,5,100,0,1", "3,4,100,0,0")
        ' 3,5 and 5,3 pool across periods and channels into one 50.0 cell.
        Assert.Equal({"El 1 \ El 2|4|5", "3|0.0|50.0", "2||100.0"}, ShowRows(1))
    End Sub

    <Fact>
    Public Sub ResponseDistributionCountsLeftAndRight()
        ' Response 0 counts Left and 1 Right; 2 and empty are left out, so percentages are of 4.
        SetItems(2, sMo, "3,5,100,0,0", "3,5,100,0,0", "5,3,100,0,1", "5,3,100,0,0", "5,3,100,0,2", "5,3,100,0,")
        Assert.Equal("Left:" & vbTab & "3 items" & vbTab & "75.0%" & vbNewLine & "Right:" & vbTab & "1 items" & vbTab & "25.0%", ShowMessage(2))
    End Sub

    <Fact>
    Public Sub ViewsRefuseListsWithoutItemsOrResponses()
        SetItems(0, sMEst)
        Assert.Equal("No items in the current item list!", ShowMessage(0))
        SetItems(0, sMEst, "3,4,100,0,")
        Assert.Equal("Valid reponses not found.", ShowMessage(1))
        ' Neither refusal leaves a window open.
        Assert.Equal(0, Application.OpenForms.Count)
    End Sub
End Class
