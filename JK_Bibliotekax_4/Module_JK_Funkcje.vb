Public Module Module_JK_Funkcje
    ''' <summary>
    ''' Encodes the text with the key (the library's own key when it is empty). Only encoding
    ''' (Koduj True) is part of this library.
    ''' </summary>
    Public Function JK_Kr(ByVal Tekst As String, ByVal Koduj As Boolean, ByVal Klucz As String) As String
        If Not Koduj Then Throw New NotSupportedException("JK_Kr: tylko kodowanie.")
        If Klucz = "" Then Klucz = "JK_Bibliotekax_4"
        Dim Bajty = Text.Encoding.UTF8.GetBytes(Tekst)
        For i = 0 To Bajty.Length - 1
            Bajty(i) = Bajty(i) Xor (AscW(Klucz(i Mod Klucz.Length)) And 255)
        Next
        Return Convert.ToBase64String(Bajty)
    End Function

    ''' <summary>
    ''' On hover each button of the control (and of its children) turns flat, so that its
    ''' FlatAppearance border shows, and turns back when the mouse leaves.
    ''' </summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(ByVal Kontrolka As Control)
        For Each Element As Control In Kontrolka.Controls
            If TypeOf Element Is Button Then
                AddHandler Element.MouseEnter, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Flat
                AddHandler Element.MouseLeave, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Standard
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(Element)
        Next
    End Sub
End Module
