' Stand-in for Microsoft SQL Server (not SQL Server's code): listens on 127.0.0.1 at the port given on
' the command line and speaks as much TDS 7.4 as Mono's SqlClient needs. The login's Initial Catalog
' picks the database (CDNStandIn.Baza: a SQLite file); each batch runs there, with TOP (n) and isnull(
' rewritten for SQLite.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Module Program
    Sub Main(ByVal Args As String())
        Start(CInt(Args(0)))
        Console.WriteLine("SqlSerwer: 127.0.0.1:" & Args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Accepts clients on 127.0.0.1 at the port (0: a free one), each on its own thread; returns the port.</summary>
    Public Function Start(ByVal Port As Integer) As Integer
        Dim Serwer As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Port)
        Serwer.Start()
        Call New Threading.Thread(Sub()
                                      Do
                                          Dim Klient = Serwer.AcceptTcpClient()
                                          Call New Threading.Thread(Sub() Obsluz(Klient)) With {.IsBackground = True}.Start()
                                      Loop
                                  End Sub) With {.IsBackground = True}.Start()
        Return CType(Serwer.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    Private Sub Obsluz(ByVal Klient As Net.Sockets.TcpClient)
        Dim Baza As SqliteConnection = Nothing
        Try
            Using Strumien = Klient.GetStream()
                Do
                    Dim Typ As Byte
                    Dim Dane = Czytaj(Strumien, Typ)
                    Dim Odpowiedz As New Tokeny
                    Select Case Typ
                        Case 18 ' PRELOGIN: VERSION, ENCRYPTION not supported
                            Odpowiedz.B(0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 14, 0, 0, 0, 0, 0, 2)
                        Case 16 ' LOGIN7
                            Try
                                ' Only the database name is read from the login, as an offset and
                                ' a length in characters at bytes 68 and 70. User and password are
                                ' never checked, so any credentials are taken, unlike SQL Server.
                                Baza = CDNStandIn.Otworz(Text.Encoding.Unicode.GetString(Dane, BitConverter.ToUInt16(Dane, 68), BitConverter.ToUInt16(Dane, 70) * 2))
                                Dim Ack As New Tokeny
                                Ack.B(1, &H74, 0, 0, 4)
                                Ack.Tekst1("SqlSerwer")
                                Ack.B(14, 0, 0, 0)
                                Odpowiedz.Token(&HAD, Ack)
                                Odpowiedz.Done(0, 0, 0)
                            Catch ex As Exception
                                Odpowiedz.Blad(ex.Message)
                            End Try
                        Case 1 ' SQL_BATCH after ALL_HEADERS
                            Dim Naglowki = BitConverter.ToInt32(Dane, 0)
                            Odpowiedz = Wykonaj(Baza, Text.Encoding.Unicode.GetString(Dane, Naglowki, Dane.Length - Naglowki))
                        ' Any other packet type, such as an RPC request, which SqlClient sends for
                        ' parameterized commands, gets an error token here, where SQL Server would
                        ' run it.
                        Case Else
                            Odpowiedz.Blad("Nieobsługiwany pakiet TDS: " & Typ)
                    End Select
                    Wyslij(Strumien, Odpowiedz.ToArray)
                Loop
            End Using
        Catch ex As IO.IOException
        Finally
            Klient.Close()
            If Baza IsNot Nothing Then Baza.Dispose()
        End Try
    End Sub

    ''' <summary>Reads one message, its packets joined, and gives its type.</summary>
    Private Function Czytaj(ByVal Strumien As IO.Stream, ByRef Typ As Byte) As Byte()
        Dim Dane As New IO.MemoryStream
        Dim Naglowek As Byte()
        Do
            Naglowek = Bajty(Strumien, 8)
            Typ = Naglowek(0)
            Dane.Write(Bajty(Strumien, Naglowek(2) * 256 + Naglowek(3) - 8), 0, Naglowek(2) * 256 + Naglowek(3) - 8)
        Loop Until (Naglowek(1) And 1) = 1
        Return Dane.ToArray
    End Function

    Private Function Bajty(ByVal Strumien As IO.Stream, ByVal Ile As Integer) As Byte()
        Dim Wynik(Ile - 1) As Byte
        Dim Jest = 0
        Do While Jest < Ile
            Dim Przeczytane = Strumien.Read(Wynik, Jest, Ile - Jest)
            If Przeczytane = 0 Then Throw New IO.EndOfStreamException
            Jest += Przeczytane
        Loop
        Return Wynik
    End Function

    ''' <summary>Sends a reply message in packets of at most 32000 bytes of data.</summary>
    Private Sub Wyslij(ByVal Strumien As IO.Stream, ByVal Dane As Byte())
        Dim Od = 0
        Do
            Dim Ile = Math.Min(32000, Dane.Length - Od)
            Dim Ostatni = Od + Ile = Dane.Length
            Strumien.Write({4, If(Ostatni, 1, 0), (Ile + 8) >> 8, (Ile + 8) And 255, 0, 0, 1, 0}, 0, 8)
            Strumien.Write(Dane, Od, Ile)
            Od += Ile
            If Ostatni Then Return
        Loop
    End Sub

    ''' <summary>
    ''' Runs the batch: a result set of typed columns (integer, float, else text) with NULLs, or the
    ''' count of changed rows; an error comes back as an error token.
    ''' </summary>
    Private Function Wykonaj(ByVal Baza As SqliteConnection, ByVal Sql As String) As Tokeny
        Dim Odpowiedz As New Tokeny
        Try
            Sql = Regex.Replace(Sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            ' Only the first TOP is found, and its LIMIT goes at the end of the whole batch. A TOP
            ' inside a subquery, or in one of several statements, therefore limits the batch's
            ' last statement, unlike SQL Server.
            Dim Top = Regex.Match(Sql, "\btop\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
            If Top.Success Then Sql = Sql.Remove(Top.Index, Top.Length).TrimEnd(" "c, ";"c) & " LIMIT " & Top.Groups(1).Value
            Using Polecenie = Baza.CreateCommand()
                Polecenie.CommandText = Sql
                Using Czytnik = Polecenie.ExecuteReader()
                    If Czytnik.FieldCount = 0 Then
                        Odpowiedz.Done(&H10, 0, Math.Max(Czytnik.RecordsAffected, 0))
                        Return Odpowiedz
                    End If
                    Dim Wiersze As New List(Of Object())
                    ' Unlike SQL Server, which sends each column's declared type, the type here
                    ' follows the values read. Any non-integer, non-float value makes the column
                    ' nvarchar, and a column with only NULLs or no rows is nvarchar too.
                    Dim Typy(Czytnik.FieldCount - 1) As Integer ' 1 bigint, 2 float, 3 nvarchar
                    Do While Czytnik.Read
                        Dim Wiersz(Czytnik.FieldCount - 1) As Object
                        Czytnik.GetValues(Wiersz)
                        Wiersze.Add(Wiersz)
                        For i = 0 To Wiersz.Length - 1
                            If Not IsDBNull(Wiersz(i)) Then Typy(i) = Math.Max(Typy(i), If(TypeOf Wiersz(i) Is Long, 1, If(TypeOf Wiersz(i) Is Double, 2, 3)))
                        Next
                    Loop
                    Odpowiedz.B(&H81)
                    Odpowiedz.U2(Typy.Length)
                    For i = 0 To Typy.Length - 1
                        Odpowiedz.B(0, 0, 0, 0, 1, 0)
                        If Typy(i) = 1 Then
                            Odpowiedz.B(&H26, 8)
                        ElseIf Typy(i) = 2 Then
                            Odpowiedz.B(&H6D, 8)
                        Else
                            Typy(i) = 3
                            Odpowiedz.B(&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34)
                        End If
                        Odpowiedz.Tekst1(Czytnik.GetName(i))
                    Next
                    For Each Wiersz In Wiersze
                        Odpowiedz.B(&HD1)
                        For i = 0 To Wiersz.Length - 1
                            If IsDBNull(Wiersz(i)) Then
                                If Typy(i) = 3 Then Odpowiedz.B(255, 255) Else Odpowiedz.B(0)
                            ElseIf Typy(i) = 1 Then
                                Odpowiedz.B(8)
                                Odpowiedz.B(BitConverter.GetBytes(CLng(Wiersz(i))))
                            ElseIf Typy(i) = 2 Then
                                Odpowiedz.B(8)
                                Odpowiedz.B(BitConverter.GetBytes(CDbl(Wiersz(i))))
                            Else
                                Dim Tekst = Text.Encoding.Unicode.GetBytes(Convert.ToString(Wiersz(i), Globalization.CultureInfo.InvariantCulture))
                                Odpowiedz.U2(Tekst.Length)
                                Odpowiedz.B(Tekst)
                            End If
                        Next
                    Next
                    Odpowiedz.Done(&H10, &HC1, Wiersze.Count)
                End Using
            End Using
        Catch ex As Exception
            Odpowiedz = New Tokeny
            Odpowiedz.Blad(ex.Message)
        End Try
        Return Odpowiedz
    End Function

    Private Class Tokeny
        Inherits IO.MemoryStream

        Sub B(ByVal ParamArray Dane As Byte())
            Write(Dane, 0, Dane.Length)
        End Sub

        Sub U2(ByVal Wartosc As Integer)
            B(Wartosc And 255, Wartosc >> 8 And 255)
        End Sub

        Sub Tekst1(ByVal Tekst As String)
            B(Tekst.Length)
            B(Text.Encoding.Unicode.GetBytes(Tekst))
        End Sub

        Sub Token(ByVal Typ As Byte, ByVal Dane As Tokeny)
            B(Typ)
            U2(Dane.Length)
            B(Dane.ToArray)
        End Sub

        Sub Done(ByVal Status As Integer, ByVal Polecenie As Integer, ByVal Wiersze As Long)
            B(&HFD)
            U2(Status)
            U2(Polecenie)
            B(BitConverter.GetBytes(Wiersze))
        End Sub

        ''' <summary>An error (class 16) and the DONE that ends it.</summary>
        Sub Blad(ByVal Tekst As String)
            Dim Dane As New Tokeny
            Dane.B(BitConverter.GetBytes(50000))
            Dane.B(1, 16)
            Dane.U2(Tekst.Length)
            Dane.B(Text.Encoding.Unicode.GetBytes(Tekst))
            Dane.Tekst1("SqlSerwer")
            Dane.Tekst1("")
            Dane.B(BitConverter.GetBytes(1))
            Token(&HAA, Dane)
            Done(2, 0, 0)
        End Sub
    End Class
End Module
