''' <summary>The program's parameters, the connection to the company database and the ERP login.</summary>
Public Module JK_Module1
    ''' <summary>The connection settings, as the parameters window lists them before the program's own.</summary>
    Public ReadOnly _Parametry_Polaczenia As String() = {"Serwer", "Baza", "Integrated Security <Tak/Nie>", "Użytkownik", "Hasło", "Baza konfiguracyjna", "Operator", "Hasło operatora"}
    Public MyApp_Par_Dodatkowe As New JK_Parametry
    Public JK_OPT_Login As CDNBase.Login
    Public JK_OPT_Sesja As CDNBase.AdoSession

    ''' <summary>
    ''' Reads the connection settings, opens Connection_Baza and its command and sets the form's Tag
    ''' True. When that fails and Pytaj is True, the parameters window opens and the connection is
    ''' tried again; Tag is False when the user closes the window without OK.
    ''' </summary>
    Public Sub Ustal_Connection(ByVal Form As Form_Pusta, ByVal Moduly As String, ByVal Pytaj As Boolean)
        _Form_Glowny = Form
        Do
            Try
                _Serwer = Rejestr_Odczytaj("Serwer", False)
                _Serwer_Integrated_Security = Rejestr_Odczytaj("Integrated Security <Tak/Nie>", False).ToUpper = "TAK"
                _Serwer_User = Rejestr_Odczytaj("Użytkownik", False)
                _Serwer_Haslo = Rejestr_Odczytaj("Hasło", False)
                Connection_Baza = New SqlClient.SqlConnection(Connection_String(Rejestr_Odczytaj("Baza", False)))
                Connection_Baza.Open()
                Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand With {.Connection = Connection_Baza}
                Tabeal_STAT()
                Form.Tag = True
                Return
            Catch ex As Exception
                Form.Tag = False
                If Not Pytaj Then Return
                Using Okno As New Form_Parametry(ex.Message)
                    If Okno.ShowDialog() <> DialogResult.OK Then Return
                End Using
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Fills the form's ComboBox_Bazy_Wielofirmowosc with "company;database" rows of the configuration
    ''' database that the setting names, and selects the current database.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(ByVal Form As Object)
        Dim Bazy As New DataTable
        Using Adapter As New SqlClient.SqlDataAdapter("SELECT Baz_Nazwa, Baz_NazwaBazy FROM CDN.Bazy ORDER BY Baz_Nazwa", Connection_String(Rejestr_Odczytaj("Baza konfiguracyjna", False)))
            Adapter.Fill(Bazy)
        End Using
        Dim Lista As ComboBox = Form.ComboBox_Bazy_Wielofirmowosc
        For Each Baza As DataRow In Bazy.Rows
            Dim Pozycja = Lista.Items.Add(Baza(0) & ";" & Baza(1))
            If Baza(1) = Connection_Baza.Database Then Lista.SelectedIndex = Pozycja
        Next
    End Sub

    ''' <summary>
    ''' Logs in to the ERP's modules with the operator settings, on the current company database. A
    ''' failure is shown in a message and returns False.
    ''' </summary>
    Public Function JK_CDN_LogowanieAutomatyczne(ByVal Moduly As String, ByVal Form As Form) As Boolean
        Try
            JK_OPT_Login = New CDNBase.Login(Rejestr_Odczytaj("Operator", False), Rejestr_Odczytaj("Hasło operatora", False), Connection_Baza.Database, Moduly)
            Return True
        Catch ex As Exception
            JK_Komunikat(_Tlo.Error_, _Ikona.Error_, "Błąd logowania", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Form)
            Return False
        End Try
    End Function

    Public Sub Wylogowanie()
        JK_OPT_Sesja = Nothing
        JK_OPT_Login = Nothing
    End Sub
End Module

''' <summary>The program's own parameters; a default goes to the registry when it has no value.</summary>
Public Class JK_Parametry
    Public ReadOnly Nazwy As New List(Of String)

    Public Sub AddNew(ByVal Nazwa As String, ByVal Domyslna As String, ByVal Opis As String, ByVal Lista As Object, ByVal Kontrolka As Object)
        If Not Nazwy.Contains(Nazwa) Then Nazwy.Add(Nazwa)
        If Rejestr_Odczytaj(Nazwa, False) = "" Then Rejestr_Zapisz(Nazwa, Domyslna, False)
    End Sub
End Class
