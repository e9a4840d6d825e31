' Stand-in for the ERP's COM API (namespace CDNBase), a host program that can't be had here:
' the login, the session and its objects. It keeps its data in the company's database, through
' SqlClient and the SQL Server stand-in, with the server and login of the program's settings.
Namespace CDNBase
    Public Class Application
        ' The operator and the company are looked up in the ERP's configuration database.
        Public Function Zaloguj(Operator_Kod As String, Operator_Haslo As String, Firma As String, Moduly As String) As Login
            Dim Bazy = Baza.Tabela(AppSettings("Baza_Konfiguracyjna"), "SELECT Baz_NazwaBazy FROM cdn.Bazy, cdn.Operatorzy WHERE Baz_Nazwa = @Firma AND Ope_Kod = @Kod AND Ope_Haslo = @Haslo",
                                   "@Firma", Firma, "@Kod", Operator_Kod, "@Haslo", Operator_Haslo)
            If Bazy.Rows.Count = 0 Then Throw New Exception("Nieprawidłowy operator lub firma: " & Firma)
            Return New Login With {.Baza = Bazy.Rows(0)(0)}
        End Function
    End Class

    Public Class Login
        Friend Baza As String

        Public Function CreateSession() As AdoSession
            Return New AdoSession With {.Baza = Baza}
        End Function
    End Class

    ' The objects added in a session are written by its Save; what is not saved is lost with it.
    Public Class AdoSession
        Friend Baza As String
        Friend Nowe As New List(Of Action)

        Public Function CreateObject(Nazwa As String) As Object
            Select Case Nazwa
                Case "CDN.Kontrahenci" : Return New CDNHeal.Kolekcja(Of CDNHeal.Kontrahent)(Me, "cdn.Kontrahenci")
                Case "CDN.FormyPlatnosci" : Return New CDNHeal.Kolekcja(Of CDNHeal.FormaPlatnosci)(Me, "cdn.FormyPlatnosci")
                Case "CDN.Kategorie" : Return New CDNHeal.Kategorie(Me, "cdn.Kategorie")
                Case "CDN.RejestryVat" : Return New CDNRVAT.RejestryVat(Me)
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & Nazwa)
        End Function

        Public Sub Save()
            For Each Zapisz In Nowe
                Zapisz()
            Next
            Nowe.Clear()
        End Sub
    End Class

    Friend Module Baza
        ' Runs the SQL with its parameters, given as name, value pairs, and returns its rows.
        Function Tabela(Nazwa As String, Sql As String, ParamArray Parametry() As Object) As DataTable
            Using Polaczenie As New SqlConnection("Data Source=" & AppSettings("Serwer") & ";Initial Catalog=" & Nazwa & ";user id=" & AppSettings("Serwer_User") & ";password=" & AppSettings("Serwer_Haslo")),
                  Polecenie As New SqlCommand(Sql, Polaczenie)
                For i = 0 To Parametry.Length - 1 Step 2
                    Polecenie.Parameters.AddWithValue(Parametry(i), If(Parametry(i + 1), DBNull.Value))
                Next
                Polaczenie.Open()
                Dim Wynik As New DataTable
                Wynik.Load(Polecenie.ExecuteReader())
                Return Wynik
            End Using
        End Function
    End Module
End Namespace
