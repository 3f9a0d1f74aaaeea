Module FWintern
    ''' <summary>The current item list: a row per trial.</summary>
    Public ItemList As clsItemList
    ''' <summary>The experiment type, 0, 1 or 2.</summary>
    Public glExpType As Integer
    ''' <summary>True once the program holds a link to MATLAB.</summary>
    Public gblnOutputStable As Boolean
    Private objMatlab As Object

    ''' <summary>
    ''' ExpSuite.exe ITEMLIST EXPTYPE VIEW: reads the item list (first line the column names, then
    ''' a line per item, fields separated by commas) and shows the result that VIEW picks.
    ''' </summary>
    Public Sub Main(ByVal sArgs() As String)
        Dim sLines() As String
        Dim sFields() As String
        Dim xi As Integer
        Dim yi As Integer

        If sArgs.Length < 3 Then
            Console.WriteLine("Usage: ExpSuite.exe ITEMLIST EXPTYPE VIEW")
            Exit Sub
        End If
        ItemList = New clsItemList
        sLines = IO.File.ReadAllLines(sArgs(0))
        sFields = Split(sLines(0), ",")
        For yi = 0 To UBound(sFields)
            ItemList.AddCol(Trim(sFields(yi)), clsItemList.ItemListFlags.ifString, "", 0, 0)
        Next yi
        ItemList.ItemCount = UBound(sLines)
        For xi = 1 To UBound(sLines)
            sFields = Split(sLines(xi), ",")
            For yi = 0 To UBound(sFields)
                ItemList.Item(xi - 1, yi) = Trim(sFields(yi))
            Next yi
        Next xi
        glExpType = CInt(sArgs(1))
        Try
            objMatlab = CreateObject("Matlab.Application")
            gblnOutputStable = True
        Catch
        End Try
        Result.Execute(CInt(sArgs(2)))
        If Application.OpenForms.Count > 0 Then Application.Run(Application.OpenForms(0))
    End Sub

    ''' <summary>
    ''' The number as text with a point as decimal separator, for example 77.8 or 75.0.
    ''' </summary>
    Public Function TStr(ByVal sValue As Double) As String
        TStr = sValue.ToString("0.0", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The upper bound of the array, -1 when it holds nothing.</summary>
    Public Function GetUbound(ByVal sArr() As Double) As Integer
        If sArr Is Nothing Then GetUbound = -1 Else GetUbound = UBound(sArr)
    End Function

    ''' <summary>
    ''' Sends one command line to MATLAB and returns its output: "" when the command ran.
    ''' </summary>
    Public Function Matlab(ByVal sCommand As String) As String
        Matlab = objMatlab.Execute(sCommand)
    End Function
End Module
