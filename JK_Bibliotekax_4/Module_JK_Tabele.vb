Public Module Module_JK_Tabele
    ' Set by the program; nothing here reads them.
    Public _Wspolpraca_Z_Optima, _Sprawdzac_Wersje As Boolean
    Public _Serwer As String = ConfigurationManager.AppSettings("Serwer")
    Public _Serwer_Integrated_Security As Boolean = ConfigurationManager.AppSettings("Serwer_Integrated_Security")
    Public _Serwer_User As String = ConfigurationManager.AppSettings("Serwer_User")
    Public _Serwer_Haslo As String = ConfigurationManager.AppSettings("Serwer_Haslo")
    Public Connection_Baza As SqlConnection
    Public Tabela_WykonajPolecenie_Baza_Command As SqlCommand
    Private Forma_Glowna As Form_Pusta

    Private Function Connection_String(Baza As String) As String
        Return "Data Source=" & _Serwer & ";Initial Catalog=" & Baza & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString()
    End Function

    ' Connects to the company database of the settings. The form's Tag tells whether it could;
    ' when not, the user is told why. The other arguments are not used here.
    Public Sub Ustal_Connection(Forma As Form_Pusta, Parametr2 As Boolean, Moduly As String, Parametr4 As Boolean)
        Forma_Glowna = Forma
        Try
            Connection_Baza = New SqlConnection(Connection_String(ConfigurationManager.AppSettings("Baza")))
            Connection_Baza.Open()
            Tabela_WykonajPolecenie_Baza_Command = New SqlCommand With {.Connection = Connection_Baza, .CommandTimeout = 15, .CommandType = CommandType.Text}
            Tabela_STAT()
            Forma.Tag = True
        Catch ex As Exception
            JK_Komunikat(_Tlo.Ostrzezenie, _Ikona.Blad, "Błąd", "Brak połączenia z bazą danych:" & vbCrLf & ex.Message, "", _Button_Ikona.Ok, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            Forma.Tag = False
        End Try
    End Sub

    ' The WHERE and ORDER BY texts go into the SQL as given. The last two arguments are not used here.
    Public Function Tabela_Select(Pola As String, Tabela As String, Warunek As String, Sortowanie As String, Parametr5 As Boolean, Parametr6 As Integer) As DataTable
        Tabela_WykonajPolecenie_Baza_Command.CommandText = "SELECT " & Pola & " FROM " & Tabela & IIf(Warunek = "", "", " WHERE " & Warunek) & IIf(Sortowanie = "", "", " ORDER BY " & Sortowanie)
        Dim Wynik As New DataTable
        Wynik.Load(Tabela_WykonajPolecenie_Baza_Command.ExecuteReader())
        Return Wynik
    End Function

    ' The server and database of Connection_Baza, in the lower status strip.
    Public Sub Tabela_STAT()
        Forma_Glowna.TSL_Baza.Text = "Serwer: " & Connection_Baza.DataSource & "  Baza: " & Connection_Baza.Database
    End Sub

    ' The ERP's companies as "Name;Database" in the form's combo, the one of Connection_Baza chosen.
    Public Sub JK_OPT_Wielofirmowosc(Forma As Form)
        Dim Combo As ComboBox = Forma.Controls("ComboBox_Bazy_Wielofirmowosc")
        Using Polaczenie As New SqlConnection(Connection_String(ConfigurationManager.AppSettings("Baza_Konfiguracyjna"))),
              Polecenie As New SqlCommand("SELECT Baz_Nazwa, Baz_NazwaBazy FROM cdn.Bazy ORDER BY Baz_Nazwa", Polaczenie)
            Polaczenie.Open()
            Using Wiersze = Polecenie.ExecuteReader()
                While Wiersze.Read()
                    Dim i = Combo.Items.Add(Wiersze(0) & ";" & Wiersze(1))
                    If Wiersze(1) = Connection_Baza.Database Then Combo.SelectedIndex = i
                End While
            End Using
        End Using
    End Sub
End Module
