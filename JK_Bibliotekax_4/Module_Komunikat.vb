Public Module Module_Komunikat
    Public Enum _Tlo
        Ostrzezenie
    End Enum

    Public Enum _Ikona
        Blad = MessageBoxIcon.Error
    End Enum

    Public Enum _Button_Ikona
        Brak = -1
        Ok = MessageBoxButtons.OK
    End Enum

    ' A message box with the title, the text, the icon and the first button given; returns the
    ' answer. The other arguments are not used here.
    Public Function JK_Komunikat(Tlo As _Tlo, Ikona As _Ikona, Tytul As String, Tresc As String, Przycisk1 As String, Przycisk1_Ikona As _Button_Ikona,
                                 Przycisk2 As String, Przycisk2_Ikona As _Button_Ikona, Parametr9 As Boolean, Parametr10 As Integer, Parametr11 As DialogResult,
                                 Parametr12 As Integer, Przycisk3 As String, Przycisk3_Ikona As _Button_Ikona, Parametr15 As Object) As DialogResult
        Return MessageBox.Show(Tresc, Tytul, CType(Przycisk1_Ikona, MessageBoxButtons), CType(Ikona, MessageBoxIcon))
    End Function
End Module
