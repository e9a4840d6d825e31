Public Module JK_Funkcje_Graficzne
    ' A button of the form shows its FlatAppearance border while the mouse is over it.
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(Forma As Form)
        For Each Przycisk In Forma.Controls.OfType(Of Button)()
            AddHandler Przycisk.MouseEnter, Sub() Przycisk.FlatStyle = FlatStyle.Flat
            AddHandler Przycisk.MouseLeave, Sub() Przycisk.FlatStyle = FlatStyle.Standard
        Next
    End Sub
End Module
