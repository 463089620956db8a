' Imports the rows of an Excel transaction report into the accounting system as cash-bank entries.
' Wczytaj_Plik fills the shared _DataTable from the sheet "raport transakcyjny". Zapisz_Plik logs
' in automatically and hands that table to Dodaj_Zapisy, which writes a KP receipt for each data
' row, an optional KW payment, and a settlement against a matching invoice, all inside the open
' report of the register chosen in ComboBox_Rejestry. Progress is reported through dodajopis.
' Dodaj_KNT and Uzyj_KNT_Nieokreslony build a contractor from a row and fall back to the
' !NIEOKREŚLONY! contractor.
Imports CDNBase
Imports OP_KASBOLib
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.module_jk_progres
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports CDNHeal

Public Class Form1
    Public GenerujDokumenty_BLAD As Boolean = False
    Public Form_Status As JK_Bibliotekax_4.JK_Form_Status = Nothing
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' Holds the loaded sheet. Wczytaj_Plik replaces it on each load and Dodaj_Zapisy reads it, so
    ''' the import always uses the most recently loaded file.
    ''' </summary>
    Public _DataTable As New DataTable
    ''' <summary>
    ''' Late-bound contractor collection created in Dodaj_KNT; it stays bound to sesja_KNT, which is
    ''' saved afterwards.
    ''' </summary>
    Private Podmioty
    ''' <summary>
    ''' Starts as True and is replaced in Form1_Load by the licence demo flag; it only adds the demo
    ''' notice to import messages.
    ''' </summary>
    Public demo As Boolean = True
    Public _load As Boolean = True
    Dim sesja_KNT As AdoSession
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        MyApp_Par_Dodatkowe.AddNew("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", "KB;KP", "", Nothing, Nothing)
        JK_Dodaj_Handler_MouseEnter_Leave(Me)
        Module_JK_Tabele._Wspolpraca_Z_Optima = True
        Module_JK_Tabele._Sprawdzac_Wersje = False
        Ustal_Connection(Me, "KB;KP", True)
        ' Tag is checked right after Ustal_Connection receives the form, and a False value ends
        ' the whole process before the form is shown.
        If Tag = False Then End


    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True
        TSL_Status.TextAlign = ContentAlignment.MiddleLeft
        ' The demo flag is read here, but the TOP 25 limit in Wczytaj_Plik checks the licence flag
        ' directly.
        demo = Module_JK_Licencja._Czy_Wersja_Demo

        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)

        JK_OPT_Wielofirmowosc(Me)

        My.Application.DoEvents()
        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""

        ' Every bank account symbol fills ComboBox_Rejestry, and Dodaj_Zapisy later looks up the
        ' register by the combo's trimmed text.
        Dim dt As DataTable = Tabela_Select("BRa_Symbol", "CDN.BnkRachunki", "", "", False, 0)

        ComboBox_Rejestry.DisplayMember = "BRa_Symbol"
        ComboBox_Rejestry.DataSource = dt
    End Sub
    ''' <summary>
    ''' Builds the contractor for a report row. When the registry answer is "Tak", it uses the
    ''' !NIEOKREŚLONY! contractor without creating a new one. Otherwise it adds a final-customer
    ''' contractor in its own session. Any failure while adding also falls back to !NIEOKREŚLONY!.
    ''' </summary>
    Function Dodaj_KNT(ByVal pom_tab_TraNag_row As DataRow) As Kontrahent
        Dim rKontrahent_KNT As Kontrahent = Nothing
        If Rejestr_Odczytaj("Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK" Then
            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
            rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
        Else
            sesja_KNT = JK_OPT_Login.CreateSession

            Try
                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")

                rKontrahent_KNT = Podmioty.addNew

                ' The acronym is "Dz." plus the first 20 characters of column 0, so rows whose
                ' column 0 starts the same way produce the same acronym.
                rKontrahent_KNT.Akronim = "Dz." & Mid((pom_tab_TraNag_row(0) & "").ToString, 1, 20)
                rKontrahent_KNT.Finalny = 1
                ' Column 6 is split into 50-character pieces. For example, a 120-character name
                ' gives Nazwa1 characters 1–50, Nazwa2 51–100 and Nazwa3 101–120, and Mid returns
                ' "" for pieces past the end.
                rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(6) & "").ToString, 1, 50)
                rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(6) & "").ToString, 51, 50)
                rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(6) & "").ToString, 101, 50)
                rKontrahent_KNT.Adres.Ulica = (pom_tab_TraNag_row(10) & "").ToString
                rKontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row(8) & "").ToString
                rKontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row(9) & "").ToString
                rKontrahent_KNT.Adres.Poczta = (pom_tab_TraNag_row(9) & "").ToString
                sesja_KNT.Save()
                Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & (pom_tab_TraNag_row(6) & "").ToString, False, "", False, False)
                ' After saving, the contractor is loaded again by its code so the caller gets the
                ' stored record, with quotes doubled in the filter.
                rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & rKontrahent_KNT.Akronim.Replace("'", "''") & "'")

            Catch ex As Exception
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row(6) & "").ToString & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
            End Try
        End If

        Return rKontrahent_KNT
    End Function

    ''' <summary>
    ''' Ignores the passed-in contractor and loads !NIEOKREŚLONY! in a fresh sesja_KNT. It then
    ''' overwrites the NIP, names and address on that object from the row but does not save the
    ''' session itself.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony(ByVal rKontrahent_KNT As Kontrahent, ByVal pom_tab_TraNag_row As DataRow) As Kontrahent
        sesja_KNT = JK_OPT_Login.CreateSession
        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
        ' The NIP is read from the column named "Nip" with spaces and dashes removed, so "123-45
        ' 67" becomes "1234567".
        rKontrahent_KNT.NipE = pom_tab_TraNag_row("Nip").ToString.Replace(" ", "").Replace("-", "").Trim
        rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(6) & "").ToString, 1, 50)
        rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(6) & "").ToString, 51, 50)
        rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(6) & "").ToString, 101, 50)

        rKontrahent_KNT.Adres.Ulica = (pom_tab_TraNag_row(10) & "").ToString
        rKontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row(8) & "").ToString
        rKontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row(9) & "").ToString
        rKontrahent_KNT.Adres.Poczta = (pom_tab_TraNag_row(9) & "").ToString

        Return rKontrahent_KNT
    End Function
    Private Sub Button_Wczytaj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Wczytaj.Click
        Wczytaj_Plik()
    End Sub
    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click
        Zapisz_Plik()
    End Sub

    Private Sub Zapisz_Plik()

        ' The import runs only after automatic login with the KB and KP modules succeeds. In
        ' either case the progress window is hidden afterwards.
        If JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing) Then

            Dodaj_Zapisy()

            Button_Zapisz.Text = "Rozpocznij import"
            ' The button is disabled after an import, so the same table cannot be imported twice
            ' until a file is loaded again.
            Button_Zapisz.Enabled = False
        End If
        JK_Progres_Ukryj(JK_Progres)

    End Sub

    Private Sub ComboBox_Bazy_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged
        ' Switching databases is done only for licence versions above 1.
        If _Licencja_WersjaNr > 1 Then
            Dim ComboBox_Bazy_Combo As String
            Dim Baza As String()
            ComboBox_Bazy_Combo = ComboBox_Bazy_Wielofirmowosc.Text
            ' The combo text must contain at least one ";". The part after the first ";" is used
            ' as the database name, and text without ";" makes Baza(1) throw.
            Baza = ComboBox_Bazy_Combo.Split(";")

            Dim _string_poloczenia As String = "Data Source=" & _Serwer & ";Initial Catalog=" & Baza(1) & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
            Try
                ' Errors from closing the previous connection are ignored so that the switch still
                ' goes ahead when no connection was open.
                Connection_Baza.Close()
            Catch ex As Exception
            End Try
            Connection_Baza = New SqlClient.SqlConnection(_string_poloczenia)
            Connection_Baza.Open()

            ' The shared command is recreated on the new connection with a 15-second timeout
            ' before Tabeal_STAT runs.
            Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand
            Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
            Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
            Tabeal_STAT()
        End If

    End Sub

    Private Sub Wczytaj_Plik()
        _DataTable = New DataTable
        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Plik XLS|*.xls"
        ' "*.xls" is preset as a marker: if the dialog is cancelled the name stays unchanged and
        ' nothing is read.
        OpenFileDialog1.FileName = "*.xls"
        OpenFileDialog1.ShowDialog()
        Refresh()
        If OpenFileDialog1.FileName <> "*.xls" Then
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try
                ' HDR=No makes the first sheet row a data row, and IMEX=1 reads mixed columns as
                ' text. This keeps the row positions used by Dodaj_Zapisy fixed.
                Dim connstring_excel As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & OpenFileDialog1.FileName & ";Extended Properties=""Excel 12.0;HDR=No;IMEX=1"""
                ' The demo version reads only the first 25 sheet rows, header rows included.
                Dim zapytanie_excel As String = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  25 ", "") & " * FROM [raport transakcyjny$]"
                Using conn_excel As New OleDb.OleDbConnection(connstring_excel)
                    conn_excel.Open()
                    Dim command_excel As OleDb.OleDbCommand = New OleDb.OleDbCommand(zapytanie_excel, conn_excel)
                    Dim da_excel As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(command_excel)

                    da_excel.Fill(_DataTable)

                    da_excel.Dispose()
                    command_excel.Dispose()
                    conn_excel.Close()
                    conn_excel.Dispose()
                End Using

                ' The item count leaves out five sheet rows, matching the loop range in
                ' Dodaj_Zapisy. For example, 15 rows show 10 items.
                Button_Zapisz.Text = "Rozpocznij import (pozycji: " & _DataTable.Rows.Count - 5 & ")"
                Button_Zapisz.Enabled = True
            Catch ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.Error_, _Ikona.Error_, "Błąd", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            End Try

            JK_Progres_Ukryj(JK_Progres)
        End If

    End Sub

    ''' <summary>
    ''' Runs once per loaded table. Row 1, column 4 names the category for the whole file. Each row
    ''' from index 3 to Count−3 is one transaction: column 0 is the date, column 2 the ID, column 4
    ''' the receipt amount and column 6 the payment amount. An error on one row is logged and the
    ''' loop moves on to the next row.
    ''' </summary>
    Sub Dodaj_Zapisy()
        If _DataTable.Rows.Count > 0 Then
        ' The category description in row 1 must be text; its quotes are doubled so it can be used
        ' in the LIKE filter.
        Dim search As String = CStr(_DataTable.Rows.Item(1).Item(4)).Replace("'", "''")   'pobierame opis kategorii
        Dim dt As DataTable = Tabela_Select("*", "CDN.Kategorie", "Kat_Opis like '" & search & "%'", "", False, 0)
        ' Without a category matching the description as a prefix, no row is imported.
        If dt.Rows.Count > 0 Then


            dodajopis(IIf(demo, "#C", "") & "Liczba dokumentów do przeniesienia: " & _DataTable.Rows.Count - 5 & IIf(demo, " - wersja DEMO przenosi max 20 dokumentów.", ""))


            ' With 15 rows the loop covers indexes 3 through 12, which is 10 rows. The counter
            ' shown is nrWiersza−2, so index 3 is reported as item 1.
            For nrWiersza As Integer = 3 To _DataTable.Rows.Count - 3


                Dim wiersz As DataRow = _DataTable.Rows.Item(nrWiersza)
                dodajopis("(" & (nrWiersza - 2) & " z " & (_DataTable.Rows.Count - 5) & ") Generuję zapisy KB dla ID: " & wiersz(2))
                TSL_Status.Text = "(" & (nrWiersza - 2) & " z " & (_DataTable.Rows.Count - 5) & ") Generuję zapisy KB dla ID: " & wiersz(2)

                ' DoEvents lets the status strip repaint between rows during this long loop.
                My.Application.DoEvents()
                Dim NazwaKnt As String = "DoRozliczenia BlueMedia"
                Try

                    ' A new session is opened for every row, so each row's entries are saved
                    ' independently of earlier rows.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession
                    Dim Rachunek As OP_KASBOLib.RachunekClass = Nothing
                    Try

                        Rachunek = JK_OPT_Sesja.CreateObject("CDN.Rachunki").Item(" BRa_Symbol = '" & ComboBox_Rejestry.Text.Trim & "' ")


                        ' Picks the first unclosed report of the register whose start date is on
                        ' or before the row date and whose close date is on or after it. A missing
                        ' close date is treated as 2030-12-31.
                        Dim dtRaporty As DataTable = Tabela_Select(" top (1) * ", "cdn.BnkRaporty", "BRp_BRaID = " & Rachunek.ID & " and BRp_DataDok <= '" & (wiersz(0) & "").ToString.Replace("'", "''") & "' and isnull(BRp_DataZam,'2030-12-31') >= '" & (wiersz(0) & "").ToString.Replace("'", "''") & "' and BRp_Zamkniety = 0 ", "", False, 0)
                        If dtRaporty.Rows.Count > 0 Then
                            Dim ZapisKB As OP_KASBOLib.ZapisKBClass
                            ZapisKB = JK_OPT_Sesja.CreateObject("CDN.ZapisyKB").AddNew
                            ZapisKB.Rachunek = Rachunek

                            Dim RaportKB As OP_KASBOLib.RaportKBClass = JK_OPT_Sesja.CreateObject("CDN.RaportyKB").Item(" BRp_BRpID = " & dtRaporty.Rows(0).Item("BRp_BRpID") & " ")
                            ZapisKB.RaportKB = RaportKB

                            ' The receipt numbering uses the KP document definition, with the
                            ' register set to the account symbol.
                            Dim nr As OP_KASBOLib.NumeratorClass = ZapisKB.Numerator
                            'ustalamy numerator na podstawie typu dokumentu
                            Dim pom_Def_DOK As DefinicjaDokumentuClass = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='KP'")
                            ''TYP DOKUMENTU
                            nr.DefinicjaDokumentu = pom_Def_DOK
                            ''REJESTR
                            nr.Rejestr = Rachunek.Symbol
                            ZapisKB.DataDok = wiersz(0)
                            ' Dots are swapped for commas before CDbl, so "12.50" becomes "12,50".
                            ' This parses as 12.5 only under a culture whose decimal separator is
                            ' a comma.
                            ZapisKB.Kwota = CDbl(wiersz(4).ToString.Replace(".", ","))
                            ZapisKB.Kierunek = 1

                            Dim Kategoria As CDNHeal.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_Opis like '" & search & "%'")
                            ' The foreign number is the category code, a dash and the row ID. For
                            ' example, code "ABC" and ID 123 give "ABC-123".
                            ZapisKB.NumerObcy = Kategoria.Kod & "-" & wiersz(2)

                            ' Invoices are matched by a document attribute whose text equals that
                            ' same "code-ID" string. Only the first match is used below.
                            Dim dtFaktury As DataTable = Tabela_Select("VaN_VaNID, VaN_PodID, VaN_IdentKsieg", "CDN.DokAtrybuty INNER JOIN CDN.VatNag ON CDN.DokAtrybuty.DAt_VaNID = CDN.VatNag.VaN_VaNID", "DAt_WartoscTxt = '" & Kategoria.Kod.Replace("'", "''") & "-" & (wiersz(2) & "").ToString.Replace("'", "''") & "'", "", False, 0)
                            Dim Kontrahent As CDNHeal.KontrahentClass
                            If dtFaktury.Rows.Count > 0 Then


                                ' When the invoice's VaN_PodID is 1, or no invoice matches, the
                                ' receipt goes to the contractor whose Knt_Nazwa1 equals
                                ' NazwaKnt.
                                If dtFaktury.Rows(0).Item("VaN_PodID") = 1 Then
                                    Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nazwa1 ='" & NazwaKnt & "'")
                                Else
                                    Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_KntID = " & dtFaktury.Rows(0).Item("VaN_PodID"))
                                End If
                            Else

                                Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nazwa1 ='" & NazwaKnt & "'")
                            End If
                            ZapisKB.Podmiot = Kontrahent
                            ZapisKB.Kategoria = Kategoria
                            JK_OPT_Sesja.Save()
                            dodajopis("#SZapisano dokument: " & ZapisKB.Name & " kwota:" & ZapisKB.Kwota)


                            ' The string is compared with 0 through late-bound conversion. A zero
                            ' amount skips only the KW payment, because the KP receipt for this
                            ' row has already been saved.
                            If wiersz(6).ToString.Replace(".", ",") <> 0 Then

                                Dim ZapisKB2 As OP_KASBOLib.ZapisKBClass
                                ZapisKB2 = JK_OPT_Sesja.CreateObject("CDN.ZapisyKB").AddNew
                                Dim nr2 As OP_KASBOLib.NumeratorClass = ZapisKB2.Numerator
                                'ustalamy numerator na podstawie typu dokumentu
                                Dim pom_Def_DOK2 As DefinicjaDokumentuClass = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='KW'")
                                ''TYP DOKUMENTU
                                nr2.DefinicjaDokumentu = pom_Def_DOK2
                                ''REJESTR
                                Dim Rachunek2 As OP_KASBOLib.RachunekClass = JK_OPT_Sesja.CreateObject("CDN.Rachunki").Item("BRa_Symbol = '" & ComboBox_Rejestry.Text & "'")
                                ' The payment uses the untrimmed combo text for its register and
                                ' the same open report as the receipt.
                                ZapisKB2.Rachunek = Rachunek2
                                nr2.Rejestr = Rachunek2.Symbol
                                Dim RaportKB2 As OP_KASBOLib.RaportKBClass = JK_OPT_Sesja.CreateObject("CDN.RaportyKB").Item(" BRp_BrpID = " & dtRaporty.Rows(0).Item("BRp_BRpID") & " ")
                                ZapisKB2.RaportKB = RaportKB2
                                ZapisKB2.DataDok = wiersz(0)
                                ZapisKB2.Kwota = CDbl(wiersz(6).ToString.Replace(".", ","))
                                ' Direction −1 marks this as an outgoing entry, the opposite of
                                ' the receipt's direction 1.
                                ZapisKB2.Kierunek = -1
                                Dim KontrahentTmp = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_KntID = 4 ")
                                ZapisKB2.Podmiot = KontrahentTmp
                                Dim Kategoria2 As CDNHeal.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item("Kat_Opis like '" & search & "%'")
                                ZapisKB2.Kategoria = Kategoria2
                                ZapisKB2.NumerObcy = Kategoria2.Kod & "-" & wiersz(2)

                                JK_OPT_Sesja.Save()
                                dodajopis("#SZapisano dokument: " & ZapisKB2.Name & " kwota:" & ZapisKB2.Kwota)

                            Else
                                dodajopis("#PPozycja [" & wiersz(2).ToString.Trim & "] z wartoscia 0.00, pozycja zostanie pominieta!")
                            End If


                            ' Settlement is tried only when an invoice matched. Its failure is
                            ' logged without undoing the receipt or the payment already saved.
                            If dtFaktury.Rows.Count > 0 Then

                                Try
                                    Dim Rozliczenie As OP_KASBOLib.RozliczenieKBClass = JK_OPT_Sesja.CreateObject("CDN.RozliczeniaKB").AddNew
                                    Dim ZapisKB3 As OP_KASBOLib.ZapisKBClass = JK_OPT_Sesja.CreateObject("CDN.ZapisyKB").Item(" BZp_BZpID = " & ZapisKB.ID & " ")
                                    Dim ZdarzenieKB As OP_KASBOLib.ZdarzenieKBClass = JK_OPT_Sesja.CreateObject("CDN.ZdarzeniaKB").Item(" BZd_DokumentTyp = 2 and BZd_DokumentID = " & dtFaktury.Rows(0).Item("VaN_VanID") & " ")
                                    ' The saved receipt is settled against the cash-bank event
                                    ' that refers to the matched invoice ID.
                                    Rozliczenie.UstawDokumentyKB(ZapisKB, ZdarzenieKB, 1)
                                    JK_OPT_Sesja.Save()
                                    dodajopis("#NRozliczono dokumenty: " & ZapisKB.Name & " z " & dtFaktury.Rows(0).Item("VaN_IdentKsieg"))

                                Catch ex As Exception
                                    dodajopis("#PBłąd rozliczenia dokumentów: " & ZapisKB.Name & " z " & dtFaktury.Rows(0).Item("VaN_IdentKsieg") & " - " & ex.Message)
                                End Try
                            End If
                        Else
                            dodajopis("#CBłąd - brak otwartego raportu na dzień zapisu: " & wiersz(0))
                        End If

                    Catch ex As Exception When Rachunek Is Nothing
                        dodajopis("#CBłąd - brak rejestru kasowego: " & ComboBox_Rejestry.Text)
                    End Try

                    NazwaKnt = ""
                Catch ex As Exception
                    ' Logs the inner exception's message too when there is one, because errors
                    ' from the accounting objects often carry the real cause there.
                    If Not IsNothing(ex.InnerException) Then
                        dodajopis("#CBłąd generowania zapisu KP! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message)
                    Else
                        dodajopis("#CBłąd generowania zapisu KP! " & vbNewLine & ex.Message)
                    End If

                End Try


            Next

        Else
            dodajopis("#CNie rozpoznałem kategorii! Przerywam import!")
        End If
        End If

        ''WYSWIETLA INFO O WERSJA DEMO
        If demo Then
            ' In demo mode the item count and the demo notice are logged again at the end of the
            ' run.
            dodajopis(IIf(demo, "#C", "") & "Liczba dokumentów do przeniesienia: " & _DataTable.Rows.Count - 5 & IIf(demo, " - wersja DEMO przenosi max 20 dokumentów.", ""))
        End If

        ' Logs out after every run, including runs where the table was empty or no category
        ' matched.
        Wylogowanie()
        My.Application.DoEvents()
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub

    ''' <summary>
    ''' Passes the full text, prefix included, to the status form. The status strip gets the text
    ''' without its two-character "#X" prefix, so "#SZapisano…" is shown as "Zapisano…".
    ''' </summary>
    Sub dodajopis(ByVal opis As String)
        Form_Status_Dodaj_Opis(opis, False, "", False, False)
        If Mid(opis, 1, 1) = "#" Then opis = Mid(opis, 3)
        TSL_Status.Text = opis


    End Sub

    ''' <summary>
    ''' Disables the import button. No Handles clause connects it to a control here.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Button_Zapisz.Enabled = False
    End Sub
End Class
