' Handles the form's buttons. The buttons load an input file, save the loaded documents after an
' accounting-system logon, reconnect to a company database and read a JPK V7 XML file. A registry
' setting picks the old or new routine for both loading and saving. The JPK reader fills
' tbl_FakturyVAT7 and liczba_faktur, and it enables Button_Zapisz once a file has been read
' without a decoding error. Zapisz_PLIK disables that button again after it runs.
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.SelectPdf
Imports System.Xml
Imports System.Data.SqlClient

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
        Form_Status_Kasuj_Poprzedne_Statusy()
        ' Any registry value other than "NIE" selects the new import routine. Case and surrounding
        ' spaces are ignored in the comparison.
        If Rejestr_Odczytaj("Czy używać nowego formatu importu", False).ToString.Trim.ToUpper = "NIE" Then
            Wczytaj_PLIK()
        Else
            Wczytaj_PLIK_NEW()
        End If


        ' The header grid is refreshed after either import routine, always from
        ' _DokumentyVAT.Dokumenty_VAT.
        Me.JKDGV_Nag.Odswiez_DGV(True, Me._DokumentyVAT.Dokumenty_VAT, False)
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        Zapisz_PLIK()
    End Sub
    Private Sub Zapisz_PLIK()
        ' Nothing is added unless this logon call returns True. If it fails, Button_Zapisz stays
        ' enabled, so the save can be tried again.
        If JK_CDN_Logowanie_OPT("KB;KP",
                                TSCB_Wielofirmowosc,
                                New CDNBase.ApplicationClass,
                                JK_OPT_Login, False, Nothing, False) Then
            Form_Status_Opis_Ukryj_Liste()

            ' Uses the same registry test as loading, so each save runs the routine that matches
            ' the import format.
            If Rejestr_Odczytaj("Czy używać nowego formatu importu", False).ToString.Trim.ToUpper = "NIE" Then
                Dodaj_Vat()
            Else
                Dodaj_Vat_New()
            End If
            ' The button is disabled once the add routine returns. Its result is not checked, so
            ' the same data cannot be saved twice from this button.
            Button_Zapisz.Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' Runs only when _Licencja_WersjaNr exceeds 1. The selected item's value becomes the database
    ''' name. For example, with _Serwer "S1", a selected value "FirmaA" and integrated security on,
    ''' the string is "Data Source=S1;Initial Catalog=FirmaA;Integrated Security=True".
    ''' </summary>
    Private Sub TSCB_Wielofirmowosc_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _Licencja_WersjaNr > 1 Then
            Dim Connection_String As String = "Data Source=" & _Serwer & ";Initial Catalog=" + TSCB_Wielofirmowosc.SelectedItem.value + ";" + IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
            ' Close errors are swallowed, so a connection that is missing or already closed does
            ' not block the switch.
            Try
                Connection_Baza.Close()
            Catch ex As Exception
            End Try
            Connection_Baza = New SqlClient.SqlConnection(Connection_String)
            ' Open is outside any Try, so a failure to connect propagates to the caller.
            Connection_Baza.Open()
            ' The shared command object is rebuilt on the new connection, with a 15-second timeout
            ' and plain-text commands. The two calls below run only after this setup.
            Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand
            Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
            Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
            Tabeal_STAT()
            Tabeal_Komunikaty("")

        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Wczytaj_PLIK_VAT7()
    End Sub
    ''' <summary>
    ''' Reads the JPK file by text search, not with an XML parser. Each sales row typed "G" becomes
    ''' a nine-slot ArrayList. Slot 5 holds the document number. Slot 8 holds a list of {category,
    ''' code} pairs: 3 with the TypDokumentu value, 0 for GTU codes, and 1 for procedure markers.
    ''' </summary>
    Private Sub Wczytaj_PLIK_VAT7()
        liczba_faktur = 0
        Button1.Text = "Otwórz plik JPK V7 XML"
        Button_Zapisz.Enabled = False
        Me.OpenFileDialog1.Filter = "Plik XML|*.xml"
        ' "*.xml" is a sentinel. If the dialog is cancelled, FileName keeps this value and the
        ' reading block is skipped.
        Me.OpenFileDialog1.FileName = "*.xml"
        Me.OpenFileDialog1.ShowDialog()
        Me.Refresh()

        ' The list is reset before the cancel check, so cancelling still discards earlier rows and
        ' leaves saving disabled.
        tbl_FakturyVAT7 = New ArrayList

        Dim Koniec As Boolean = False
        If Me.OpenFileDialog1.FileName <> "*.xml" Then
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            Try
                Dim ReadNewText As String
                Dim newText As String
                Dim Plik_tekst As New StreamReader(Me.OpenFileDialog1.FileName)
                Try

                    ReadNewText = Plik_tekst.ReadToEnd
                    ' The prefix is decided once for the whole file. If any "<tns:" appears, every
                    ' tag search afterwards expects that prefix.
                    Dim JPK_Z_TNS As Boolean = InStr(ReadNewText, "<tns:") > 0

                    Dim loop_int As Integer = 0
                    Dim newText_poz As Integer
                    While 1 = 1
                        Dim _FakturaVAT As ArrayList = New ArrayList
                        ' Nine empty slots are created so that indexes 5 and 8 can be assigned
                        ' directly.
                        For i As Integer = 0 To 8
                            _FakturaVAT.Add(Nothing)
                        Next
                        Dim tbl_RodzajeDokumentow As New ArrayList
                        loop_int += 1
                        JK_Progres.Label.Text = "Wczytywanie faktur: " & loop_int

                        ' Only sales rows with the attribute typ="G", in double quotes, are
                        ' matched. Each pass cuts the text just past the next opening tag, and
                        ' the read ends when none is left.
                        Dim Wiersz_G As String = If(JPK_Z_TNS, "<tns:", "<") & "SprzedazWiersz typ=" & Chr(34) & "G" & Chr(34) & ">"
                        Dim Wiersz_G_poz As Integer = InStr(ReadNewText, Wiersz_G)
                        If Wiersz_G_poz = 0 Then Exit While
                        ' Mid is 1-based. For example, the unprefixed opening tag is 24 characters
                        ' long, so a tag found at position 10 leaves text starting at position 34,
                        ' just past its ">".
                        ReadNewText = Mid(ReadNewText, Wiersz_G_poz + Len(Wiersz_G)).Trim
                        If ReadNewText = "" Then
                            Exit While
                        End If

                        Try
                            System.Windows.Forms.Application.DoEvents()

                            ' This gives the length of the row body. If no closing tag exists,
                            ' InStr returns 0 and the value becomes -1. An empty body gives 0.
                            ' Either case ends the whole read.
                            newText_poz = InStr(ReadNewText, If(JPK_Z_TNS, "</tns:", "</") & "SprzedazWiersz>") - 1
                            If newText_poz <= 0 Then
                                Exit While
                            End If
                            newText = Mid(ReadNewText, 1, newText_poz).Trim
                            ReadNewText = Mid(ReadNewText, newText_poz + Len(If(JPK_Z_TNS, "</tns:", "</") & "SprzedazWiersz>")).Trim

                            ' Each pass cuts the text past the next opening "<" (or "<tns:"),
                            ' takes the tag name up to ">", and takes the value up to the next
                            ' closing tag. Without a prefix, closing tags also match "<", but they
                            ' yield names like "/GTU_06" that fit no case.
                            While 1 = 1
                                Dim poz1 As Integer = InStr(newText, If(JPK_Z_TNS, "<tns:", "<"))
                                If poz1 > 0 Then
                                    newText = Mid(newText, poz1 + Len(If(JPK_Z_TNS, "<tns:", "<")))
                                    Dim poz2 As Integer = InStr(newText, ">")
                                    Dim newTag As String = Mid(newText, 1, poz2 - 1).Trim
                                    Dim newValue As String = Mid(newText, poz2 + 1).Trim

                                    Dim pozEnd As Integer = InStr(newValue, If(JPK_Z_TNS, "</tns:", "</"))
                                    ' A value whose closing tag follows immediately (pozEnd = 1)
                                    ' is empty and is skipped.
                                    If pozEnd > 1 Then
                                        newValue = Mid(newValue, 1, InStr(newValue, If(JPK_Z_TNS, "</tns:", "</")) - 1).Trim
                                        ' A CDATA wrapper is removed so that only the inner text
                                        ' is stored.
                                        If InStr(newValue, "<![CDATA[") > 0 Then
                                            newValue = newValue.Replace("<![CDATA[", "").Replace("]]>", "")
                                            newValue = newValue.Trim
                                        End If

                                        ' For example, "<tns:GTU_06>1</tns:GTU_06>" adds {0,
                                        ' "GTU_06"}, and a TypDokumentu of "RO" adds {3, "RO"}.
                                        ' Any non-empty value, even "0", sets a flag. Tags not
                                        ' listed here are ignored.
                                        Select Case newTag
                                            Case "DowodSprzedazy" : _FakturaVAT(5) = newValue
                                            Case "TypDokumentu" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({3, newValue.Trim})
                                            Case "GTU_01" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_01"})
                                            Case "GTU_02" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_02"})
                                            Case "GTU_03" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_03"})
                                            Case "GTU_04" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_04"})
                                            Case "GTU_05" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_05"})
                                            Case "GTU_06" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_06"})
                                            Case "GTU_07" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_07"})
                                            Case "GTU_08" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_08"})
                                            Case "GTU_09" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_09"})
                                            Case "GTU_10" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_10"})
                                            Case "GTU_11" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_11"})
                                            Case "GTU_12" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_12"})
                                            Case "GTU_13" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({0, "GTU_13"})

                                            Case "SW" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "SW"})
                                            Case "EE" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "EE"})
                                            Case "TP" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "TP"})
                                            Case "TT_WNT" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "TT_WNT"})
                                            Case "TT_D" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "TT_D"})
                                            Case "MR_T" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "MR_T"})
                                            Case "MR_UZ" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "MR_UZ"})
                                            Case "I_42" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "I_42"})
                                            Case "I_63" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "I_63"})
                                            Case "B_SPV" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "B_SPV"})
                                            Case "B_SPV_DOSTAWA" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "B_SPV_DOSTAWA"})
                                            Case "B_MPV_PROWIZJA" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "B_MPV_PROWIZJA"})
                                            Case "MPP" : If newValue.Trim <> "" Then tbl_RodzajeDokumentow.Add({1, "MPP"})
                                        End Select
                                    End If

                                Else
                                    Exit While
                                End If
                            End While
                        Catch ex As Exception
                            ' A decoding error sets Koniec, which ends the outer loop. Rows added
                            ' before the error stay in tbl_FakturyVAT7, but saving stays disabled.
                            JK_Progres_Ukryj(JK_Progres)
                            JK_Komunikat(_Tlo.Tlo_Powiadomia_Bezpieczenstwa, _Ikona.Ikona_Error, "Błąd dekodowania danych w pliku!", "|" & ex.Message, "", _Button_Ikona.Button_Ikona_OK, "", _Button_Ikona.Button_Ikona_Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Button_Ikona_Brak, Nothing)
                            Me.Button1.Text = "Otwórz plik JPK V7 XML"
                            Koniec = True
                        End Try
                        If Koniec Then
                            Exit While
                        End If
                        ' The code list is attached only after the row's inner loop has finished
                        ' without an error.
                        _FakturaVAT(8) = tbl_RodzajeDokumentow
                        Me.tbl_FakturyVAT7.Add(_FakturaVAT)
                        Me.liczba_faktur += 1
                    End While
                    ' This early exit closes the reader itself, because Exit Sub skips the later
                    ' Close.
                    If Koniec Then
                        JK_Progres_Ukryj(JK_Progres)
                        Plik_tekst.Close()
                        Exit Sub
                    End If
                    ' Reaching this point means every row was decoded. The caption shows the
                    ' count, and saving is enabled.
                    Me.Button1.Text = "Otwórz plik JPK V7 XML, liczba faktur: " & liczba_faktur
                    Me.Button_Zapisz.Refresh()
                    Me.Button_Zapisz.Enabled = True
                    System.Windows.Forms.Application.DoEvents()


                Catch ex As Exception
                    ' Catches errors from ReadToEnd or from loop code outside the inner Try. The
                    ' reader is still closed afterwards.
                    JK_Progres_Ukryj(JK_Progres)
                    JK_Komunikat(_Tlo.Tlo_Powiadomia_Bezpieczenstwa, _Ikona.Ikona_Error, "Błąd dekodowania danych w pliku!", ex.Message, "", _Button_Ikona.Button_Ikona_OK, "", _Button_Ikona.Button_Ikona_Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Button_Ikona_Brak, Nothing)
                    Me.Button1.Text = "Otwórz plik JPK V7 XML"
                End Try

                Plik_tekst.Close()

            Catch ex As Exception
                ' Catches a failure to open the file, such as a missing or locked file. The row
                ' list stays empty and saving stays disabled.
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.Tlo_Powiadomia_Bezpieczenstwa, _Ikona.Ikona_Error, "Błąd odczytu pliku!", ex.Message, "", _Button_Ikona.Button_Ikona_OK, "", _Button_Ikona.Button_Ikona_Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Button_Ikona_Brak, Nothing)
                Me.Button1.Text = "Otwórz plik JPK V7 XML"
            End Try
            ' The progress window is hidden on every path that reaches here, even if an error
            ' handler has already hidden it.
            JK_Progres_Ukryj(JK_Progres)
        End If

    End Sub
    Private Sub Button_Plik_XLS_Platnosci_Click(sender As Object, e As EventArgs) Handles Button_Plik_XLS_Platnosci.Click
        Wczytaj_XLS()
    End Sub

End Class
