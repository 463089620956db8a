''' <summary>
''' The base form: the upper status strip shows the server and the database (Tabeal_STAT), the lower
''' one the program's status (TSL_Status); _Form_Opcje opens the parameters window.
''' </summary>
Public Class Form_Pusta
    Inherits Form
    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .SizingGrip = False}
    Public SS_Dolny As New StatusStrip
    Public TSL_Baza As New ToolStripStatusLabel
    Public TSL_Status As New ToolStripStatusLabel With {.Spring = True}
    Public WithEvents _Form_Opcje As New Button With {.Text = "...", .Size = New Size(24, 22)}

    Public Sub New()
        SS_Gorny.Items.Add(TSL_Baza)
        SS_Dolny.Items.Add(TSL_Status)
        Controls.AddRange({_Form_Opcje, SS_Gorny, SS_Dolny})
    End Sub

    Private Sub _Form_Opcje_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _Form_Opcje.Click
        Using Okno As New Form_Parametry("")
            Okno.ShowDialog(Me)
        End Using
    End Sub
End Class

''' <summary>
''' The window of the program's parameters: the connection settings and MyApp_Par_Dodatkowe's
''' entries, each with its value from the registry; OK saves them to the registry.
''' </summary>
Public Class Form_Parametry
    Inherits Form
    Public DGV_Parametry As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Public WithEvents Button_OK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom}

    ''' <summary>Blad: why the connection failed, shown in the title.</summary>
    Public Sub New(ByVal Blad As String)
        Text = "Parametry" & IIf(Blad = "", "", " - " & Blad)
        Size = New Size(560, 340)
        DGV_Parametry.Columns.Add("Parametr", "Parametr")
        DGV_Parametry.Columns.Add("Wartosc", "Wartość")
        DGV_Parametry.Columns(0).ReadOnly = True
        DGV_Parametry.Columns(0).Width = 280
        DGV_Parametry.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        For Each Nazwa In _Parametry_Polaczenia.Concat(MyApp_Par_Dodatkowe.Nazwy)
            DGV_Parametry.Rows.Add(Nazwa, Rejestr_Odczytaj(Nazwa, False))
        Next
        Controls.AddRange({DGV_Parametry, Button_OK})
    End Sub

    Private Sub Button_OK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button_OK.Click
        DGV_Parametry.EndEdit()
        For Each Wiersz As DataGridViewRow In DGV_Parametry.Rows
            Rejestr_Zapisz(Wiersz.Cells(0).Value, Wiersz.Cells(1).Value & "", False)
        Next
        DialogResult = DialogResult.OK
    End Sub
End Class
