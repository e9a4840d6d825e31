Public Module JK_Struktury
    ' The program's extra parameters by name, each kept in the registry under its name.
    Public Class MyApp_Par_Dodatkowe_Class
        Inherits Dictionary(Of String, Par_Dodatkowy)

        ' Registers a parameter and stores its default when the registry holds no value yet. The
        ' third argument is not used here.
        Public Sub AddNew(Nazwa As String, Domyslna As String, Optional Opis As String = "", Optional Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Tekst, Optional Elementy As String() = Nothing)
            Me(Nazwa) = New Par_Dodatkowy With {.Nazwa = Nazwa, .Typ = Typ, .Elementy = Elementy}
            If Rejestr_Odczytaj(Nazwa, False) Is Nothing Then Rejestr_Zapisz(Nazwa, Domyslna, False)
        End Sub

        Public Class Par_Dodatkowy
            Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                Tekst
                Combo
            End Enum

            Public Nazwa As String
            Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
            Public Elementy As String()
        End Class
    End Class
End Module
