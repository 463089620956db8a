''' <summary>A small window with a moving bar, shown while the program works.</summary>
Public Class JK_Progress
    Inherits Form

    ''' <summary>
    ''' No border or taskbar button, and Manual start position, so that JK_Progres_Pokaz_Center_Form
    ''' places the bar itself through Location before Show.
    ''' </summary>
    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Size = New Size(300, 24)
        Controls.Add(New ProgressBar With {.Dock = DockStyle.Fill, .Style = ProgressBarStyle.Marquee})
    End Sub
End Class

Public Module module_jk_progres
    Public Sub JK_Progres_Pokaz_Center_Form(ByVal Form As Form, ByVal Progres As JK_Progress)
        ' Centres the bar on the form's outer bounds in screen coordinates: a form at Left 100 and
        ' Width 800 with the 300-wide bar gives X = 100 + (800 - 300) \ 2 = 350.
        Progres.Location = New Point(Form.Left + (Form.Width - Progres.Width) \ 2, Form.Top + (Form.Height - Progres.Height) \ 2)
        Progres.Show(Form)
        Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal Progres As JK_Progress)
        Progres.Hide()
    End Sub
End Module
