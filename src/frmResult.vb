''' <summary>
''' A window that shows a result table, its ResultList, in a grid that fills it.
''' </summary>
Public Class frmResult
    Inherits Form

    Public ResultList As clsItemList
    Public PostFix As String

    Public Sub Init()
        ResultList = New clsItemList
        ResultList.Dock = DockStyle.Fill
        Controls.Add(ResultList)
        ClientSize = New Drawing.Size(640, 320)
    End Sub
End Class
