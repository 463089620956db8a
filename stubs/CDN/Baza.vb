' Stand-in for the ERP's SQL Server databases (not the ERP's code), shared by the SQL Server stand-in
' and the COM stand-ins: each database is a SQLite file <name>.db in one folder, the environment
' variable CDN_DANE (else ~/.local/share/CDN_StandIn), made from seed/schemat.sql and
' seed/<name>.sql when it is missing.
Namespace Global.CDNStandIn
    Public Module Baza
        ''' <summary>
        ''' A ":memory:" connection with the database's file attached as CDN, so that CDN.Table and
        ''' CDN.Table.Column work as written. An unknown database fails.
        ''' </summary>
        Public Function Otworz(ByVal Nazwa As String) As Mono.Data.Sqlite.SqliteConnection
            Dim Folder = Environment.GetEnvironmentVariable("CDN_DANE")
            If String.IsNullOrEmpty(Folder) Then Folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CDN_StandIn")
            IO.Directory.CreateDirectory(Folder)
            Dim Plik = IO.Path.Combine(Folder, Nazwa & ".db")
            Dim Skrypt As String = Nothing
            If Not IO.File.Exists(Plik) Then
                Skrypt = Zasob(Nazwa)
                If Skrypt = "" Then Throw New Exception("Cannot open database """ & Nazwa & """ requested by the login. The login failed.")
                Skrypt = Zasob("schemat") & Skrypt
            End If
            Dim Polaczenie As New Mono.Data.Sqlite.SqliteConnection("Data Source=:memory:")
            Polaczenie.Open()
            Using Polecenie = Polaczenie.CreateCommand()
                Polecenie.CommandText = "ATTACH DATABASE '" & Plik.Replace("'", "''") & "' AS CDN"
                Polecenie.ExecuteNonQuery()
                If Skrypt IsNot Nothing Then
                    Polecenie.CommandText = Skrypt
                    Polecenie.ExecuteNonQuery()
                End If
            End Using
            Return Polaczenie
        End Function

        Private Function Zasob(ByVal Nazwa As String) As String
            Using Strumien = GetType(Baza).Assembly.GetManifestResourceStream(Nazwa & ".sql")
                If Strumien Is Nothing Then Return ""
                Return New IO.StreamReader(Strumien).ReadToEnd
            End Using
        End Function
    End Module
End Namespace
