Imports JK_ImportVAT_Evbefen

' Starts the SQL Server stand-in on the port of the tests' settings, with a new data folder.
Public Class Serwer
    Implements IDisposable
    ''' <summary>
    ''' The folder is new, named by a GUID under the temp path, so the server seeds it from
    ''' seed.sql; the DLL path is relative to the test run's working directory.
    ''' </summary>
    Private Proces As Process = Process.Start("dotnet", "../../../../stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 " & IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString()))

    Public Sub New()
        ' Polls until a TCP connect to port 14330 succeeds, at most 100 tries 100 ms apart, so the
        ' server is listening before the tests go on.
        For i = 1 To 100
            Try
                Using Klient As New Net.Sockets.TcpClient("127.0.0.1", 14330)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Proces.Kill()
    End Sub
End Class

''' <summary>
''' As an xUnit class fixture, one Serwer starts before this class's first test and is disposed
''' after its last, so all tests share one set of databases and see each other's saved entries.
''' </summary>
Public Class Testy
    Implements IClassFixture(Of Serwer)
    ''' <summary>
    ''' Must equal the names the program registers its parameters under: the options panel tags each
    ''' field with that name, and the registry stores the value under it.
    ''' </summary>
    Const Kategorie = "Automatycznie dodaj brakujace kategorie <Tak/Nie>", Kontrahent = "Domyślny kontrahent - KOD"

    ' Answers the next modal window as a user would.
    Sub Odpowiedz(Odpowiedz As Action(Of Form))
        ' A Windows Forms timer ticks on the UI thread and keeps ticking inside a modal window's
        ' message loop, so it must be armed before the call that opens the window; it disposes
        ' itself at the first modal form found, so it answers one window only.
        Dim Zegar As New Timer With {.Interval = 100}
        AddHandler Zegar.Tick, Sub()
                                   Dim Okno = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal)
                                   If Okno Is Nothing Then Return
                                   Zegar.Dispose()
                                   Odpowiedz(Okno)
                               End Sub
        Zegar.Start()
    End Sub

    ' Opens the file through the dialog, or cancels it when there is no file.
    Sub Otworz(Forma As Form1, Sciezka As String)
        Odpowiedz(Sub(Okno)
                      If Sciezka Is Nothing Then Okno.Close() : Return
                      Okno.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "*.WRI").Text = Sciezka
                      Okno.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                  End Sub)
        Forma.Button_Wczytaj.PerformClick()
    End Sub

    Function Plik(Tresc As String) As String
        ' GetTempFileName creates an empty file; the path with ".WRI" added is another, new file,
        ' written in code page 1250, where letters such as Ł take one byte.
        Dim Sciezka = IO.Path.GetTempFileName() & ".WRI"
        IO.File.WriteAllText(Sciezka, Tresc, Text.Encoding.GetEncoding(1250))
        Return Sciezka
    End Function

    Function Naglowek(Numer As String, Optional Korekta As String = "", Optional Data As String = "01.12.2026") As String
        ' Fixed width: a 13-character prefix and four 10-character dates put the number at
        ' character 54 and the correction number at 64.
        Return "KSBAZASP     " & Data.PadRight(10) & "02.12.2026" & "03.12.2026" & "15.12.2026" & Numer.PadRight(10) & Korekta.PadRight(10) & vbCrLf
    End Function

    Function Linia(Kategoria As String, Stawka As String, Netto As String, Vat As String) As String
        ' An 8-character prefix, the category in 9, 12 spaces, the rate in 7, then the net and VAT
        ' amounts right-aligned in 12 each.
        Return "KSBAZAAA" & Kategoria.PadRight(9) & Space(12) & Stawka.PadRight(7) & Netto.PadLeft(12) & Vat.PadLeft(12) & vbCrLf
    End Function

    ' Opens the file in a new main window and imports it; returns the status window's lines,
    ' an error line with its "#C" mark.
    Function Importuj(Tresc As String) As String()
        Using Forma As New Form1
            Forma.Show()
            Otworz(Forma, Plik(Tresc))
            ' Lista is Nothing until the status window gets its first line, and the window stays
            ' open between imports, so clearing it leaves only this import's lines.
            Lista?.Items.Clear()
            Forma.Button_Zapisz.PerformClick()
            Assert.False(Forma.Button_Zapisz.Enabled)
            ' Red rows get "#C" back, so lines compare with the text given to
            ' Form_Status_Dodaj_Opis.
            Return Lista.Items.Cast(Of ListViewItem).Select(Function(w) If(w.ForeColor = Drawing.Color.Red, "#C", "") & w.Text).ToArray()
        End Using
    End Function

    Function Wpisy(Warunek As String) As DataRow()
        ' The LEFT JOINs give one row per line of an entry, in Ele_ID order, and one row of nulls
        ' for an entry with no lines; the query goes through Connection_Baza, whatever database it
        ' points at.
        Return Tabela_Select("*", "cdn.RejestryVat LEFT JOIN cdn.RejestryVatElementy ON Ele_RejID = Rej_ID LEFT JOIN cdn.Kategorie ON Kat_ID = Ele_KatID", Warunek, "Ele_ID", False, 0).Select()
    End Function

    <Fact>
    Sub Program_otwiera_okno_glowne()
        Using Forma As New Form1
            Forma.Show()
            Assert.Equal("Import VAT z WRI [DEMO ver.1.0.0.0]", Forma.Text)
            Assert.Equal({"Firma Demo;CDN_Firma_Demo", "Firma Druga;CDN_Firma_Druga"}, Forma.ComboBox_Bazy_Wielofirmowosc.Items.Cast(Of String))
            Assert.True(Forma.SS_Gorny.Visible And Forma.SS_Dolny.Visible)
            Assert.Contains("CDN_Firma_Demo", Forma.TSL_Baza.Text)
        End Using
    End Sub

    <Fact>
    Sub Bez_bazy_komunikat()
        Dim Serwer = _Serwer, Tytul = ""
        ' Port 1 makes the connection fail; _Serwer is module state that Connection_String reads,
        ' so Finally puts it back for the later tests.
        _Serwer = "localhost,1"
        Try
            Using Forma As New Form_Pusta
                Odpowiedz(Sub(Okno)
                              Tytul = Okno.Text
                              Okno.Close()
                          End Sub)
                Ustal_Connection(Forma, True, "KB;KP", True)
                Assert.Equal("Błąd", Tytul)
                Assert.False(Forma.Tag)
            End Using
        Finally
            _Serwer = Serwer
        End Try
    End Sub

    <Fact>
    Sub Otwarcie_pliku_i_anulowanie()
        Using Forma As New Form1
            Forma.Show()
            Otworz(Forma, Plik(Naglowek("A/1") & Linia("TOWARY", "23", "100.00", "23.00") & Naglowek("A/2") & Linia("TOWARY", "8", "10.00", "0.80")))
            Assert.True(Forma.Button_Zapisz.Enabled)
            Assert.Equal("Rozpocznij import, liczba faktur: 2", Forma.Button_Zapisz.Text)
            Otworz(Forma, Nothing)
            Assert.False(Forma.Button_Zapisz.Enabled)
            Assert.Equal("Rozpocznij import", Forma.Button_Zapisz.Text)
        End Using
    End Sub

    <Fact>
    Sub Podzial_na_dokumenty_i_linie()
        Using Forma As New Form1
            Forma.Show()
            Otworz(Forma, Plik(Linia("PRZED", "23", "1.00", "0.23") & Naglowek("B/1") & Linia("B1", "23", "1.00", "0.23") & "KSBAZAXXinny" &
                              "KSBAZAE" & Naglowek("B/2") & Linia("B2", "23", "1.00", "0.23") & Linia("B2", "8", "1.00", "0.08")))
            Dim Faktury = CType(GetType(Form1).GetField("tbl_Faktury", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Forma), ArrayList)
            ' Mid at 48 finds the number that Naglowek wrote at 54, six characters on, matching
            ' the dropped "KSBAZA" that the "AAPRZED" check shows for lines; the PRZED line before
            ' the first header counts with B/1.
            Assert.Equal({"B/1", "B/2"}, Faktury.Cast(Of Object()).Select(Function(f) Mid(f(0), 48, 10).Trim))
            Assert.Equal({2, 2}, Faktury.Cast(Of Object()).Select(Function(f) CType(f(1), ArrayList).Count))
            Assert.StartsWith("AAPRZED", CType(Faktury(0), Object())(1)(0))
        End Using
    End Sub

    <Fact>
    Sub Import_zapisuje_wpisy_VAT()
        Dim Log = Importuj(Naglowek("FŁ/1") & Linia("TOWARY", "23", "100.00", "23.00") & Linia("NOWA1", "ZW", "50.00", "0.00") &
                           Naglowek("FŁ/2", "FŁ/1") & Linia("TOWARY", "8", "-10.50", "-0.84"))
        Assert.Contains("Generuję zapisy vat (2 z 2) dokument: FŁ/2      ", Log)
        Assert.DoesNotContain(Log, Function(l) l.StartsWith("#CBłąd"))
        Dim Wiersze = Wpisy("Rej_Dokument LIKE 'FŁ/%'")
        ' These rows show that the header's first date goes to Rej_DataZap, the second to
        ' Rej_DataWys, the third to Rej_DataOpe and the fourth to Rej_Termin; "ZW" is stored as
        ' rate 0 with flag 1, and "-10,5" needs a culture whose decimal separator is a comma.
        Assert.Equal({"FŁ/1|2026-12-01|2026-12-03|2026-12-02|2026-12-15|2|0||1|23|2|100|23|TOWARY",
                      "FŁ/1|2026-12-01|2026-12-03|2026-12-02|2026-12-15|2|0||1|0|1|50|0|NOWA1",
                      "FŁ/2|2026-12-01|2026-12-03|2026-12-02|2026-12-15|2|1|FŁ/1|1|8|2|-10,5|-0,84|TOWARY"},
                     Wiersze.Select(Function(w) String.Join("|", w!Rej_Dokument.Trim, w!Rej_DataZap, w!Rej_DataOpe, w!Rej_DataWys, w!Rej_Termin, w!Rej_FPlID, w!Rej_Korekta,
                                                            w!Rej_KorektaDo, w!Rej_PodID, w!Ele_Stawka, w!Ele_Flaga, w!Ele_Netto, w!Ele_VAT, w!Kat_KodSzczegol)))
    End Sub

    <Fact>
    Sub Duplikaty_limit_DEMO_i_bledna_data()
        Dim Tresc = Naglowek("D/1") & Linia("TOWARY", "23", "1.00", "0.23")
        Importuj(Tresc)
        ' Importing the same file again is refused with the ID of the first entry, and still only
        ' one entry exists.
        Assert.Contains("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & Wpisy("TRIM(Rej_Dokument) = 'D/1'").Single()!Rej_ID, Importuj(Tresc))
        Assert.Single(Wpisy("TRIM(Rej_Dokument) = 'D/1'"))

        ' Eleven headers without lines: the DEMO limit stops after ten saved entries and logs the
        ' limit as the last line.
        Dim Log = Importuj(String.Concat(Enumerable.Range(1, 11).Select(Function(i) Naglowek("L/" & i))))
        Assert.Equal("#CWersja DEMO przenosi max 10 dokumentów!", Log.Last())
        Assert.Equal(10, Wpisy("Rej_Dokument LIKE 'L/%'").Length)

        ' "1.12.2026" has 9 characters and is padded with a space; the import logs an error and
        ' saves nothing.
        Assert.Contains(Importuj(Naglowek("Z/1", "", "1.12.2026")), Function(l) l.StartsWith("#CBłąd! => "))
        Assert.Empty(Wpisy("TRIM(Rej_Dokument) = 'Z/1'"))
    End Sub

    <Fact>
    Sub Wybor_firmy()
        Using Forma As New Form1
            Forma.Show()
            ' At level 2 a change of the combo reconnects; back at 0, choosing index 0 leaves the
            ' connection on the second company.
            _Licencja_WersjaNr = 2
            Try
                Forma.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 1
                Assert.Equal("CDN_Firma_Druga", Connection_Baza.Database)
                Assert.Contains("CDN_Firma_Druga", Forma.TSL_Baza.Text)
                Assert.Equal("1", Tabela_Select("Fir_Wartosc", "cdn.Firma", "fir_numer=1494", "", False, 0).Rows(0)(0))
            Finally
                _Licencja_WersjaNr = 0
            End Try
            Forma.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
            Assert.Equal("CDN_Firma_Druga", Connection_Baza.Database)
        End Using
    End Sub

    <Fact>
    Sub Opcje_importu()
        Try
            Using Forma As New Form1
                Forma.Show()
                Forma.TSL_Opcje.PerformClick()
                Dim Pola = Forma._Form_Opcje.Controls
                Assert.Equal("Tak", Pola.OfType(Of ComboBox).Single(Function(p) p.Tag = Kategorie).Text)
                Pola.OfType(Of TextBox).Single(Function(p) p.Tag = Kontrahent).Text = "ABC"
                Pola.OfType(Of ComboBox).Single(Function(p) p.Tag = Kategorie).SelectedItem = "Nie"
                Pola.OfType(Of Button).Single().PerformClick()
            End Using
            Assert.Equal("Nie", Rejestr_Odczytaj(Kategorie, False))
            Importuj(Naglowek("O/1") & Linia("NOWA2", "23", "1.00", "0.23"))
            Dim Wpis = Wpisy("TRIM(Rej_Dokument) = 'O/1'").Single()
            ' 2L, because the SQL Server stub sends whole numbers as bigint; the contractor
            ' differs from the 1 of the import test after its code was set to "ABC", and with
            ' categories off NOWA2 gets none and none is added.
            Assert.Equal({2L, DBNull.Value}, {Wpis!Rej_PodID, Wpis!Ele_KatID})
            Assert.Empty(Tabela_Select("*", "cdn.Kategorie", "Kat_KodSzczegol = 'NOWA2'", "", False, 0).Rows)
        Finally
            ' The registry keeps values across tests and runs, so both options are written back.
            Rejestr_Zapisz(Kontrahent, "!NIEOKREŚLONY!", False)
            Rejestr_Zapisz(Kategorie, "TAK", False)
        End Try
    End Sub
End Class
