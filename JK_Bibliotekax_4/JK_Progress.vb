' A small progress window, shown while the program works.
Public Class JK_Progress
    Inherits Form

    ''' <summary>
    ''' Manual, because JK_Progres_Pokaz_Center_Form sets Location itself: over a form at Left 100
    ''' and Width 800, the 300-wide window goes to Left 100 + (800 - 300) \ 2 = 350.
    ''' </summary>
    Public Sub New()
        Text = "Proszę czekać..."
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Size = New Size(300, 70)
        Controls.Add(New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Dock = DockStyle.Fill})
    End Sub
End Class

Public Module module_jk_progres
    Public Sub JK_Progres_Pokaz_Center_Form(Forma As Form, Progres As JK_Progress)
        Progres.Location = New Point(Forma.Left + (Forma.Width - Progres.Width) \ 2, Forma.Top + (Forma.Height - Progres.Height) \ 2)
        Progres.Show()
        ' Refresh paints the window at once, before the caller goes on.
        Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(Progres As JK_Progress)
        Progres.Hide()
    End Sub
End Module
