' Stand-in for the ERP's COM library OP_KASBOLib (not the ERP's code): bank registers, reports,
' entries, events and settlements, read from and saved to the company database (CDNBase stand-in).
Imports Mono.Data.Sqlite

Namespace Global.OP_KASBOLib
    Public Class RachunekClass
        Inherits CDNBase.Obiekt
        Public Symbol As String

        Friend Overrides Sub Wczytaj(ByVal Wiersz As DataRow)
            MyBase.Wczytaj(Wiersz)
            Symbol = Wiersz("BRa_Symbol")
        End Sub
    End Class

    Public Class RaportKBClass
        Inherits CDNBase.Obiekt
    End Class

    Public Class ZdarzenieKBClass
        Inherits CDNBase.Obiekt
        Public Kwota As Double

        Friend Overrides Sub Wczytaj(ByVal Wiersz As DataRow)
            MyBase.Wczytaj(Wiersz)
            Kwota = Wiersz("BZd_Kwota")
        End Sub
    End Class

    ''' <summary>Numbers an entry within its document definition and register.</summary>
    Public Class NumeratorClass
        Public DefinicjaDokumentu As CDNHeal.DefinicjaDokumentuClass
        Public Rejestr As String
    End Class

    ''' <summary>A KP (Kierunek 1) or KW (Kierunek -1) entry; Name is its number once saved.</summary>
    Public Class ZapisKBClass
        Inherits CDNBase.Obiekt
        Public Rachunek As RachunekClass
        Public RaportKB As RaportKBClass
        Public Numerator As New NumeratorClass
        Public DataDok As Date
        Public Kwota As Double
        Public Kierunek As Integer
        Public NumerObcy, Name As String
        Public Podmiot As CDNHeal.Kontrahent
        Public Kategoria As CDNHeal.Kategoria

        Friend Overrides Sub Wczytaj(ByVal Wiersz As DataRow)
            MyBase.Wczytaj(Wiersz)
            Name = Wiersz("BZp_Numer")
            Kwota = Wiersz("BZp_Kwota")
        End Sub

        Friend Overrides Sub Zapisz(ByVal Polaczenie As SqliteConnection)
            Dim Nr As Integer = Wykonaj(Polaczenie, "SELECT ifnull(max(BZp_Nr), 0) + 1 FROM CDN.BnkZapisy WHERE BZp_DDfID = @p0 AND BZp_Rejestr = @p1", Numerator.DefinicjaDokumentu.ID, Numerator.Rejestr)
            Name = Numerator.DefinicjaDokumentu.Symbol & "/" & Nr & "/" & Numerator.Rejestr
            ID = Wstaw(Polaczenie, "BnkZapisy", "BZp_BRaID, BZp_BRpID, BZp_DDfID, BZp_Rejestr, BZp_Nr, BZp_Numer, BZp_DataDok, BZp_Kwota, BZp_Kierunek, BZp_NumerObcy, BZp_PodID, BZp_KatID",
                       Rachunek.ID, RaportKB.ID, Numerator.DefinicjaDokumentu.ID, Numerator.Rejestr, Nr, Name, DataDok.ToString("yyyy-MM-dd"), Kwota, Kierunek, NumerObcy, Podmiot.ID, Kategoria.ID)
        End Sub
    End Class

    ''' <summary>Settles an entry with an event, for the smaller of their amounts.</summary>
    Public Class RozliczenieKBClass
        Inherits CDNBase.Obiekt
        Private Zapis As ZapisKBClass, Zdarzenie As ZdarzenieKBClass, Typ As Integer

        Public Sub UstawDokumentyKB(ByVal Zapis As ZapisKBClass, ByVal Zdarzenie As ZdarzenieKBClass, ByVal Typ As Integer)
            Me.Zapis = Zapis
            Me.Zdarzenie = Zdarzenie
            Me.Typ = Typ
        End Sub

        Friend Overrides Sub Zapisz(ByVal Polaczenie As SqliteConnection)
            ID = Wstaw(Polaczenie, "BnkRozliczenia", "BRo_BZpID, BRo_BZdID, BRo_Typ, BRo_Kwota", Zapis.ID, Zdarzenie.ID, Typ, Math.Min(Zapis.Kwota, Zdarzenie.Kwota))
        End Sub
    End Class
End Namespace
