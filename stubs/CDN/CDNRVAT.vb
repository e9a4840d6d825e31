' Stand-in for the ERP's COM API (namespace CDNRVAT): the VAT register's entries and their lines,
' written to the company's database.
Namespace CDNRVAT
    Public Class RejestryVat
        Private Sesja As CDNBase.AdoSession

        Public Sub New(Sesja As CDNBase.AdoSession)
            Me.Sesja = Sesja
        End Sub

        Public Function AddNew() As VATClass
            Dim Nowy As New VATClass With {.Baza = Sesja.Baza}
            Sesja.Nowe.Add(AddressOf Nowy.Zapisz)
            Return Nowy
        End Function
    End Class

    Public Class VATClass
        Friend Baza As String
        Public PodID, JPK_FA, Typ, Korekta As Integer
        Public Podmiot As CDNHeal.Kontrahent
        Public FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public Dokument, Rejestr, KorektaDo As String
        Public DataZap, DataOpe, DataWys, Termin As Date
        Public Elementy As New Elementy

        ' The IDs of the saved entries with the same document number and contractor; empty when none.
        Public Function SprawdzDuplikatVATEx(Tryb As Integer) As String
            Dim Wynik = CDNBase.Baza.Tabela(Baza, "SELECT Rej_ID FROM cdn.RejestryVat WHERE Rej_Dokument = @Dokument AND Rej_PodID = @PodID", "@Dokument", Dokument, "@PodID", PodID)
            Return String.Join(", ", Wynik.Rows.Cast(Of DataRow).Select(Function(Wiersz) Wiersz(0)))
        End Function

        Friend Sub Zapisz()
            Dim ID = CDNBase.Baza.Tabela(Baza, "INSERT INTO cdn.RejestryVat (Rej_PodID, Rej_JPK_FA, Rej_Dokument, Rej_Typ, Rej_Rejestr, Rej_DataZap, Rej_DataOpe, Rej_DataWys, Rej_FPlID, Rej_Termin, Rej_Korekta, Rej_KorektaDo) " &
                "VALUES (@PodID, @JPK_FA, @Dokument, @Typ, @Rejestr, @DataZap, @DataOpe, @DataWys, @FPlID, @Termin, @Korekta, @KorektaDo); SELECT last_insert_rowid()",
                "@PodID", PodID, "@JPK_FA", JPK_FA, "@Dokument", Dokument, "@Typ", Typ, "@Rejestr", Rejestr, "@DataZap", DataZap.ToString("yyyy-MM-dd"), "@DataOpe", DataOpe.ToString("yyyy-MM-dd"),
                "@DataWys", DataWys.ToString("yyyy-MM-dd"), "@FPlID", FormaPlatnosci?.ID, "@Termin", Termin.ToString("yyyy-MM-dd"), "@Korekta", Korekta, "@KorektaDo", KorektaDo).Rows(0)(0)
            For Each Element In Elementy
                CDNBase.Baza.Tabela(Baza, "INSERT INTO cdn.RejestryVatElementy (Ele_RejID, Ele_Stawka, Ele_Flaga, Ele_Odliczenia, Ele_Netto, Ele_VAT, Ele_KatID) VALUES (@RejID, @Stawka, @Flaga, @Odliczenia, @Netto, @VAT, @KatID)",
                    "@RejID", ID, "@Stawka", Element.Stawka, "@Flaga", Element.Flaga, "@Odliczenia", Element.Odliczenia, "@Netto", Element.Netto, "@VAT", Element.VAT, "@KatID", Element.Kategoria?.ID)
            Next
        End Sub
    End Class

    Public Class Elementy
        Inherits List(Of VATElement)

        Public Function AddNew() As VATElement
            Dim Nowy As New VATElement
            Add(Nowy)
            Return Nowy
        End Function
    End Class

    Public Class VATElement
        Public Stawka, Netto, VAT As Double
        Public Flaga, Odliczenia As Integer
        Public Kategoria As CDNHeal.Kategoria
    End Class
End Namespace
