' Okno postępu pokazywane na czas dłuższych operacji.
Public Class JK_Progress
    Inherits Form
    Public Label As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Text = "Proszę czekać..."}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Size = New Size(300, 80)
        Controls.Add(Label)
    End Sub
End Class

Public Module module_jk_progres
    Public Sub JK_Progres_Pokaz_Center_Form(Okno As Form, Progres As JK_Progress)
        ' Centres on the owner's outer bounds: an owner at Left 100 and Width 800 puts the
        ' 300-wide window at 100 + 250 = 350.
        Progres.Location = New Point(Okno.Left + (Okno.Width - Progres.Width) \ 2, Okno.Top + (Okno.Height - Progres.Height) \ 2)
        ' The Visible check lets a repeated call just move and repaint an already shown window.
        If Not Progres.Visible Then Progres.Show(Okno)
        Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(Progres As JK_Progress)
        Progres.Hide()
    End Sub
End Module
