Namespace JK_Bibliotekax_4

    ''' <summary>Messages to the user in the library's own window (Form_Komunikat).</summary>
    Public Module Module_Komunikat

        ''' <summary>
        ''' Shows a message: title, text ("|" breaks a line), icon and up to three buttons, and
        ''' returns the result of the button pressed. A button shows when it has a text or an OK
        ''' kind (an OK button with no text reads "OK"); with none, an OK button is shown. The first
        ''' button gives pWynik, the second No, the third Cancel. The message waits over the active
        ''' window. The arguments named pRezerwa are not used: the program always passes True, -1,
        ''' -1 and Nothing.
        ''' </summary>
        Public Function JK_Komunikat(ByVal pTlo As _Tlo, ByVal pIkona As _Ikona, ByVal pTytul As String, ByVal pTekst As String,
                                     Optional ByVal pPrzycisk1_Tekst As String = "", Optional ByVal pPrzycisk1 As _Button_Ikona = _Button_Ikona._Button_OK,
                                     Optional ByVal pPrzycisk2_Tekst As String = "", Optional ByVal pPrzycisk2 As _Button_Ikona = _Button_Ikona._Button_Brak,
                                     Optional ByVal pRezerwa1 As Boolean = True, Optional ByVal pRezerwa2 As Integer = -1,
                                     Optional ByVal pWynik As DialogResult = DialogResult.OK, Optional ByVal pRezerwa3 As Integer = -1,
                                     Optional ByVal pPrzycisk3_Tekst As String = "", Optional ByVal pPrzycisk3 As _Button_Ikona = _Button_Ikona._Button_Brak,
                                     Optional ByVal pRezerwa4 As Object = Nothing) As DialogResult
            Dim przyciski As New List(Of KeyValuePair(Of String, DialogResult))
            Dodaj_Przycisk(przyciski, pPrzycisk1_Tekst, pPrzycisk1, pWynik)
            Dodaj_Przycisk(przyciski, pPrzycisk2_Tekst, pPrzycisk2, DialogResult.No)
            Dodaj_Przycisk(przyciski, pPrzycisk3_Tekst, pPrzycisk3, DialogResult.Cancel)
            If przyciski.Count = 0 Then Dodaj_Przycisk(przyciski, "", _Button_Ikona._Button_OK, pWynik)

            Using okno As New Form_Komunikat(JK_Kolor_Tla(pTlo), If(pIkona = _Ikona.Stop_, SystemIcons.Hand, SystemIcons.Error),
                                             pTytul, pTekst, przyciski)
                Return okno.ShowDialog(Form.ActiveForm)
            End Using
        End Function

        ' Asks a question with Tak / Nie; True for Tak.
        Friend Function Pokaz_Pytanie(ByVal pPytanie As String) As Boolean
            Dim przyciski As New List(Of KeyValuePair(Of String, DialogResult)) From {
                New KeyValuePair(Of String, DialogResult)("Tak", DialogResult.Yes),
                New KeyValuePair(Of String, DialogResult)("Nie", DialogResult.No)}
            Using okno As New Form_Komunikat(Color.Empty, SystemIcons.Question, "Pytanie", pPytanie, przyciski)
                Return okno.ShowDialog(Form.ActiveForm) = DialogResult.Yes
            End Using
        End Function

        Private Sub Dodaj_Przycisk(ByVal pLista As List(Of KeyValuePair(Of String, DialogResult)), ByVal pTekst As String,
                                   ByVal pRodzaj As _Button_Ikona, ByVal pWynik As DialogResult)
            Dim tekst As String = If(pTekst, "")
            If tekst = "" AndAlso (pRodzaj = _Button_Ikona._Button_OK OrElse pRodzaj = _Button_Ikona.Button_Ikona_OK) Then tekst = "OK"
            If tekst <> "" Then pLista.Add(New KeyValuePair(Of String, DialogResult)(tekst, pWynik))
        End Sub

    End Module

    ''' <summary>
    ''' The message window: an icon, the text (Label_Tekst) and a row of buttons (Przyciski); the first
    ''' button answers Enter, the last one ESC.
    ''' </summary>
    Public Class Form_Komunikat
        Inherits Form

        Public ReadOnly Label_Tekst As New Label
        Public ReadOnly Przyciski As New List(Of Button)

        Friend Sub New(ByVal pKolor As Color, ByVal pIkona As Icon, ByVal pTytul As String, ByVal pTekst As String,
                       ByVal pPrzyciski As List(Of KeyValuePair(Of String, DialogResult)))
            Name = "Form_Komunikat"
            Text = If(String.IsNullOrEmpty(pTytul), "Komunikat", pTytul)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            If Not pKolor.IsEmpty Then BackColor = pKolor

            Dim ikona As New PictureBox With {.Image = pIkona.ToBitmap, .SizeMode = PictureBoxSizeMode.AutoSize, .Location = New Point(16, 16)}
            Label_Tekst.AutoSize = True
            Label_Tekst.MaximumSize = New Size(480, 0)
            Label_Tekst.Location = New Point(64, 16)
            Label_Tekst.Text = If(pTekst, "").Replace("|", Environment.NewLine)
            Controls.Add(ikona)
            Controls.Add(Label_Tekst)

            Dim rozmiar_Tekstu As Size = Label_Tekst.GetPreferredSize(New Size(480, 0))
            Dim szerokosc As Integer = Math.Max(64 + rozmiar_Tekstu.Width + 16, pPrzyciski.Count * 96 + 24)
            Dim wysokosc As Integer = 16 + Math.Max(32, rozmiar_Tekstu.Height) + 56
            ClientSize = New Size(szerokosc, wysokosc)

            ' Buttons from the right edge, in their order.
            Dim x As Integer = szerokosc - pPrzyciski.Count * 96 - 8
            For Each p In pPrzyciski
                Dim przycisk As New Button With {.Text = p.Key, .DialogResult = p.Value, .Size = New Size(88, 28),
                                                 .Location = New Point(x, wysokosc - 40), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
                                                 .UseVisualStyleBackColor = True}
                Controls.Add(przycisk)
                Przyciski.Add(przycisk)
                x += 96
            Next
            AcceptButton = Przyciski(0)
            CancelButton = Przyciski(Przyciski.Count - 1)
        End Sub

    End Class

End Namespace
