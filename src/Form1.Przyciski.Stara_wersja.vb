' Handles the form's buttons for loading and saving invoice data, switching the company database,
' and reading a JPK V7 XML file. The registry value "Czy używać nowego formatu importu" picks
' between the older and newer readers and writers, and both the load and the save button check it
' the same way. The JPK V7 reader scans the file as plain text, fills the shared tbl_FakturyVAT7
' list and liczba_faktur, and enables Button_Zapisz only after a full pass with no errors. Saving
' disables that button again, so each save needs a fresh read first.
Imports System.Xml
Imports System.Data.SqlClient
Imports JK_Bibliotekax_4

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Private Sub Button_Wczytaj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Wczytaj.Click

        Form_Status_Kasuj_Poprzedne_Statusy()
        ' Only "NIE", after trimming and in any letter case, picks the older reader. Every other
        ' value, an empty one included, goes to the newer reader.
        If JK_Rejestry.Rejestr_Odczytaj("Czy używać nowego formatu importu").ToString.Trim.ToUpper = "NIE" Then
            Call Wczytaj_PLIK()
        Else
            Call Wczytaj_PLIK_NEW()
        End If

    End Sub

    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click

        Call Zapisz_PLIK()

    End Sub

    Private Sub Zapisz_PLIK()
        ' The save steps run only when this login with "KB;KP" and the selected company succeeds.
        If JK_CDN_Logowanie_OPT("KB;KP", TSCB_Wielofirmowosc, New CDNBase.ApplicationClass, JK_OPT_Login) = True Then

            Form_Status_Opis_Ukryj_Liste()

            ' This reads the same registry key as the load button, so the data is written in the
            ' same format it was read in.
            If JK_Rejestry.Rejestr_Odczytaj("Czy używać nowego formatu importu").ToString.Trim.ToUpper = "NIE" Then
                Call Dodaj_Vat()
            Else
                Call Dodaj_Vat_New()
            End If

            ' Disabling the button after a save means another save needs a new read, which
            ' re-enables it.
            Button_Zapisz.Enabled = False
        Else
            ' When login fails, the button stays enabled, so the user can try again without
            ' reloading.
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' There is no Handles clause here, so this runs only where an event is wired to it with
    ''' AddHandler. Nothing happens for licence version 1 or lower.
    ''' </summary>
    Private Sub TSCB_Wielofirmowosc_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Module_JK_Licencja._Licencja_WersjaNr > 1 Then
            ' The selected item's value becomes the database name. For example, server S, item DB
            ' and integrated security give "Data Source=S;Initial Catalog=DB;Integrated
            ' Security=True". Otherwise the user id and password are added instead.
            Dim connectionString As String = "Data Source=" + _Serwer + ";" + "Initial Catalog=" + TSCB_Wielofirmowosc.SelectedItem.value + ";" + IIf(_Serwer_Integrated_Security = True, "Integrated Security=True", "user id=" & _Serwer_User & ";" & "password=" & _Serwer_Haslo).ToString

            ' Errors from closing are ignored, such as when Connection_Baza is still Nothing on
            ' the first switch.
            Try
                Connection_Baza.Close()
            Catch ex As Exception

            End Try

            ' Both the shared connection and the shared command are replaced, so later commands
            ' run against the newly chosen database with a 15 second timeout.
            Connection_Baza = New System.Data.SqlClient.SqlConnection(connectionString)
            Connection_Baza.Open()
            Tabela_WykonajPolecenie_Baza_Command = New System.Data.SqlClient.SqlCommand
            Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
            Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Tabela_WykonajPolecenie_Baza_Command.CommandType = Data.CommandType.Text

            Call Tabeal_STAT()
            Tabeal_Komunikaty("")
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Call Wczytaj_PLIK_VAT7()
    End Sub

    ''' <summary>
    ''' Reads one "G" sales row per outer pass into a nine-slot ArrayList and adds it to
    ''' tbl_FakturyVAT7. Any decoding error stops the read and leaves saving disabled.
    ''' </summary>
    Private Sub Wczytaj_PLIK_VAT7()

        liczba_faktur = 0

        Button1.Text = "Otwórz plik JPK V7 XML"

        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Plik XML|*.xml"
        ' "*.xml" works as a marker: if the dialog is cancelled, the name stays unchanged and the
        ' check below skips reading.
        OpenFileDialog1.FileName = "*.xml"
        OpenFileDialog1.ShowDialog()

        Me.Refresh()

        ' The list is replaced before the cancel check, so a cancelled open still drops the
        ' earlier rows.
        tbl_FakturyVAT7 = New ArrayList

        Dim blad As Boolean = False

        If OpenFileDialog1.FileName <> "*.xml" Then
            Call module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            Try

                Dim myEncoding As System.Text.Encoding
                myEncoding = System.Text.Encoding.GetEncoding("Windows-1250")

                Dim sr As New System.IO.StreamReader(OpenFileDialog1.FileName)
                Dim plik As String
                Dim kontrahent As String
                Dim nr_znaku As Integer

                Try
                    Dim pozycja As Integer

                    plik = sr.ReadToEnd

                    Dim typ_kodowania As String = JK_Rejestry.Rejestr_Odczytaj("Typ kodowania adresu").ToString.Trim

                    ' The prefix is decided once for the whole file. If "<tns:" appears anywhere,
                    ' every tag is then searched with that prefix.
                    Dim wczytane_prefiks As Boolean = InStr(plik, "<tns:") > 0

                    pozycja = 0

                    Do

                        Dim vat As New ArrayList
                        Dim nr As Integer = 0
                        ' This adds nine Nothing slots, for indices 0 to 8. Only slot 5 (the
                        ' document number) and slot 8 (the marker list) are filled below.
                        Do
                            vat.Add(Nothing)
                            nr = nr + 1
                        Loop Until nr > 8

                        Dim EWIDENCJE_11 As New ArrayList
                        Dim EWIDENCJE_12 As New ArrayList

                        ' This counts passes, not invoices, so the final pass that finds no row
                        ' also adds one.
                        pozycja = pozycja + 1

                        JK_Progres.Label.Text = "Wczytywanie faktur: " & pozycja

                        ' Only rows whose opening tag reads exactly SprzedazWiersz typ="G" are
                        ' matched. The text before the tag and the tag itself are cut off, so the
                        ' remaining file shrinks with each pass; the read ends when none is left.
                        Dim wiersz_G As String = IIf(wczytane_prefiks = True, "<tns:", "<") & "SprzedazWiersz typ=""G"">"
                        Dim wiersz_G_poz As Integer = InStr(plik, wiersz_G)
                        If wiersz_G_poz = 0 Then Exit Do
                        plik = Mid(plik, wiersz_G_poz + Len(wiersz_G)).Trim

                        If plik = "" Then Exit Do

                        Try

                            My.Application.DoEvents()

                            ' Gives the length of the row body. For a body "<A>1</A>" followed by
                            ' the closing row tag, that tag starts at 9, so nr_znaku is 8. A value
                            ' of 0 or less, meaning an empty body or no closing tag, ends the
                            ' read.
                            nr_znaku = InStr(plik, IIf(wczytane_prefiks = True, "</tns:", "</") & "SprzedazWiersz>") - 1

                            If nr_znaku <= 0 Then Exit Do

                            kontrahent = Mid(plik, 1, nr_znaku).Trim

                            ' Cuts the row body and its closing tag off the remaining file, so the
                            ' next pass starts after this row.
                            plik = Mid(plik, nr_znaku + Len(IIf(wczytane_prefiks = True, "</tns:", "</") & "SprzedazWiersz>")).Trim

                            Do

                                ' Walks the row one tag at a time. Without the prefix, "<" also
                                ' matches closing tags, which yield names such as
                                ' "/DowodSprzedazy" that fall through to Case Else.
                                nr_znaku = InStr(kontrahent, IIf(wczytane_prefiks = True, "<tns:", "<"))

                                If nr_znaku > 0 Then
                                    kontrahent = Mid(kontrahent, nr_znaku + Len(IIf(wczytane_prefiks = True, "<tns:", "<")))

                                    ' A tag with no ">" gives -1, and Mid then throws with a
                                    ' negative length, which sends the row to the error branch.
                                    Dim nr_pozycji As Integer = InStr(kontrahent, ">")
                                    Dim tytul As String = Mid(kontrahent, 1, nr_pozycji - 1).Trim
                                    Dim zawartosc As String = Mid(kontrahent, nr_pozycji + 1).Trim

                                    Dim nr_end As Integer = InStr(zawartosc, IIf(wczytane_prefiks = True, "</tns:", "</"))

                                    ' nr_end must be above 1, so empty elements are skipped. An
                                    ' element holding only a nested tag also yields nothing.
                                    If nr_end > 1 Then
                                        zawartosc = Mid(zawartosc, 1, InStr(zawartosc, IIf(wczytane_prefiks = True, "</tns:", "</")) - 1).Trim

                                        ' CDATA markers are stripped, and only the enclosed text
                                        ' is kept.
                                        If InStr(zawartosc, "<![CDATA[") > 0 Then
                                            zawartosc = zawartosc.Replace("<![CDATA[", "").Replace("]]>", "")
                                            zawartosc = zawartosc.Trim
                                        End If

                                        ' Each entry is {group, text}. Group 3 holds the document
                                        ' type's value, group 0 a GTU code name, and group 1 a
                                        ' procedure marker name. For GTU codes and procedure
                                        ' markers, the value only has to be non-empty: "1" adds
                                        ' the name, not the value.
                                        Select Case tytul
                                            Case "DowodSprzedazy"
                                                vat(5) = zawartosc
                                            Case "TypDokumentu"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {3, zawartosc.Trim})
                                            Case "GTU_01"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_01"})
                                            Case "GTU_02"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_02"})
                                            Case "GTU_03"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_03"})
                                            Case "GTU_04"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_04"})
                                            Case "GTU_05"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_05"})
                                            Case "GTU_06"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_06"})
                                            Case "GTU_07"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_07"})
                                            Case "GTU_08"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_08"})
                                            Case "GTU_09"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_09"})
                                            Case "GTU_10"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_10"})
                                            Case "GTU_11"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_11"})
                                            Case "GTU_12"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_12"})
                                            Case "GTU_13"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {0, "GTU_13"})
                                            Case "SW"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "SW"})
                                            Case "EE"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "EE"})
                                            Case "TP"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "TP"})
                                            Case "TT_WNT"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "TT_WNT"})
                                            Case "TT_D"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "TT_D"})
                                            Case "MR_T"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "MR_T"})
                                            Case "MR_UZ"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "MR_UZ"})
                                            Case "I_42"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "I_42"})
                                            Case "I_63"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "I_63"})
                                            Case "B_SPV"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "B_SPV"})
                                            Case "B_SPV_DOSTAWA"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "B_SPV_DOSTAWA"})
                                            Case "B_MPV_PROWIZJA"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "B_MPV_PROWIZJA"})
                                            Case "MPP"
                                                If zawartosc.Trim <> "" Then EWIDENCJE_11.Add(New Object() {1, "MPP"})
                                            Case Else

                                        End Select
                                    End If
                                Else
                                    Exit Do
                                End If
                            Loop

                        Catch ex As Exception
                            ' A row that fails to decode hides the progress window, shows the
                            ' message and sets blad, which stops the outer loop.
                            Call module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                            Call JK_Komunikat(_Tlo.czarny, _Ikona.Blad, "Błąd dekodowania danych w pliku!", "|" & ex.Message)

                            Button1.Text = "Otwórz plik JPK V7 XML"
                            blad = True
                        End Try

                        If blad = True Then Exit Do

                        ' Slot 8 holds this row's marker list, and the row is counted only once it
                        ' is complete.
                        vat(8) = EWIDENCJE_11

                        tbl_FakturyVAT7.Add(vat)
                        liczba_faktur = liczba_faktur + 1

                    Loop

                    ' After a row error, the reader is closed and the method returns, skipping the
                    ' count display and leaving saving disabled. Rows read before the error stay
                    ' in tbl_FakturyVAT7.
                    If blad = True Then
                        Call module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                        sr.Close()
                        Exit Sub
                    End If

                    Button1.Text = "Otwórz plik JPK V7 XML, liczba faktur: " & liczba_faktur

                    Button_Zapisz.Refresh()

                    ' Saving becomes possible only here, after every row has been read without an
                    ' error.
                    Button_Zapisz.Enabled = True

                    My.Application.DoEvents()
                Catch ex As Exception
                    ' Catches errors outside the row parsing, such as a failure while reading the
                    ' stream.
                    Call module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                    Call JK_Komunikat(_Tlo.czarny, _Ikona.Blad, "Błąd dekodowania danych w pliku!", ex.Message)

                    Button1.Text = "Otwórz plik JPK V7 XML"
                End Try
                sr.Close()

            Catch ex As Exception
                Call module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                Call JK_Komunikat(_Tlo.czarny, _Ikona.Blad, "Błąd odczytu pliku!", ex.Message)

                Button1.Text = "Otwórz plik JPK V7 XML"
            End Try
            ' The progress window is hidden on every path that reaches this line, including after
            ' errors that already hid it.
            Call module_jk_progres.JK_Progres_Ukryj(JK_Progres)
        End If

    End Sub

    Private Sub Button_Plik_XLS_Platnosci_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Plik_XLS_Platnosci.Click
        ' This button uses a separate payments reader, whose result is not tied to Button_Zapisz
        ' here.
        Call Wczytaj_XLS()
    End Sub

End Class
