' Stand-in for the ERP's COM library CDNBase (not the ERP's code): a login to a company database and
' sessions whose objects are read from and saved to that database's SQLite file (CDNStandIn.Baza).
' The sign-in itself is a plain stand-in: any operator and password are taken.
Imports Mono.Data.Sqlite

Namespace Global.CDNBase
    Public Class Login
        Private ReadOnly Baza As String

        ''' <summary>An unknown database fails.</summary>
        Public Sub New(ByVal [Operator] As String, ByVal Haslo As String, ByVal Baza As String, ByVal Moduly As String)
            CDNStandIn.Otworz(Baza).Dispose()
            Me.Baza = Baza
        End Sub

        Public Function CreateSession() As AdoSession
            Return New AdoSession(Baza)
        End Function
    End Class

    Public Class AdoSession
        Private ReadOnly Baza As String
        Friend ReadOnly Nowe As New List(Of Obiekt)
        Private Shared ReadOnly Kolekcje As New Dictionary(Of String, Tuple(Of String, Type)) From {
            {"CDN.Kontrahenci", Tuple.Create("Kontrahenci", GetType(CDNHeal.KontrahentClass))},
            {"CDN.Kategorie", Tuple.Create("Kategorie", GetType(CDNHeal.Kategoria))},
            {"CDN.DefinicjeDokumentow", Tuple.Create("DokDefinicje", GetType(CDNHeal.DefinicjaDokumentuClass))},
            {"CDN.Rachunki", Tuple.Create("BnkRachunki", GetType(OP_KASBOLib.RachunekClass))},
            {"CDN.RaportyKB", Tuple.Create("BnkRaporty", GetType(OP_KASBOLib.RaportKBClass))},
            {"CDN.ZapisyKB", Tuple.Create("BnkZapisy", GetType(OP_KASBOLib.ZapisKBClass))},
            {"CDN.ZdarzeniaKB", Tuple.Create("BnkZdarzenia", GetType(OP_KASBOLib.ZdarzenieKBClass))},
            {"CDN.RozliczeniaKB", Tuple.Create("BnkRozliczenia", GetType(OP_KASBOLib.RozliczenieKBClass))}}

        Friend Sub New(ByVal Baza As String)
            Me.Baza = Baza
        End Sub

        Public Function CreateObject(ByVal Nazwa As String) As Object
            Return New Kolekcja(Me, Kolekcje(Nazwa).Item1, Kolekcje(Nazwa).Item2)
        End Function

        ''' <summary>Writes the session's new objects; each is written once.</summary>
        Public Sub Save()
            Using Polaczenie = CDNStandIn.Otworz(Baza)
                Do While Nowe.Count > 0
                    Nowe(0).Zapisz(Polaczenie)
                    Nowe.RemoveAt(0)
                Loop
            End Using
        End Sub

        Friend Function Wybierz(ByVal Sql As String) As DataTable
            Dim Tabela As New DataTable
            Using Polaczenie = CDNStandIn.Otworz(Baza), Adapter As New SqliteDataAdapter(Sql, Polaczenie)
                Adapter.Fill(Tabela)
            End Using
            Return Tabela
        End Function
    End Class

    ''' <summary>The session's objects of one table.</summary>
    Public Class Kolekcja
        Private ReadOnly Sesja As AdoSession, Tabela As String, Typ As Type

        Friend Sub New(ByVal Sesja As AdoSession, ByVal Tabela As String, ByVal Typ As Type)
            Me.Sesja = Sesja
            Me.Tabela = Tabela
            Me.Typ = Typ
        End Sub

        ''' <summary>The first object whose row the filter (a WHERE clause) finds; an error when none.</summary>
        Public Function Item(ByVal Filtr As String) As Object
            Dim Wynik = Sesja.Wybierz("SELECT * FROM CDN." & Tabela & " WHERE " & Filtr & " LIMIT 1")
            If Wynik.Rows.Count = 0 Then Throw New Exception("Brak obiektu CDN." & Tabela & ": " & Filtr)
            Dim Nowy As Obiekt = Activator.CreateInstance(Typ)
            Nowy.Wczytaj(Wynik.Rows(0))
            Return Nowy
        End Function

        Public Function AddNew() As Object
            Dim Nowy As Obiekt = Activator.CreateInstance(Typ)
            Sesja.Nowe.Add(Nowy)
            Return Nowy
        End Function
    End Class

    ''' <summary>An object of a table whose first column is its ID.</summary>
    Public MustInherit Class Obiekt
        Public ID As Integer

        Friend Overridable Sub Wczytaj(ByVal Wiersz As DataRow)
            ID = Wiersz(0)
        End Sub

        Friend Overridable Sub Zapisz(ByVal Polaczenie As SqliteConnection)
            Throw New NotSupportedException(Me.GetType.Name & " nie jest zapisywany.")
        End Sub

        ''' <summary>Runs the SQL with the values as parameters @p0, @p1, ... and returns its first value.</summary>
        Protected Shared Function Wykonaj(ByVal Polaczenie As SqliteConnection, ByVal Sql As String, ByVal ParamArray Wartosci() As Object) As Object
            Using Polecenie = Polaczenie.CreateCommand()
                Polecenie.CommandText = Sql
                For i = 0 To Wartosci.Length - 1
                    Polecenie.Parameters.AddWithValue("@p" & i, Wartosci(i))
                Next
                Return Polecenie.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Inserts a row of the values into the table's columns and returns its ID.</summary>
        Protected Shared Function Wstaw(ByVal Polaczenie As SqliteConnection, ByVal Tabela As String, ByVal Kolumny As String, ByVal ParamArray Wartosci() As Object) As Integer
            Wykonaj(Polaczenie, "INSERT INTO CDN." & Tabela & "(" & Kolumny & ") VALUES(" & String.Join(",", Wartosci.Select(Function(w, i) "@p" & i)) & ")", Wartosci)
            Return Wykonaj(Polaczenie, "SELECT last_insert_rowid()")
        End Function
    End Class
End Namespace
