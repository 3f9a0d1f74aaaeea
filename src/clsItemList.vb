''' <summary>
''' A list of items, a row each, in named columns of text, shown in its own details view.
''' </summary>
Public Class clsItemList
    Inherits ListView

    Public Enum ItemListFlags
        ifString
    End Enum

    Public Sub New()
        View = View.Details
        GridLines = True
    End Sub

    ''' <summary>Adds a column at the right; rows that exist get an empty cell there.</summary>
    Public Sub AddCol(ByVal sName As String, ByVal lFlags As ItemListFlags, ByVal sDefault As String, ByVal lMin As Integer, ByVal lMax As Integer)
        Dim xi As Integer

        Columns.Add(sName, sName)
        For xi = 0 To Items.Count - 1
            If Items(xi).SubItems.Count < Columns.Count Then Items(xi).SubItems.Add("")
        Next xi
    End Sub

    Public Property ItemCount() As Integer
        Get
            ItemCount = Items.Count
        End Get
        Set(ByVal lValue As Integer)
            Dim xi As Integer
            Dim lvi As ListViewItem

            Do While Items.Count < lValue
                lvi = Items.Add("")
                For xi = 2 To Columns.Count
                    lvi.SubItems.Add("")
                Next xi
            Loop
        End Set
    End Property

    Public Property Item(ByVal lRow As Integer, ByVal lCol As Integer) As String
        Get
            Item = Items(lRow).SubItems(lCol).Text
        End Get
        Set(ByVal sValue As String)
            Items(lRow).SubItems(lCol).Text = sValue
        End Set
    End Property

    Public ReadOnly Property Item(ByVal lRow As Integer, ByVal sCol As String) As String
        Get
            Item = Item(lRow, Columns.IndexOfKey(sCol))
        End Get
    End Property

    ''' <summary>Makes each column as wide as its header and its widest cell.</summary>
    Public Sub SetOptimalColWidth()
        Dim xi As Integer
        Dim yi As Integer
        Dim lWidth As Integer

        For xi = 0 To Columns.Count - 1
            lWidth = TextRenderer.MeasureText(Columns(xi).Text, Font).Width
            For yi = 0 To Items.Count - 1
                lWidth = Math.Max(lWidth, TextRenderer.MeasureText(Items(yi).SubItems(xi).Text, Font).Width)
            Next yi
            Columns(xi).Width = lWidth + 12
        Next xi
    End Sub
End Class
