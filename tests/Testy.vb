Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Import_Wplat_BM
Imports Xunit

''' <summary>The SQL Server stand-in on a free port and a new data folder, and the settings pointing at it.</summary>
Public Class Srodowisko
    Public Sub New()
        ' Each fixture instance points CDN_DANE at a folder name made unique by a new GUID, so no
        ' data is left over from earlier runs.
        Environment.SetEnvironmentVariable("CDN_DANE", IO.Path.Combine(IO.Path.GetTempPath(), "CDN_Testy_" & Guid.NewGuid.ToString("N")))
        For Each Ustawienie In {"Serwer=127.0.0.1," & SqlSerwer.Program.Start(0), "Baza=FIRMA_A", "Integrated Security <Tak/Nie>=Nie", "Użytkownik=sa", "Hasło=sa",
                                "Baza konfiguracyjna=KONFIGURACJA", "Operator=ADMIN", "Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>=Nie"}
            Rejestr_Zapisz(Ustawienie.Split("=")(0), Ustawienie.Split("=")(1), False)
        Next
    End Sub
End Class

''' <summary>
''' xUnit creates one Srodowisko for the whole class and a new Testy for each test. Every test
''' therefore gets a fresh Form1, but the registry settings and module-level state are shared
''' between tests.
''' </summary>
Public Class Testy
    Implements IClassFixture(Of Srodowisko), IDisposable
    ''' <summary>
    ''' This registry name is read back as "KB;KP" after start-up, so any test that changes it must
    ''' write "KB;KP" back afterwards.
    ''' </summary>
    Private Const Moduly = "Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>"
    Private ReadOnly Okno As Form1

    Public Sub New(ByVal S As Srodowisko)
        Okno = New Form1
        ' The form is shown here because the tests read state that exists only after it is shown,
        ' such as Tag and the open connection.
        Okno.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Okno.Dispose()
    End Sub

    ''' <summary>Queues a change of one parameter, saved with OK, for the parameters window about to open.</summary>
    Private Sub Zmien_W_Oknie_Parametrow(ByVal Nazwa As String, ByVal Wartosc As String)
        ' The delegate runs only once the message loop pumps again, which happens while the
        ' parameters window is open. That is why callers invoke this before the action that opens
        ' the window.
        Okno.BeginInvoke(Sub()
                             ' Single throws unless exactly one parameters window is open and
                             ' exactly one grid row has this name in its first cell.
                             Dim Parametry = Application.OpenForms.OfType(Of JK_Bibliotekax_4.Form_Parametry).Single
                             Parametry.DGV_Parametry.Rows.Cast(Of DataGridViewRow).Single(Function(w) w.Cells(0).Value = Nazwa).Cells(1).Value = Wartosc
                             Parametry.Button_OK.PerformClick()
                         End Sub)
    End Sub

    Private Function Linie() As IEnumerable(Of String)
        ' The query is deferred, so each enumeration, for example inside Assert.Contains, reads
        ' the status list as it is at that moment.
        Return Form_Status_Okno.ListView_Opis.Items.Cast(Of ListViewItem).Select(Function(l) l.Text)
    End Function

    Private Function Wiersze(ByVal Kolumny As String, ByVal Tabela As String) As IEnumerable(Of String)
        ' The values of each row are joined with "|" using the invariant culture. A row holding
        ' KP/1/BM, 123.45 and 1 therefore becomes "KP/1/BM|123.45|1", whatever the machine's
        ' locale.
        Return Tabela_Select(Kolumny, Tabela, "", "", False, 0).Rows.Cast(Of DataRow).Select(Function(w) String.Join("|", w.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))
    End Function

    ''' <summary>The sheet as the ACE provider gives it: three header rows, the payments, two footer rows.</summary>
    Private Sub Importuj(ByVal Kategoria As String, ByVal ParamArray Wplaty()() As String)
        Okno._DataTable = New DataTable
        ' The seven columns F1 to F7 take the place of the sheet columns A to G.
        For i = 1 To 7
            Okno._DataTable.Columns.Add("F" & i)
        Next
        Okno._DataTable.Rows.Add("Raport transakcyjny")
        ' The category sits in F5 of the second row.
        Okno._DataTable.Rows.Add("", "", "", "", Kategoria)
        ' Each payment row below follows this header: date in F1, ID in F3, amount in F5 and
        ' commission in F7.
        Okno._DataTable.Rows.Add("Data", "", "ID", "", "Kwota", "", "Prowizja")
        For Each Wplata In Wplaty
            Okno._DataTable.Rows.Add(Wplata)
        Next
        Okno._DataTable.Rows.Add("Razem")
        Okno._DataTable.Rows.Add("")
        Okno.ComboBox_Rejestry.SelectedIndex = 1
        ' PerformClick does nothing on a disabled button, so the button is enabled first.
        Okno.Button_Zapisz.Enabled = True
        Okno.Button_Zapisz.PerformClick()
    End Sub

    <Fact>
    Public Sub Start_laczy_z_baza_firmy()
        Assert.True(Okno.Tag)
        Assert.Equal(ConnectionState.Open, Connection_Baza.State)
        Assert.Equal("FIRMA_A", Connection_Baza.Database)
        Assert.Equal("KB;KP", Rejestr_Odczytaj(Moduly, False))
    End Sub

    <Fact>
    Public Sub Zla_baza_poprawiona_w_oknie_parametrow()
        ' A database name that does not exist is stored before a second Form1 is created, so that
        ' form cannot connect with it and opens the parameters window, where the queued change
        ' fixes the name.
        Rejestr_Zapisz("Baza", "BRAK", False)
        Zmien_W_Oknie_Parametrow("Baza", "FIRMA_A")
        Using Drugie As New Form1
            Assert.True(Drugie.Tag)
            Assert.Equal("FIRMA_A", Connection_Baza.Database)
        End Using
    End Sub

    <Fact>
    Public Sub Wczytanie_firm_rejestrow_i_znacznika()
        Assert.True(Okno.demo)
        Assert.Equal({"Firma A;FIRMA_A", "Firma B;FIRMA_B"}, Okno.ComboBox_Bazy_Wielofirmowosc.Items.Cast(Of String))
        Assert.Equal("Firma A;FIRMA_A", Okno.ComboBox_Bazy_Wielofirmowosc.Text)
        Assert.Equal(2, Okno.ComboBox_Rejestry.Items.Count)
        Assert.Equal("BANK", Okno.ComboBox_Rejestry.Text)
        ' Only the form of the stored value is checked: at least twenty characters from the Base64
        ' alphabet.
        Assert.Matches("^[A-Za-z0-9+/=]{20,}$", Rejestr_Odczytaj("Parametry2", False))
    End Sub

    <Fact>
    Public Sub Zmiana_firmy_tylko_z_licencja()
        ' With _Licencja_WersjaNr at 0, choosing the second company does not change the connected
        ' database.
        Okno.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 1
        Assert.Equal("FIRMA_A", Connection_Baza.Database)
        ' This value is shared module state, so Finally resets it to 0 for the other tests.
        _Licencja_WersjaNr = 2
        Try
            ' The index is set to 0 and then back to 1 because it is already 1, and setting the
            ' same index again would raise no change.
            Okno.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
            Okno.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 1
            Assert.Equal({"BANK_B"}, Wiersze("BRa_Symbol", "CDN.BnkRachunki"))
            Assert.Contains("FIRMA_B", Okno.TSL_Baza.Text)
        Finally
            _Licencja_WersjaNr = 0
        End Try
    End Sub

    <Fact>
    Public Sub Import_wplat()
        ' P1 has a commission of 1.20 and P2 a commission of 0.00.
        Importuj("Płatności internetowe", {"2026-12-05", "", "P1", "", "123.45", "", "1.20"}, {"2026-12-06", "", "P2", "", "50.00", "", "0.00"})
        ' P1 gives a KP of 123.45 with direction 1 and a KW of 1.2 with direction -1, both
        ' carrying BM-P1. P2 gives only a KP of 50, and its zero commission produces the skip
        ' message checked below.
        Assert.Equal({"KP/1/BM|123.45|1|BM-P1|3|2", "KW/1/BM|1.2|-1|BM-P1|4|2", "KP/2/BM|50|1|BM-P2|2|2"},
                     Wiersze("BZp_Numer, BZp_Kwota, BZp_Kierunek, BZp_NumerObcy, BZp_PodID, BZp_BRpID", "CDN.BnkZapisy"))
        Assert.Equal({"1|1|123.45"}, Wiersze("BRo_BZpID, BRo_BZdID, BRo_Kwota", "CDN.BnkRozliczenia"))
        Assert.Contains("Rozliczono dokumenty: KP/1/BM z FS/1/2026", Linie)
        Assert.Contains("(2 z 2) Generuję zapisy KB dla ID: P2", Linie)
        Assert.Contains("Pozycja [P2] z wartoscia 0.00, pozycja zostanie pominieta!", Linie)
        Assert.False(Okno.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Public Sub Import_bez_kategorii_i_bez_otwartego_raportu()
        ' Both imports below must fail: the first has an unknown category and the second is dated
        ' a day with no open report. The row count must therefore stay the same.
        Dim Przed = Wiersze("count(*)", "CDN.BnkZapisy")
        Importuj("Nieznana", {"2026-12-05", "", "P3", "", "10.00", "", "0.00"})
        Assert.Contains("Nie rozpoznałem kategorii! Przerywam import!", Linie)
        Importuj("Płatności internetowe", {"2026-11-15", "", "P4", "", "10.00", "", "0.00"})
        Assert.Contains("Błąd - brak otwartego raportu na dzień zapisu: 2026-11-15", Linie)
        Assert.Equal(Przed, Wiersze("count(*)", "CDN.BnkZapisy"))
    End Sub

    <Fact>
    Public Sub Dodaj_KNT_dodaje_albo_uzywa_nieokreslonego()
        Dim Tabela As New DataTable
        For i = 0 To 10
            Tabela.Columns.Add("F" & i)
        Next
        Tabela.Columns.Add("Nip")
        ' The name is in F0, a 151-character text in F6, then postal code, city and street in F8
        ' to F10, and the NIP in the last column.
        Dim Wiersz = Tabela.Rows.Add("Jan Kowalski Handel Hurtowy", "", "", "", "", "", New String("A", 50) & New String("B", 50) & New String("C", 50) & "D",
                                     "", "00-950", "Warszawa", "Prosta 1", "123-45 67")
        Assert.True(JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing))
        Dim Nowy = Okno.Dodaj_KNT(Wiersz)
        ' The acronym is "Dz." followed by the first 20 characters of the name. The long text is
        ' cut into three names of 50 characters each, so its final "D" is dropped. Poczta takes
        ' the value of the city.
        Assert.Equal({"Dz.Jan Kowalski Handel ", New String("A", 50), New String("B", 50), New String("C", 50), "Prosta 1", "00-950", "Warszawa", "Warszawa"},
                     {Nowy.Akronim, Nowy.Nazwa1, Nowy.Nazwa2, Nowy.Nazwa3, Nowy.Adres.Ulica, Nowy.Adres.KodPocztowyZKreska, Nowy.Adres.Miasto, Nowy.Adres.Poczta})
        Dim Kontrahenci = Wiersze("count(*)", "CDN.Kontrahenci")
        For Each Tylko_Nieokreslony In {"Nie", "Tak"}
            ' "Nie": the same code again fails to add; "Tak": nothing is added.
            Rejestr_Zapisz("Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", Tylko_Nieokreslony, False)
            Dim Nieokreslony = Okno.Dodaj_KNT(Wiersz)
            ' In the NIP, only the digits of "123-45 67" are kept.
            Assert.Equal({"!NIEOKREŚLONY!", "1234567", New String("A", 50), "Prosta 1"}, {Nieokreslony.Akronim, Nieokreslony.NipE, Nieokreslony.Nazwa1, Nieokreslony.Adres.Ulica})
        Next
        ' The setting is put back to "Nie", the value Srodowisko wrote, and then the count is
        ' checked to confirm that neither pass added a contractor.
        Rejestr_Zapisz("Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", "Nie", False)
        Assert.Equal(Kontrahenci, Wiersze("count(*)", "CDN.Kontrahenci"))
    End Sub

    <Fact>
    Public Sub Parametr_zapisany_w_rejestrze()
        Zmien_W_Oknie_Parametrow(Moduly, "KB;KP;KH")
        ' Clicking this menu item opens the parameters window, and the change queued above is
        ' applied and saved with OK.
        Okno._Form_Opcje.PerformClick()
        Assert.Equal("KB;KP;KH", Rejestr_Odczytaj(Moduly, False))
        ' The default value is restored for the other tests that share this registry.
        Rejestr_Zapisz(Moduly, "KB;KP", False)
    End Sub
End Class
