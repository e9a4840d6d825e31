Public Module JK_Module1
    Public MyApp_Par_Dodatkowe As New MyApp_Par_Dodatkowe_Class
    ' The ERP login and session, set by the program.
    Public JK_OPT_Login As CDNBase.Login
    Public JK_OPT_Sesja As CDNBase.AdoSession

    ' Called by the program after it sets an entry's dates; it has nothing to do there.
    Public Sub oo()
    End Sub
End Module
