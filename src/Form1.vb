' Imports purchase VAT register entries from a fixed-width WRI text file into the accounting
' database through the CDN COM objects. Wczytaj_PLIK reads the chosen file, groups each header
' record with the item records that follow it, stores the groups in tbl_Faktury and enables the
' import button. Zapisz_PLIK then logs in to the company picked in the combo box and calls
' Dodaj_Vat, which builds one VAT document per header with one element per item. Each document is
' saved unless a duplicate is reported. Progress and errors go to the status strip and the status
' log, and the demo flag read on load caps an import at ten documents.
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports CDNBase
Imports JK_Bibliotekax_4.module_jk_progres

Imports System.Data.SqlClient
Imports System.Math

Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_Komunikat

Public Class Form1
    Public GenerujDokumenty_BLAD As Boolean = False
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    Public _DataTable As New DataTable
    Private Podmioty
    ''' <summary>
    ''' Starts True and is replaced in Form1_Load by the license state; while True, Dodaj_Vat stops
    ''' after the tenth document.
    ''' </summary>
    Public demo As Boolean = True
    Public _load As Boolean = True
    Dim sesja_KNT As AdoSession
    Dim mapowanie_FPL As ArrayList = New ArrayList
    Dim typ_pliku_WRI() As String
    Dim sprawdzanie_NIP As Boolean = True

    ''' <summary>
    ''' Wczytaj_PLIK fills this with one two-element array per document: index 0 is the header
    ''' record text and index 1 is an ArrayList of that document's item record strings. Dodaj_Vat
    ''' relies on exactly this shape.
    ''' </summary>
    Dim tbl_Faktury As ArrayList = New ArrayList
    Dim tbl_Towary As ArrayList = New ArrayList
    Dim czy_pytac_FPL As Boolean = True

    Public Sub New()
        InitializeComponent()

        ' Dodaj_Vat reads both settings back through Rejestr_Odczytaj under these exact names, so
        ' a renamed key here must be renamed there too. The second setting is offered as a Tak/Nie
        ' combo.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Domyślny kontrahent - KOD", "!NIEOKREŚLONY!")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Automatycznie dodaj brakujace kategorie <Tak/Nie>", "TAK", "", MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Combo, {"Tak", "Nie"})
        JK_Bibliotekax_4.JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)

        JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Optima = True
        JK_Bibliotekax_4.Module_JK_Tabele._Sprawdzac_Wersje = True
        Module_JK_Tabele.Ustal_Connection(Me, True, "KB;KP", True)

        ' If the form's Tag is False once the connection setup above has run, End terminates the
        ' whole application before the form is shown.
        If Me.Tag = False Then
            End
        End If
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        SS_Gorny.Visible = True
        SS_Dolny.Visible = True

        demo = Module_JK_Licencja._Czy_Wersja_Demo

        ' Rejestr_Zapisz stores the "Parametry2" value built from the current time.
        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)

        Me.Text = "Import VAT z WRI [" & Module_JK_Licencja._Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"

        JK_OPT_Wielofirmowosc(Me)
        My.Application.DoEvents()

        ' A "1" in Fir_Wartosc turns NIP checking on and any other value turns it off. With no
        ' matching row the field keeps its default of True.
        Dim t As DataTable = Tabela_Select("Fir_Wartosc", "cdn.Firma", "fir_numer=1494", "", False, 0)
        If t.Rows.Count > 0 Then
            sprawdzanie_NIP = IIf(t.Rows(0).Item("Fir_Wartosc") = "1", True, False)
        End If

        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub

    Sub Dodaj_Vat()
        Dim Kontrahent As CDNHeal.Kontrahent
        Dim Dokument As CDNRVAT.VATClass
        Dim Pozycja As CDNRVAT.VATElement
        Dim Licznik_Dokumentow As Integer = 0
        ' With no loaded documents, nothing is logged and no session is opened; only the status
        ' label is reset at the end.
        If tbl_Faktury.Count > 0 Then
            Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & tbl_Faktury.Count, False, "", False, False)
            If demo Then
                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)
            End If

            'pobieram domyślnego kontrahenta
            JK_OPT_Sesja = JK_OPT_Login.CreateSession
            ' The default counterparty is looked up once by the code stored in the settings, with
            ' single quotes doubled for the filter. The same object is then attached to every
            ' document.
            Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod = '" & Rejestr_Odczytaj("Domyślny kontrahent - KOD", False).ToString.Trim.Replace("'", "''") & "'")


            ' Only the text "TAK", after trimming and upper-casing, enables the option, so the
            ' combo value "Tak" counts as yes and anything else as no.
            Dim Automatycznie_dodaj_brakujace_kategorie As Boolean = IIf(Rejestr_Odczytaj("Automatycznie dodaj brakujace kategorie <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK", True, False)

            For Each wiersz As Object In tbl_Faktury
                Try
                    ' The counter rises before the document is processed, so failed and duplicate
                    ' documents also count toward the progress figure and the demo limit.
                    Licznik_Dokumentow = Licznik_Dokumentow + 1
                    Dim Naglowek_Dokumentu As String = CType(wiersz(0), String)
                    ' The header is fixed-width: the number is ten characters from position 48,
                    ' the dates start at 8, 18, 28 and 38, and a corrected-document number is at
                    ' 58.
                    Dim Dokument_Numer = Mid(Naglowek_Dokumentu, 48, 10)
                    TSL_Status.Text = "Generuję zapisy vat (" & Licznik_Dokumentow & " z " & tbl_Faktury.Count & ") dokument: " & Dokument_Numer
                    Form_Status_Dodaj_Opis(TSL_Status.Text, False, "", False, False)
                    My.Application.DoEvents()

                    Try
                        ' Every document gets a new session, so the Save below commits only the
                        ' objects created for that document.
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession
                        Dokument = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                        Dokument.PodID = Kontrahent.ID
                        Dokument.Podmiot = Kontrahent
                        ' Every imported document is recorded as a purchase (Typ 1) in the
                        ' register named Zakup, with JPK_FA set to 1.
                        Dokument.JPK_FA = 1
                        Dokument.Dokument = Dokument_Numer
                        Dokument.Typ = 1    '1 zakup, 2 sprzedaż
                        Dokument.Rejestr = "Zakup"

                        Try
                            ' Each date is taken as dd?mm?yyyy, ignoring the separators at
                            ' positions 3 and 6, and rebuilt as yyyy-mm-dd. The trim runs before
                            ' the inner Mid, so a leading space shifts every part. A failure here
                            ' is logged and passed on, so the document is not saved.
                            Dokument.DataZap = Mid(Mid(Naglowek_Dokumentu, 8, 10).Trim, 7, 4) & "-" & Mid(Mid(Naglowek_Dokumentu, 8, 10).Trim, 4, 2) & "-" & Mid(Mid(Naglowek_Dokumentu, 8, 10).Trim, 1, 2)
                            Dokument.DataOpe = Mid(Mid(Naglowek_Dokumentu, 28, 10).Trim, 7, 4) & "-" & Mid(Mid(Naglowek_Dokumentu, 28, 10).Trim, 4, 2) & "-" & Mid(Mid(Naglowek_Dokumentu, 28, 10).Trim, 1, 2)
                            Dokument.DataWys = Mid(Mid(Naglowek_Dokumentu, 18, 10).Trim, 7, 4) & "-" & Mid(Mid(Naglowek_Dokumentu, 18, 10).Trim, 4, 2) & "-" & Mid(Mid(Naglowek_Dokumentu, 18, 10).Trim, 1, 2)
                            oo()
                        Catch ex As Exception
                            Form_Status_Dodaj_Opis("#CBłąd! => " & wiersz(0).ToString, False, "", False, False)
                            Throw
                        End Try

                        ' Every document gets the payment method whose name is 'przelew'.
                        Dokument.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")

                        ' The due date is rebuilt the same way as the other dates. It sits outside
                        ' the inner Try, so a bad value here goes straight to the catch that logs
                        ' the VAT error.
                        Dokument.Termin = Mid(Mid(Naglowek_Dokumentu, 38, 10).Trim, 7, 4) & "-" & Mid(Mid(Naglowek_Dokumentu, 38, 10).Trim, 4, 2) & "-" & Mid(Mid(Naglowek_Dokumentu, 38, 10).Trim, 1, 2)
                        ' A non-blank field at position 58 marks the document as a correction and
                        ' keeps that field as the number of the corrected document. A blank field
                        ' leaves an ordinary invoice.
                        If Mid(Naglowek_Dokumentu, 58, 10).Trim <> "" Then
                            Dokument.Korekta = 1
                            Dokument.KorektaDo = Mid(Naglowek_Dokumentu, 58, 10).Trim
                        End If

                        For Each rekord As String In CType(wiersz(1), IEnumerable)

                            Pozycja = Dokument.Elementy.AddNew
                            ' The rate is read from five characters at position 24. "ZW" gives
                            ' rate 0 with Flaga 1. Any other text, for example "23.00", becomes
                            ' "23,00" and gets Flaga 2.
                            Dim Stawka As String = Mid(rekord, 24, 5).Trim
                            Select Case Stawka.ToUpper
                                Case "ZW"
                                    Pozycja.Stawka = 0
                                    Pozycja.Flaga = 1
                                Case Else
                                    Pozycja.Stawka = Stawka.Replace(".", ",")
                                    Pozycja.Flaga = 2
                            End Select

                            Pozycja.Odliczenia = 1

                            ' Net and VAT amounts are twelve characters each, at positions 31 and
                            ' 43. The dot is swapped for a comma before CDbl, so "100.50" converts
                            ' to 100.5 under a culture that uses a comma as the decimal separator.
                            Pozycja.Netto = CDbl(Mid(rekord, 31, 12).Trim.Replace(".", ","))
                            Pozycja.VAT = CDbl(Mid(rekord, 43, 12).Trim.Replace(".", ","))

                            ' With the option off, no category is set on the element.
                            If Automatycznie_dodaj_brakujace_kategorie Then
                                Try
                                    ' A failed lookup of the nine-character code at position 3 is
                                    ' taken to mean the category is missing. It is then created in
                                    ' its own session as a level-1 category with Typ 1, saved, and
                                    ' looked up again in the document session.
                                    Pozycja.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_KodSzczegol = '" & Mid(rekord, 3, 9).Trim.Replace("'", "''") & "'")
                                Catch ex As Exception
                                    Dim Sesja_Kategorii = JK_OPT_Login.CreateSession
                                    Dim Obiekt_Kategorii As CDNHeal.Kategorie = Sesja_Kategorii.CreateObject("CDN.Kategorie")
                                    Dim Nowa_Kategoria As CDNHeal.Kategoria
                                    Nowa_Kategoria = Obiekt_Kategorii.AddNew
                                    Nowa_Kategoria.KodOgolny = Mid(rekord, 3, 9).Trim
                                    Nowa_Kategoria.Kod = Mid(rekord, 3, 9).Trim
                                    Nowa_Kategoria.Opis = ""
                                    Nowa_Kategoria.Typ = 1
                                    Nowa_Kategoria.Poziom = 1
                                    Sesja_Kategorii.Save()

                                    Pozycja.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_KodSzczegol = '" & Mid(rekord, 3, 9).Trim.Replace("'", "''") & "'")
                                End Try
                            End If

                        Next
                        ' An empty string from the duplicate check lets the document be saved. Any
                        ' other result names the clashing documents; it is logged and the document
                        ' is left unsaved.
                        Dim Dokument_zdublowany = Dokument.SprawdzDuplikatVATEx(0)
                        If Dokument_zdublowany = "" Then
                            JK_OPT_Sesja.Save()
                        Else
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & Dokument_zdublowany, False, "", False, False)
                        End If
                    Catch ex As Exception
                        ' When the COM error wraps an inner exception, its message is logged as
                        ' well, followed by the raw header text.
                        If Not IsNothing(ex.InnerException) Then
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message & vbCrLf & wiersz(0).ToString, False, "", False, False)
                        Else
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & wiersz(0).ToString, False, "", False, False)
                        End If
                    End Try
                    ' The demo limit is checked after each document, whether or not it was saved,
                    ' so at most ten headers are processed.
                    If Licznik_Dokumentow >= 10 And demo = True Then
                        Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!", False, "", False, False)
                        Exit For
                    End If
                Catch ex As Exception
                    ' Catches what escapes the inner handler so that one bad header does not stop
                    ' the loop.
                    Form_Status_Dodaj_Opis("#CBłąd! => " & wiersz(0).ToString, False, "", False, False)
                End Try
            Next

            ' Logs out after the loop, including after a demo-limit exit.
            JK_Bibliotekax_4.JK_Module_Optima.Wylogowanie(Nothing, False)
            My.Application.DoEvents()
        End If
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub

    ''' <summary>
    ''' Reads the selected WRI file into tbl_Faktury and enables the import button only after a
    ''' successful parse.
    ''' </summary>
    Private Sub Wczytaj_PLIK()
        Button_Zapisz.Text = "Rozpocznij import"
        _DataTable = New DataTable
        Button_Zapisz.Enabled = False
        OpenFileDialog1.Filter = "Plik WRI|*.WRI"
        ' "*.WRI" acts as a marker: if the file name is still this after the dialog closes,
        ' nothing was chosen and no parsing happens.
        OpenFileDialog1.FileName = "*.WRI"

        OpenFileDialog1.ShowDialog()
        Me.Refresh()

        ' The previous list is cleared before the check, so cancelling the dialog also drops
        ' documents loaded earlier.
        tbl_Faktury = New ArrayList
        If OpenFileDialog1.FileName <> "*.WRI" Then

            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try
                ' WRI files are decoded as Windows-1250 so that Polish characters survive.
                Dim encoding = System.Text.Encoding.GetEncoding("Windows-1250")
                Dim reader As System.IO.StreamReader
                reader = New System.IO.StreamReader(OpenFileDialog1.FileName, encoding)

                Dim Poprawne As Boolean = False

                Dim Lista_Dokumentow_temp = New ArrayList
                Dim Lista_Dokumentow = New ArrayList
                Dim Lista_Pozycji = New ArrayList

                Dim Zawartosc_Pliku = reader.ReadToEnd()

                ' The file's first two characters form the prefix of its separators. If a file
                ' begins with "AB", it is split first on "ABBAZAE" and each part then on "ABBAZA".
                Dim Nazwa_Bazy As String = Mid(Zawartosc_Pliku, 1, 2)

                Dim Lista_Baz() As String = Zawartosc_Pliku.Split({Nazwa_Bazy & "BAZAE"}, StringSplitOptions.None)

                For Each baza In Lista_Baz
                    Dim Lista_Rekordow() As String = baza.Split({Nazwa_Bazy & "BAZA"}, StringSplitOptions.None)
                    For Each rekord In Lista_Rekordow
                        ' A record's type is its first two characters: "SP" starts a new document
                        ' header, "AA" is an item of the current header, and other records are
                        ' ignored.
                        Dim Typ_Wiersza As String = Mid(rekord, 1, 2).Trim.ToUpper

                        If Typ_Wiersza = "SP" Then
                            If Lista_Dokumentow_temp.Count > 0 Then
                                ' Before a new header is added, the items gathered so far are
                                ' attached to the previous header and a fresh list is started.
                                Lista_Dokumentow_temp(Lista_Dokumentow_temp.Count - 1)(1) = Lista_Pozycji
                                Lista_Pozycji = New ArrayList
                            End If
                            Lista_Dokumentow_temp.Add({rekord, New ArrayList})
                        ElseIf Typ_Wiersza = "AA" Then
                            Lista_Pozycji.Add(rekord)
                        End If
                    Next
                Next

                ' The items after the last header are attached here, because no further "SP"
                ' record triggers it.
                If Lista_Dokumentow_temp.Count > 0 Then
                    Lista_Dokumentow_temp(Lista_Dokumentow_temp.Count - 1)(1) = Lista_Pozycji
                    Lista_Pozycji = New ArrayList
                End If
                reader.Close()

                tbl_Faktury = Lista_Dokumentow_temp
                tbl_Towary = Lista_Dokumentow
                Button_Zapisz.Text = "Rozpocznij import, liczba faktur: " & tbl_Faktury.Count

                Button_Zapisz.Refresh()
                Button_Zapisz.Enabled = True
                My.Application.DoEvents()

            Catch ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.Ostrzezenie, _Ikona.Blad, "Błąd", ex.Message, "", _Button_Ikona.Ok, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                Button_Zapisz.Text = "Rozpocznij import"
            End Try
            Try
                ' Removes a leftover temp file named after the chosen file with an "_tmp" suffix.
                ' Errors here are ignored.
                If IO.File.Exists(IO.Path.GetTempPath & OpenFileDialog1.SafeFileName & "_tmp") Then
                    IO.File.Delete(IO.Path.GetTempPath & OpenFileDialog1.SafeFileName & "_tmp")
                End If
            Catch ex As Exception
            End Try

            JK_Progres_Ukryj(JK_Progres)

        End If

    End Sub

    Private Sub Button_Wczytaj_Click(sender As System.Object, e As System.EventArgs) Handles Button_Wczytaj.Click
        Wczytaj_PLIK()
    End Sub

    Private Sub Button_Zapisz_Click(sender As System.Object, e As System.EventArgs) Handles Button_Zapisz.Click
        Zapisz_PLIK()
    End Sub


    ''' <summary>
    ''' Logs in for the "KB;KP" modules to the company chosen in the combo box; the import runs only
    ''' if the login succeeds.
    ''' </summary>
    Private Sub Zapisz_PLIK()
        Dim ltyp As String = "KB;KP"
        If JK_Bibliotekax_4.JK_Module_Optima.JK_CDN_Logowanie_OPT(ltyp, ComboBox_Bazy_Wielofirmowosc, New CDNBase.Application, JK_OPT_Login, False, Nothing, False) Then
            Dodaj_Vat()
            ' Disabling the button forces the file to be read again before another import.
            Button_Zapisz.Enabled = False
        End If
    End Sub

    Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged
        ' Switching companies rebuilds the connection only when the license version number is
        ' above 1.
        If _Licencja_WersjaNr > 1 Then
            Dim dane = ComboBox_Bazy_Wielofirmowosc.Text.Split(";")

            ' The combo text is split on ";" and its second part is used as the database name. The
            ' connection uses integrated security or the stored user and password, depending on
            ' _Serwer_Integrated_Security.
            Dim con_string As String = "Data Source=" & _Serwer & ";Initial Catalog=" & dane(1) & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString()
            Try
                ' Closing the old connection may fail if it was never opened, so any error is
                ' ignored.
                Connection_Baza.Close()
            Catch ex As Exception

            End Try
            Connection_Baza = New SqlClient.SqlConnection(con_string)
            Connection_Baza.Open()
            ' The shared command object is bound to the new connection with a 15-second timeout
            ' before Tabela_STAT runs against it.
            Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand()
            Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
            Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text

            Tabela_STAT()
        End If

    End Sub

End Class
