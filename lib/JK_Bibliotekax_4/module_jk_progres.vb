Namespace JK_Bibliotekax_4

    ''' <summary>Shows and hides the "please wait" window of a long job.</summary>
    Public Module module_jk_progres

        ''' <summary>Shows the window, without waiting, centred over the form and owned by it.</summary>
        Public Sub JK_Progres_Pokaz_Center_Form(ByVal pForm As Form, ByVal pProgres As JK_Progress)
            pProgres.Label.Text = "Proszę czekać..."
            pProgres.Location = JK_Srodek(pProgres, pForm)
            If Not pProgres.Visible Then pProgres.Show(pForm)
            pProgres.Refresh()
        End Sub

        ''' <summary>Hides the window.</summary>
        Public Sub JK_Progres_Ukryj(ByVal pProgres As JK_Progress)
            pProgres.Hide()
        End Sub

    End Module

    ''' <summary>
    ''' The "please wait" window: a small borderless box whose Label the job keeps up to date.
    ''' </summary>
    Public Class JK_Progress
        Inherits Form

        ''' <summary>The text of the window; the job writes its progress here.</summary>
        Public ReadOnly Label As New Label

        Public Sub New()
            Name = "JK_Progress"
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            Size = New Size(340, 70)
            BackColor = Color.White
            Dim ramka As New Panel With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle}
            Label.Dock = DockStyle.Fill
            Label.TextAlign = ContentAlignment.MiddleCenter
            Label.Font = New Font(Font.FontFamily, 10)
            ramka.Controls.Add(Label)
            Controls.Add(ramka)
        End Sub

    End Class

End Namespace
