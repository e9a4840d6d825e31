Public Module Module_Form_Status
    Public Form_Status As Form
    Public Lista As ListView

    ' Adds a line to the status window, which opens on the first line and stays open. A "#C"
    ' prefix marks an error line, shown in red. The other arguments are not used here.
    Public Sub Form_Status_Dodaj_Opis(Opis As String, Parametr2 As Boolean, Parametr3 As String, Parametr4 As Boolean, Parametr5 As Boolean)
        If Form_Status Is Nothing OrElse Form_Status.IsDisposed Then
            Lista = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .HeaderStyle = ColumnHeaderStyle.None}
            Lista.Columns.Add("", 1000)
            Form_Status = New Form With {.Text = "Status", .Size = New Size(600, 400)}
            Form_Status.Controls.Add(Lista)
            Form_Status.Show()
        End If
        Dim Wiersz = Lista.Items.Add(If(Opis.StartsWith("#C"), Opis.Substring(2), Opis))
        If Opis.StartsWith("#C") Then Wiersz.ForeColor = Color.Red
        Wiersz.EnsureVisible()
        Lista.Refresh()
    End Sub
End Module
