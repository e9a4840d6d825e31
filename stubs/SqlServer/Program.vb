' Stand-in for SQL Server, which can't be had here. It listens on loopback and speaks enough TDS
' for Mono's SqlClient: PRELOGIN (no encryption), LOGIN7, SQL batches and RPC sp_executesql.
' The SQL goes to SQLite: one file per database in the data folder, attached as the schema "cdn".
' Arguments: port (1433), data folder ("data"); a new data folder gets seed.sql.
Module Program
    Dim Dane As String

    Sub Main(args As String())
        Dim Port = If(args.Length > 0, CInt(args(0)), 1433)
        Dane = Path.GetFullPath(If(args.Length > 1, args(1), "data"))
        If Not Directory.Exists(Dane) Then
            Directory.CreateDirectory(Dane)
            Environment.CurrentDirectory = Dane
            Using Baza As New SqliteConnection("Data Source=:memory:"), Polecenie = Baza.CreateCommand()
                Baza.Open()
                Polecenie.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "seed.sql"))
                Polecenie.ExecuteNonQuery()
            End Using
        End If
        Dim Nasluch As New TcpListener(IPAddress.Loopback, Port)
        Nasluch.Start()
        Do
            Dim Klient = Nasluch.AcceptTcpClient()
            Task.Run(Sub() Obsluz(Klient))
        Loop
    End Sub

    Sub Obsluz(Klient As TcpClient)
        Using s = Klient.GetStream(), Baza As New SqliteConnection("Data Source=:memory:")
            Baza.Open()
            Dim Typ As Byte, Wiadomosc As Byte()
            Do
                Wiadomosc = Czytaj(s, Typ)
                If Wiadomosc Is Nothing Then Exit Do
                Dim m As New MemoryStream, w As New BinaryWriter(m)
                Select Case Typ
                    Case &H12 ' PRELOGIN: version 15.0, encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 15, 0, 7, 208, 0, 0, 2})
                    Case &H10 ' LOGIN7: the database from its catalog field
                        ' Only the catalog is read: the user name and password in LOGIN7 are never
                        ' checked, unlike SQL Server, which refuses a wrong login.
                        Dim Nazwa = Encoding.Unicode.GetString(Wiadomosc, BitConverter.ToUInt16(Wiadomosc, 68), 2 * BitConverter.ToUInt16(Wiadomosc, 70))
                        Dim Plik = Path.Combine(Dane, Nazwa & ".db")
                        ' An empty catalog fails here with 4060, where SQL Server would open the
                        ' login's default database.
                        If Nazwa = "" Or Not File.Exists(Plik) Then
                            Blad(w, 4060, "Cannot open database """ & Nazwa & """ requested by the login. The login failed.")
                        Else
                            Wykonaj(Baza, "ATTACH @Plik AS cdn", New List(Of SqliteParameter) From {New SqliteParameter("@Plik", Plik)}, Nothing)
                            Dim Bajty = Encoding.Unicode.GetBytes(Nazwa)
                            w.Write(CByte(&HE3)) : w.Write(CShort(3 + Bajty.Length)) : w.Write(CByte(1)) : Tekst(w, Nazwa) : w.Write(CByte(0))
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, 208, 0, 52, 0})
                            w.Write(CByte(&HAD)) : w.Write(CShort(28)) : w.Write(New Byte() {1, &H74, 0, 0, 4}) : Tekst(w, "SqlServer") : w.Write(New Byte() {15, 0, 7, 208})
                            Koniec(w, 0, 0, 0)
                        End If
                    Case 1 ' SQL batch, after its ALL_HEADERS
                        Dim Poczatek = BitConverter.ToInt32(Wiadomosc, 0)
                        ' The batch runs as SQLite SQL, not T-SQL, so syntax only SQL Server knows
                        ' fails, while SQLite's own, such as last_insert_rowid(), works.
                        Wykonaj(Baza, Encoding.Unicode.GetString(Wiadomosc, Poczatek, Wiadomosc.Length - Poczatek), New List(Of SqliteParameter), w)
                    Case 3 ' RPC sp_executesql: @stmt, @params, then the values
                        Dim r As New BinaryReader(New MemoryStream(Wiadomosc))
                        r.BaseStream.Position = r.ReadInt32()
                        Dim Dlugosc = r.ReadUInt16()
                        r.ReadBytes(If(Dlugosc = &HFFFF, 4, 2 * Dlugosc + 2))
                        Dim Parametry As New List(Of SqliteParameter)
                        While r.BaseStream.Position < Wiadomosc.Length
                            Dim Nazwa = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
                            r.ReadByte()
                            Parametry.Add(New SqliteParameter(Nazwa, Wartosc(r)))
                        End While
                        Wykonaj(Baza, Parametry(0).Value, Parametry.Skip(2).ToList(), w)
                End Select
                Wyslij(s, m.ToArray())
            Loop
        End Using
    End Sub

    ' A parameter's TYPE_INFO and value: NVARCHAR, INTN and FLTN, as SqlClient sends strings,
    ' integers and doubles.
    Function Wartosc(r As BinaryReader) As Object
        Dim Typ = r.ReadByte()
        If Typ = &HE7 Then
            r.ReadBytes(7)
            Dim Dlugosc = r.ReadUInt16()
            If Dlugosc = &HFFFF Then Return DBNull.Value
            Return Encoding.Unicode.GetString(r.ReadBytes(Dlugosc))
        End If
        r.ReadByte()
        Dim Bajty = r.ReadBytes(r.ReadByte())
        Select Case If(Typ = &H6D, -Bajty.Length, Bajty.Length)
            Case 0 : Return DBNull.Value
            Case 1 : Return Bajty(0)
            Case 2 : Return BitConverter.ToInt16(Bajty, 0)
            Case 4 : Return BitConverter.ToInt32(Bajty, 0)
            Case 8 : Return BitConverter.ToInt64(Bajty, 0)
            Case -4 : Return BitConverter.ToSingle(Bajty, 0)
            Case Else : Return BitConverter.ToDouble(Bajty, 0)
        End Select
    End Function

    ' Runs the SQL and writes each result set as COLMETADATA, ROW and DONE: whole numbers as
    ' bigint, reals as float, the rest as nvarchar. A failure is written as ERROR.
    Sub Wykonaj(Baza As SqliteConnection, Sql As String, Parametry As List(Of SqliteParameter), w As BinaryWriter)
        Try
            Using Polecenie = Baza.CreateCommand()
                Polecenie.CommandText = Sql
                Polecenie.Parameters.AddRange(Parametry)
                Using r = Polecenie.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then
                            Dim Wiersze As New List(Of Object())
                            While r.Read()
                                Dim Wiersz(r.FieldCount - 1) As Object
                                r.GetValues(Wiersz)
                                Wiersze.Add(Wiersz)
                            End While
                            Dim Typy(r.FieldCount - 1) As Byte
                            w.Write(CByte(&H81)) : w.Write(CShort(r.FieldCount))
                            For i = 0 To r.FieldCount - 1
                                Dim Kolumna = i
                                Dim Pierwsza = Wiersze.Select(Function(x) x(Kolumna)).FirstOrDefault(Function(x) Not IsDBNull(x))
                                ' Unlike SQL Server, which sends a column's declared type, this
                                ' takes the type from the column's first non-null value: whole
                                ' numbers go out as bigint, so a reader gets Long, and an all-null
                                ' column goes out as nvarchar.
                                Typy(i) = If(TypeOf Pierwsza Is Long, &H26, If(TypeOf Pierwsza Is Double, &H6D, &HE7))
                                w.Write(0) : w.Write(CShort(1)) : w.Write(Typy(i))
                                If Typy(i) = &HE7 Then w.Write(New Byte() {64, 31, 9, 4, 208, 0, 52}) Else w.Write(CByte(8))
                                Tekst(w, r.GetName(i))
                            Next
                            For Each Wiersz In Wiersze
                                w.Write(CByte(&HD1))
                                For i = 0 To Wiersz.Length - 1
                                    If IsDBNull(Wiersz(i)) Then
                                        If Typy(i) = &HE7 Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
                                    ElseIf Typy(i) = &HE7 Then
                                        Dim Bajty = Encoding.Unicode.GetBytes(Convert.ToString(Wiersz(i)))
                                        w.Write(CUShort(Bajty.Length)) : w.Write(Bajty)
                                    ElseIf Typy(i) = &H26 Then
                                        w.Write(CByte(8)) : w.Write(Convert.ToInt64(Wiersz(i)))
                                    Else
                                        w.Write(CByte(8)) : w.Write(Convert.ToDouble(Wiersz(i)))
                                    End If
                                Next
                            Next
                            Koniec(w, &H11, &HC1, Wiersze.Count)
                        End If
                    Loop While r.NextResult()
                    If w IsNot Nothing Then Koniec(w, &H10, 0, Math.Max(r.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception When w IsNot Nothing
            ' Every failure comes back as error 50000 with SQLite's message, where SQL Server
            ' would give its own error numbers.
            Blad(w, 50000, ex.Message)
        End Try
    End Sub

    Sub Blad(w As BinaryWriter, Numer As Integer, Komunikat As String)
        Dim Bajty = Encoding.Unicode.GetBytes(Komunikat)
        w.Write(CByte(&HAA)) : w.Write(CShort(32 + Bajty.Length))
        w.Write(Numer) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CShort(Komunikat.Length)) : w.Write(Bajty) : Tekst(w, "SqlServer") : w.Write(CByte(0)) : w.Write(1)
        Koniec(w, 2, 0, 0)
    End Sub

    Sub Koniec(w As BinaryWriter, Status As Short, Polecenie As Short, Wiersze As Long)
        w.Write(CByte(&HFD)) : w.Write(Status) : w.Write(Polecenie) : w.Write(Wiersze)
    End Sub

    Sub Tekst(w As BinaryWriter, Wartosc As String)
        w.Write(CByte(Wartosc.Length)) : w.Write(Encoding.Unicode.GetBytes(Wartosc))
    End Sub

    ' One message: its packets' payloads up to the one marked end of message.
    Function Czytaj(s As Stream, ByRef Typ As Byte) As Byte()
        Dim m As New MemoryStream, Naglowek(7) As Byte
        Try
            Do
                s.ReadExactly(Naglowek)
                Typ = Naglowek(0)
                Dim Bajty(Naglowek(2) * 256 + Naglowek(3) - 9) As Byte
                s.ReadExactly(Bajty)
                m.Write(Bajty)
            Loop Until (Naglowek(1) And 1) = 1
        Catch ex As IOException
            Return Nothing
        End Try
        Return m.ToArray()
    End Function

    Sub Wyslij(s As Stream, Bajty As Byte())
        Dim i = 0
        Do
            Dim n = Math.Min(4088, Bajty.Length - i)
            s.Write(New Byte() {4, If(i + n = Bajty.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0})
            s.Write(Bajty, i, n)
            i += n
        Loop Until i = Bajty.Length
    End Sub
End Module
