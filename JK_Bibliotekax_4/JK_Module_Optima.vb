Public Module JK_Module_Optima
    ' Logs the operator from the settings in to the company chosen in the combo (its text before
    ' ";") with the modules given. The last three arguments are not used here.
    Public Function JK_CDN_Logowanie_OPT(Moduly As String, Combo As ComboBox, Aplikacja As CDNBase.Application, ByRef Login As CDNBase.Login,
                                         Parametr5 As Boolean, Parametr6 As Object, Parametr7 As Boolean) As Boolean
        Try
            Login = Aplikacja.Zaloguj(ConfigurationManager.AppSettings("Operator"), ConfigurationManager.AppSettings("Operator_Haslo"), Combo.Text.Split(";")(0), Moduly)
            Return True
        Catch ex As Exception
            JK_Komunikat(_Tlo.Ostrzezenie, _Ikona.Blad, "Błąd logowania", ex.Message, "", _Button_Ikona.Ok, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            Return False
        End Try
    End Function

    ' Ends the login. The arguments are not used here.
    Public Sub Wylogowanie(Parametr1 As Object, Parametr2 As Boolean)
        JK_OPT_Sesja = Nothing
        JK_OPT_Login = Nothing
    End Sub
End Module
