Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' The look shared by the library's windows: the images of the import log's steps, the
    ''' backgrounds and icons of messages, and the hover handler of a form's buttons.
    ''' </summary>
    Public Module JK_Funkcje_Graficzne

        ''' <summary>
        ''' The image of a step in the import log. Sukces, Info, Lista and Uwaga keep the numbers
        ''' callers pass bare.
        ''' </summary>
        Public Enum _TN_Image
            Sukces = 1
            _Tni_Ok = 2
            _Tni_Brak = 3
            Info = 14
            Lista = 17
            Uwaga = 20
        End Enum

        ''' <summary>
        ''' A background: of a step in the import log (Brak, Wyroznione, _Tlo_Brak) or of a message.
        ''' Brak and Wyroznione keep the numbers callers pass bare.
        ''' </summary>
        Public Enum _Tlo
            Brak = 0
            Wyroznione = 1
            _Tlo_Brak = 2
            _komunikat_czerwone = 3
            Szare = 4
            Tlo_Powiadomia_Bezpieczenstwa = 5
        End Enum

        ''' <summary>The icon of a message.</summary>
        Public Enum _Ikona
            _error = 0
            Ikona_Error = 1
            Stop_ = 2
            Blad = 3
        End Enum

        ''' <summary>The kind of a message button: an OK button, or none when its text is empty too.</summary>
        Public Enum _Button_Ikona
            _Button_Brak = 0
            _Button_OK = 1
            Button_Ikona_Brak = 2
            Button_Ikona_OK = 3
        End Enum

        ''' <summary>
        ''' Gives every button in the control and its children a hover look: a thicker border and a
        ''' hand cursor while the mouse is over it.
        ''' </summary>
        Public Sub JK_Dodaj_Handler_MouseEnter_Leave(ByVal pControl As Control)
            For Each c As Control In pControl.Controls
                Dim przycisk As Button = TryCast(c, Button)
                If przycisk IsNot Nothing Then
                    przycisk.Cursor = Cursors.Hand
                    AddHandler przycisk.MouseEnter, Sub() przycisk.FlatAppearance.BorderSize = 2
                    AddHandler przycisk.MouseLeave, Sub() przycisk.FlatAppearance.BorderSize = 1
                End If
                JK_Dodaj_Handler_MouseEnter_Leave(c)
            Next
        End Sub

        ' Where pOkno stands centred over pNad.
        Friend Function JK_Srodek(ByVal pOkno As Form, ByVal pNad As Form) As Point
            Return New Point(pNad.Left + (pNad.Width - pOkno.Width) \ 2, pNad.Top + (pNad.Height - pOkno.Height) \ 2)
        End Function

        ' The colour of a background, Color.Empty where the control keeps its own.
        Friend Function JK_Kolor_Tla(ByVal pTlo As _Tlo) As Color
            Select Case pTlo
                Case _Tlo.Wyroznione : Return Color.FromArgb(255, 242, 204)
                Case _Tlo._komunikat_czerwone : Return Color.FromArgb(255, 225, 225)
                Case _Tlo.Szare : Return Color.Gainsboro
                Case _Tlo.Tlo_Powiadomia_Bezpieczenstwa : Return Color.FromArgb(255, 236, 179)
                Case Else : Return Color.Empty
            End Select
        End Function

        ' A 16x16 image of a log step: a coloured disc with a white mark (a tick, "i", "+", "!"),
        ' or three lines for a list.
        Friend Function JK_Obraz(ByVal pObraz As _TN_Image) As Bitmap
            Dim obraz As New Bitmap(16, 16)
            Using g As Graphics = Graphics.FromImage(obraz)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                If pObraz = _TN_Image.Lista Then
                    For y As Integer = 3 To 13 Step 5
                        g.FillRectangle(Brushes.DimGray, 2, y, 12, 2)
                    Next
                    Return obraz
                End If
                Dim kolor As Color = Color.RoyalBlue
                Dim znak As String = "i"
                Select Case pObraz
                    Case _TN_Image.Sukces : kolor = Color.ForestGreen : znak = ""
                    Case _TN_Image._Tni_Ok : kolor = Color.ForestGreen : znak = "+"
                    Case _TN_Image._Tni_Brak : kolor = Color.DarkOrange : znak = "!"
                    Case _TN_Image.Uwaga : kolor = Color.Firebrick : znak = "!"
                End Select
                Using pedzel As New SolidBrush(kolor)
                    g.FillEllipse(pedzel, 0, 0, 15, 15)
                End Using
                If znak = "" Then
                    Using pioro As New Pen(Color.White, 2)
                        g.DrawLines(pioro, {New Point(4, 8), New Point(7, 11), New Point(12, 4)})
                    End Using
                Else
                    Using czcionka As New Font(FontFamily.GenericSansSerif, 8, FontStyle.Bold)
                        Dim format As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                        g.DrawString(znak, czcionka, Brushes.White, New RectangleF(0, 0, 16, 16), format)
                    End Using
                End If
            End Using
            Return obraz
        End Function

    End Module

End Namespace
