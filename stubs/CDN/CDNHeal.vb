' Stand-in for the ERP's COM library CDNHeal (not the ERP's code): contractors, categories and
' document definitions, read from and saved to the company database (CDNBase stand-in).
Imports Mono.Data.Sqlite

Namespace Global.CDNHeal
    Public Class Adres
        Public Ulica, KodPocztowyZKreska, Miasto, Poczta As String
    End Class

    Public Class Kontrahent
        Inherits CDNBase.Obiekt
        Public Akronim, Nazwa1, Nazwa2, Nazwa3, NipE As String
        Public Finalny As Integer
        Public Adres As New Adres

        Friend Overrides Sub Wczytaj(ByVal Wiersz As DataRow)
            MyBase.Wczytaj(Wiersz)
            Akronim = Wiersz("Knt_Kod") & ""
            Nazwa1 = Wiersz("Knt_Nazwa1") & ""
            Nazwa2 = Wiersz("Knt_Nazwa2") & ""
            Nazwa3 = Wiersz("Knt_Nazwa3") & ""
            NipE = Wiersz("Knt_Nip") & ""
            Finalny = If(IsDBNull(Wiersz("Knt_Finalny")), 0, Wiersz("Knt_Finalny"))
            Adres.Ulica = Wiersz("Knt_Ulica") & ""
            Adres.KodPocztowyZKreska = Wiersz("Knt_KodPocztowy") & ""
            Adres.Miasto = Wiersz("Knt_Miasto") & ""
            Adres.Poczta = Wiersz("Knt_Poczta") & ""
        End Sub

        ''' <summary>A contractor whose code is taken already fails.</summary>
        Friend Overrides Sub Zapisz(ByVal Polaczenie As SqliteConnection)
            ID = Wstaw(Polaczenie, "Kontrahenci", "Knt_Kod, Knt_Nazwa1, Knt_Nazwa2, Knt_Nazwa3, Knt_Nip, Knt_Finalny, Knt_Ulica, Knt_KodPocztowy, Knt_Miasto, Knt_Poczta",
                       Akronim, Nazwa1, Nazwa2, Nazwa3, NipE, Finalny, Adres.Ulica, Adres.KodPocztowyZKreska, Adres.Miasto, Adres.Poczta)
        End Sub
    End Class

    Public Class KontrahentClass
        Inherits Kontrahent
    End Class

    Public Class Kategoria
        Inherits CDNBase.Obiekt
        Public Kod As String

        Friend Overrides Sub Wczytaj(ByVal Wiersz As DataRow)
            MyBase.Wczytaj(Wiersz)
            Kod = Wiersz("Kat_Kod")
        End Sub
    End Class

    Public Class DefinicjaDokumentuClass
        Inherits CDNBase.Obiekt
        Public Symbol As String

        Friend Overrides Sub Wczytaj(ByVal Wiersz As DataRow)
            MyBase.Wczytaj(Wiersz)
            Symbol = Wiersz("DDf_Symbol")
        End Sub
    End Class
End Namespace
