''' <summary>The connection to the company database and the queries on it.</summary>
Public Module Module_JK_Tabele
    Public _Wspolpraca_Z_Optima As Boolean = False
    Public _Sprawdzac_Wersje As Boolean = True
    Public _Serwer As String = ""
    Public _Serwer_Integrated_Security As Boolean = False
    Public _Serwer_User As String = ""
    Public _Serwer_Haslo As String = ""
    Public Connection_Baza As SqlClient.SqlConnection
    Public Tabela_WykonajPolecenie_Baza_Command As SqlClient.SqlCommand
    Friend _Form_Glowny As Form_Pusta

    Public Function Connection_String(ByVal Baza As String) As String
        Return "Data Source=" & _Serwer & ";Initial Catalog=" & Baza & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
    End Function

    ''' <summary>
    ''' Runs SELECT Kolumny FROM Tabela, with WHERE and ORDER BY when given, on
    ''' Tabela_WykonajPolecenie_Baza_Command.
    ''' </summary>
    Public Function Tabela_Select(ByVal Kolumny As String, ByVal Tabela As String, ByVal Warunek As String, ByVal Sortowanie As String, ByVal Pokaz_Blad As Boolean, ByVal Limit_Czasu As Integer) As DataTable
        Dim Wynik As New DataTable
        Tabela_WykonajPolecenie_Baza_Command.CommandText = "SELECT " & Kolumny & " FROM " & Tabela & IIf(Warunek <> "", " WHERE " & Warunek, "") & IIf(Sortowanie <> "", " ORDER BY " & Sortowanie, "")
        Using Adapter As New SqlClient.SqlDataAdapter(Tabela_WykonajPolecenie_Baza_Command)
            Adapter.Fill(Wynik)
        End Using
        Return Wynik
    End Function

    ''' <summary>Shows the server and the database in the main form's upper status strip.</summary>
    Public Sub Tabeal_STAT()
        If _Form_Glowny IsNot Nothing Then _Form_Glowny.TSL_Baza.Text = "Serwer: " & _Serwer & "   Baza: " & Connection_Baza.Database
    End Sub
End Module
