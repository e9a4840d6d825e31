' The program's values in the current user's registry, under the program's name. The last
' argument is not used here.
Public Module JK_Rejestry
    Private Function Klucz() As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\" & Application.ProductName)
    End Function

    Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As String, Parametr As Boolean)
        Klucz().SetValue(Nazwa, Wartosc)
    End Sub

    ' Nothing when the registry holds no value.
    Public Function Rejestr_Odczytaj(Nazwa As String, Parametr As Boolean) As Object
        Return Klucz().GetValue(Nazwa)
    End Function
End Module
