''' <summary>The status window: a line a message.</summary>
Public Class JK_Form_Status
    Inherits Form
    Public ListView_Opis As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .HeaderStyle = ColumnHeaderStyle.None, .FullRowSelect = True}

    Public Sub New()
        Text = "Status"
        Size = New Size(640, 360)
        ListView_Opis.Columns.Add("", 1200)
        Controls.Add(ListView_Opis)
    End Sub
End Class

Public Module Module_Form_Status
    Public Form_Status_Okno As JK_Form_Status
    Private ReadOnly Kolory As New Dictionary(Of String, Color) From {{"C", Color.Red}, {"N", Color.Blue}, {"P", Color.DarkOrange}, {"S", Color.Green}}

    ''' <summary>
    ''' Adds the message as a line of the status window, which opens at the first message. A leading
    ''' "#" and a letter give the line's colour (C red, N blue, P orange, S green) and are not shown.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(ByVal Opis As String, ByVal Wyczysc As Boolean, ByVal Tytul As String, ByVal Pogrubiony As Boolean, ByVal Ukryj As Boolean)
        If Form_Status_Okno Is Nothing OrElse Form_Status_Okno.IsDisposed Then Form_Status_Okno = New JK_Form_Status
        Dim Kolor = Color.Black
        If Opis.StartsWith("#") AndAlso Opis.Length > 1 Then
            Kolory.TryGetValue(Opis.Substring(1, 1), Kolor)
            Opis = Opis.Substring(2)
        End If
        Dim Linia = Form_Status_Okno.ListView_Opis.Items.Add(Opis)
        Linia.ForeColor = Kolor
        Form_Status_Okno.Show()
        Linia.EnsureVisible()
        Form_Status_Okno.Refresh()
    End Sub
End Module
