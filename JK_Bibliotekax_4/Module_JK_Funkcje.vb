Public Module Module_JK_Funkcje
    ' Encodes a text for storing, as Base64 of its UTF-8 bytes. Only this direction is here; the
    ' other arguments are not used.
    Public Function JK_Kr(Tekst As String, Koduj As Boolean, Klucz As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Tekst))
    End Function
End Module
