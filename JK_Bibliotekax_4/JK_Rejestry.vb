''' <summary>
''' The program's settings in the current user's registry, under Software\JK_Bibliotekax_4\<program>.
''' </summary>
Public Module JK_Rejestry
    Private Function Klucz() As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\JK_Bibliotekax_4\" & Application.ProductName)
    End Function

    Public Sub Rejestr_Zapisz(ByVal Nazwa As String, ByVal Wartosc As String, ByVal Wspolny As Boolean)
        Using Rejestr = Klucz()
            Rejestr.SetValue(Nazwa, Wartosc)
        End Using
    End Sub

    ''' <summary>A value that isn't there reads as "".</summary>
    Public Function Rejestr_Odczytaj(ByVal Nazwa As String, ByVal Wspolny As Boolean) As String
        Using Rejestr = Klucz()
            Return Rejestr.GetValue(Nazwa, "").ToString
        End Using
    End Function
End Module
