Public Module Module_Komunikat
    Public Enum _Tlo
        Error_
    End Enum

    Public Enum _Ikona
        Error_
    End Enum

    Public Enum _Button_Ikona
        Brak
        OK
    End Enum

    ''' <summary>
    ''' A message window with the title, text and icon, on the background given, and up to three
    ''' buttons: each has a text (empty: its icon's name) and an icon (Brak: no button); the first two
    ''' return Wynik1 and Wynik2, the third Cancel. Modal shows it as a dialog and returns the button's
    ''' result, else it returns None at once.
    ''' </summary>
    Public Function JK_Komunikat(ByVal Tlo As _Tlo, ByVal Ikona As _Ikona, ByVal Tytul As String, ByVal Tekst As String,
                                 ByVal Przycisk1 As String, ByVal Przycisk1_Ikona As _Button_Ikona, ByVal Przycisk2 As String, ByVal Przycisk2_Ikona As _Button_Ikona,
                                 ByVal Modalny As Boolean, ByVal Sekundy As Integer, ByVal Wynik1 As DialogResult, ByVal Wynik2 As DialogResult,
                                 ByVal Przycisk3 As String, ByVal Przycisk3_Ikona As _Button_Ikona, ByVal Wlasciciel As Form) As DialogResult
        Dim Okno As New Form With {.Text = Tytul, .ClientSize = New Size(420, 130), .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False,
                                   .StartPosition = FormStartPosition.CenterScreen, .BackColor = IIf(Tlo = _Tlo.Error_, Color.MistyRose, SystemColors.Control)}
        Okno.Controls.Add(New PictureBox With {.Image = IIf(Ikona = _Ikona.Error_, SystemIcons.Error, SystemIcons.Information).ToBitmap, .Location = New Point(12, 12), .Size = New Size(32, 32)})
        Okno.Controls.Add(New Label With {.Text = Tekst, .Location = New Point(56, 12), .Size = New Size(352, 76)})
        Dim Przyciski As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
        For Each Przycisk In {Tuple.Create(Przycisk1, Przycisk1_Ikona, Wynik1), Tuple.Create(Przycisk2, Przycisk2_Ikona, Wynik2), Tuple.Create(Przycisk3, Przycisk3_Ikona, DialogResult.Cancel)}
            If Przycisk.Item2 <> _Button_Ikona.Brak Then Przyciski.Controls.Add(New Button With {.Text = IIf(Przycisk.Item1 = "", Przycisk.Item2.ToString, Przycisk.Item1), .DialogResult = Przycisk.Item3})
        Next
        Okno.Controls.Add(Przyciski)
        If Modalny Then Return Okno.ShowDialog(Wlasciciel)
        Okno.Show(Wlasciciel)
        Return DialogResult.None
    End Function
End Module
