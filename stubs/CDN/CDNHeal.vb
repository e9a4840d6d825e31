' Stand-in for the ERP's COM API (namespace CDNHeal): contractors, payment forms and categories,
' read from and written to the company's database.
Namespace CDNHeal
    Public Class Obiekt
        Public ID As Integer
    End Class

    Public Class Kontrahent
        Inherits Obiekt
    End Class

    Public Class FormaPlatnosci
        Inherits Obiekt
    End Class

    Public Class Kolekcja(Of T As {Obiekt, New})
        Protected Sesja As CDNBase.AdoSession, Tabela As String

        Public Sub New(Sesja As CDNBase.AdoSession, Tabela As String)
            Me.Sesja = Sesja
            Me.Tabela = Tabela
        End Sub

        ' The filter is the WHERE of the query, as given; the table's first column is its ID.
        Public Function Item(Filtr As String) As T
            Dim Wynik = CDNBase.Baza.Tabela(Sesja.Baza, "SELECT * FROM " & Tabela & " WHERE " & Filtr)
            If Wynik.Rows.Count = 0 Then Throw New Exception("Nie znaleziono: " & Filtr)
            Return New T With {.ID = Wynik.Rows(0)(0)}
        End Function
    End Class

    Public Class Kategorie
        Inherits Kolekcja(Of Kategoria)

        Public Sub New(Sesja As CDNBase.AdoSession, Tabela As String)
            MyBase.New(Sesja, Tabela)
        End Sub

        Public Function AddNew() As Kategoria
            Dim Nowa As New Kategoria
            Sesja.Nowe.Add(Sub() Nowa.ID = CDNBase.Baza.Tabela(Sesja.Baza, "INSERT INTO cdn.Kategorie (Kat_KodOgolny, Kat_KodSzczegol, Kat_Opis, Kat_Typ, Kat_Poziom) " &
                "VALUES (@KodOgolny, @Kod, @Opis, @Typ, @Poziom); SELECT last_insert_rowid()", "@KodOgolny", Nowa.KodOgolny, "@Kod", Nowa.Kod, "@Opis", Nowa.Opis, "@Typ", Nowa.Typ, "@Poziom", Nowa.Poziom).Rows(0)(0))
            Return Nowa
        End Function
    End Class

    Public Class Kategoria
        Inherits Obiekt
        Public KodOgolny, Kod, Opis As String
        Public Typ, Poziom As Integer
    End Class
End Namespace
