' Loads a JPK FA XML invoice file picked by the user into _DokumentyVAT. The text is read with an
' encoding taken from the registry and may have its namespace prefixes stripped. It is then parsed
' as an XmlDocument, and one Dokument_VAT_Class is built per Faktura element, with buyer, address,
' dates, correction flag and VAT positions taken from the FakturaWiersz rows that share its P_2B
' number. A second pass over the raw text attaches each row's remaining markup to its invoice as
' an additional amount. The class fields przedrostek and przyrostek, set by the prefix step, drive
' that raw-text pass, and the save button is enabled only when both passes finish.
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_NIP
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.module_jk_progres
Imports JK_Bibliotekax_4.SQLite
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

#Region "Wczytanie faktur FA"
    Private Sub Wczytaj_PLIK_NEW()

        Button_Wczytaj.Text = "Otwórz plik JPK FA XML"

        ' The table is replaced on each load, so nothing from a previous file survives.
        _DataTable_FA = New DataTable

        ' Saving stays off until the whole load succeeds; it is re-enabled only at the end of the
        ' inner Try.
        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Plik XML|*.xml"
        ' The file name is preset to "*.xml" as a marker: a cancelled dialog leaves it unchanged,
        ' and the check below then skips the whole load.
        OpenFileDialog1.FileName = "*.xml"
        OpenFileDialog1.ShowDialog()

        Refresh()

        Dim Nr_waluty As String = "PLN"

        tbl_Faktury_FA = New ArrayList
        _DokumentyVAT = New Dokumenty_VAT_Class

        Dim Wystepuje_przedrostek As Boolean = False

        ' True only when the registry value, trimmed and upper-cased, equals "TAK".
        Dim Marza = JK_Rejestry.Rejestr_Odczytaj("Pole P_15 zawiera kwotę sprzedaży VAT Marża", False).ToString.Trim.ToUpper = "TAK"

        If OpenFileDialog1.FileName <> "*.xml" Then

            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Dim HH As String = ""

            Try
                ' The encoding name comes from the registry; an unknown name makes GetEncoding
                ' throw, which lands in the outer Catch with the "Błąd odczytu pliku XML" message.
                Dim kodowanie As Text.Encoding = Text.Encoding.GetEncoding(JK_Rejestry.Rejestr_Odczytaj("Kodowanie znaków <Windows-1250/UTF-8>", False))

                ' With detectEncodingFromByteOrderMarks set to True, a byte order mark in the file
                ' overrides the configured encoding.
                Dim SR As StreamReader = New StreamReader(OpenFileDialog1.FileName, kodowanie, True)
                HH = SR.ReadToEnd
                SR.Close()

                Try

                    ' A registry value of "1" selects CRLF; any other value selects LF.
                    Dim Separator_znakow_konca_wiersza As String = IIf(JK_Rejestry.Rejestr_Odczytaj("Separator <1 - CRLF / 2 - LF>", False).ToString.Trim = "1", vbCrLf, vbLf)

                    ' Each known prefix is removed in lower- and upper-case form, so later lookups
                    ' can use bare names such as "Faktura" and "P_2A".
                    If kasuj_przedrostki Then

                        HH = HH.Replace("<tns:", "<").Replace("</tns:", "</")
                        HH = HH.Replace("<TNS:", "<").Replace("</TNS:", "</")

                        HH = HH.Replace("<etd:", "<").Replace("</etd:", "</")
                        HH = HH.Replace("<ETD:", "<").Replace("</ETD:", "</")

                        HH = HH.Replace("<nsvat:", "<").Replace("</nsvat:", "</")
                        HH = HH.Replace("<NSVAT:", "<").Replace("</NSVAT:", "</")

                        HH = HH.Replace("<q1:", "<").Replace("</q1:", "</")
                        HH = HH.Replace("<Q1:", "<").Replace("</Q1:", "</")

                        HH = HH.Replace("<ns:", "<").Replace("</ns:", "</")
                        HH = HH.Replace("<NS:", "<").Replace("</NS:", "</")

                        ' The configurable prefix fields are replaced as well, then reset to the
                        ' bare "<" and "</" so the raw-text scan further down searches unprefixed
                        ' tags. When stripping is off, that scan uses whatever the fields already
                        ' hold.
                        If przedrostek <> "<" Then HH = HH.Replace(przedrostek, "<")
                        If przyrostek <> "<" Then HH = HH.Replace(przyrostek, "</")

                        przedrostek = "<"
                        przyrostek = "</"
                    End If

                    ' Only this exact spelling, with double quotes, loses its attribute; any other
                    ' Faktura attributes stay as they are.
                    HH = HH.Replace("<Faktura typ=" & Chr(34) & "G" & Chr(34) & ">", "<Faktura>")

                    ' Cursor into the row list: each invoice's row scan starts at the last row
                    ' matched for the previous invoice. Rows must therefore come grouped by
                    ' invoice in the same order as the invoices. Example: invoices A, B with rows
                    ' A1, A2, B1: A matches rows 0 and 1 (cursor 1) and stops at B1; B starts at
                    ' 1, skips A2 and matches B1.
                    Dim licznik111 As Integer = 0

                    Dim Xml_Dokument As New System.Xml.XmlDocument

                    Xml_Dokument.LoadXml(HH)

                    Dim xxxx As Integer = 0

                    Try

                        ' XPath without a namespace manager finds only unqualified direct children
                        ' of JPK, so GetElementsByTagName is the fallback and searches the whole
                        ' document by name.
                        Dim Node_Faktura As Xml.XmlNodeList = Xml_Dokument.SelectNodes("JPK/Faktura")
                        If Node_Faktura.Count = 0 Then Node_Faktura = Xml_Dokument.GetElementsByTagName("Faktura")
                        Dim Node_Faktura_Wiersz As Xml.XmlNodeList = Xml_Dokument.SelectNodes("JPK/FakturaWiersz")

                        ' Two row-container names are tried before the document-wide tag search.
                        If Node_Faktura_Wiersz.Count = 0 Then Node_Faktura_Wiersz = Xml_Dokument.SelectNodes("JPK/FakturyWiersze")

                        If Node_Faktura_Wiersz.Count = 0 Then Node_Faktura_Wiersz = Xml_Dokument.GetElementsByTagName("FakturaWiersz")

                        Dim Numer_poprzedniej_faktury As String = ""

                        Dim Numer_dokumentu_VAT As String = ""

                        ' Total invoice count, used only for the progress label.
                        Dim iiii As Integer = Node_Faktura.Count

                        Dim DokumentVat As Dokument_VAT_Class = New Dokument_VAT_Class

                        Dim pozycja_VAT As Dokument_VAT_Class.Pozycja = New Dokument_VAT_Class.Pozycja

                        For Each Faktura As XmlElement In Node_Faktura

                            xxxx = xxxx + 1
                            JK_Progres.Label.Text = "Wczytywanie faktur: " & xxxx & " z " & iiii

                            DokumentVat = New Dokument_VAT_Class

                            ' Wezly is Object so it can hold node lists here and a plain string in
                            ' the address block; its members are resolved at run time.
                            Dim Wezly As Object = Faktura.GetElementsByTagName("KodWaluty")
                            If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 Then
                                DokumentVat.Waluta = Wezly(0).InnerText
                            Else
                                ' With no KodWaluty element, the currency defaults to "PLN".
                                DokumentVat.Waluta = "PLN"
                            End If

                            ' P_2A, P_3A and P_1 are required: on an empty list, item 0 is
                            ' Nothing, and the resulting exception ends the whole load through the
                            ' rethrow below.
                            DokumentVat.NrDokumentu = Faktura.GetElementsByTagName("P_2A")(0).InnerText

                            DokumentVat.Podmiot.Nazwa_rozbij_na_123(Faktura.GetElementsByTagName("P_3A")(0).InnerText)

                            ' The KSeF fields are optional, and any error reading them is
                            ' swallowed so the invoice still loads.
                            Try
                                Wezly = Faktura.GetElementsByTagName("KodDokumentuKSEF")
                                If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 Then DokumentVat.Numer_KSeF = Wezly(0).InnerText
                            Catch ex As Exception
                                oo()
                            End Try

                            Try
                                Wezly = Faktura.GetElementsByTagName("DataWyslaniaKSEF")
                                ' The date is kept only when it is non-empty and not "0001-01-01".
                                If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 AndAlso Wezly(0).InnerText <> "0001-01-01" AndAlso Wezly(0).InnerText <> "" Then
                                    DokumentVat.Data_Repozytorium = Wezly(0).InnerText
                                End If
                            Catch ex As Exception
                                oo()
                            End Try

                            Wezly = Faktura.GetElementsByTagName("P_5B")
                            If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 Then
                                DokumentVat.Podmiot.NIP_rozbij_na_NIP_i_kraj(Wezly(0).InnerText)
                                oo()
                            End If

                            Wezly = Faktura.GetElementsByTagName("P_5A")
                            ' P_5A sets the NIP country only if P_5B did not already supply one;
                            ' "PL" is stored as an empty country, so Polish NIPs carry no prefix.
                            ' For example, "DE" with an empty Nip_Kraj gives "DE".
                            If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 AndAlso (IsNothing(DokumentVat.Podmiot.Nip_Kraj) OrElse DokumentVat.Podmiot.Nip_Kraj.Trim = "") Then
                                If Wezly(0).InnerText.ToString.Trim <> "PL" Then
                                    DokumentVat.Podmiot.Nip_Kraj = Wezly(0).InnerText
                                Else
                                    DokumentVat.Podmiot.Nip_Kraj = ""
                                End If
                                oo()
                            End If


                            ' Wezly still holds the P_5A list here, so Kraj_ISO gets the raw P_5A
                            ' text, "PL" included, whether or not the check above applied.
                            If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 Then
                                DokumentVat.Podmiot.Adres.Kraj_ISO = Wezly(0).InnerText
                            Else

                            End If

                            Try
                                ' A missing P_3B throws here and is caught below, leaving the
                                ' address unset.
                                Wezly = Faktura.GetElementsByTagName("P_3B")(0).InnerText

                                Dim Adres() As String = Wezly.Split(",")

                                ' Three comma parts are read as street, "postcode city" and
                                ' country. When the text before "(" gives a non-empty result from
                                ' JK_Oddaj_Kraj_UE_ISO, the bracketed tail is dropped, so "X (Y)"
                                ' becomes "X".
                                If Adres.Length = 3 Then
                                    DokumentVat.Podmiot.Adres.Kraj = Adres(2)
                                    If JK_Oddaj_Kraj_UE_ISO(DokumentVat.Podmiot.Adres.Kraj.Split("(")(0).Trim).Trim <> "" Then DokumentVat.Podmiot.Adres.Kraj = DokumentVat.Podmiot.Adres.Kraj.Split("(")(0).Trim
                                    oo()
                                ElseIf Not IsNothing(DokumentVat.Podmiot.Nip_Kraj) AndAlso DokumentVat.Podmiot.Nip_Kraj.Trim <> "" Then
                                    DokumentVat.Podmiot.Adres.Kraj = JK_Oddaj_Kraj_UE_Nazwa(DokumentVat.Podmiot.Nip_Kraj)
                                Else
                                    DokumentVat.Podmiot.Adres.Kraj = "Polska"
                                End If


                                If Adres.Length > 1 Then
                                    DokumentVat.Podmiot.Adres.Ulica = Adres(0)

                                    ' The middle part is split on single spaces, and only its
                                    ' first two tokens are used.
                                    Adres = Adres(1).Trim.Split(" ")

                                    If Adres.Length > 1 Then

                                        ' For Polish addresses, the postcode token is found by
                                        ' converting it to an integer with the hyphen removed.
                                        ' "00-950 Warszawa" gives postcode "00-950"; "Warszawa
                                        ' 00-950" fails on the first token and is swapped; if
                                        ' neither token converts, the whole P_3B text goes into
                                        ' Ulica.
                                        If DokumentVat.Podmiot.Adres.Kraj.Trim = "" Or DokumentVat.Podmiot.Adres.Kraj.Trim.ToUpper = "PL" Or DokumentVat.Podmiot.Adres.Kraj.Trim.ToUpper = "POLSKA" Then

                                            Try
                                                Dim liczba As Integer = Adres(0).Trim.Replace("-", "")
                                                DokumentVat.Podmiot.Adres.KodPocztowy = Adres(0)
                                                DokumentVat.Podmiot.Adres.Miasto = Adres(1)
                                            Catch ex As Exception
                                                Try
                                                    Dim liczba As Integer = Adres(1).Trim.Replace("-", "")
                                                    DokumentVat.Podmiot.Adres.KodPocztowy = Adres(1)
                                                    DokumentVat.Podmiot.Adres.Miasto = Adres(0)
                                                Catch ex1 As Exception
                                                    DokumentVat.Podmiot.Adres.Ulica = Wezly
                                                End Try

                                            End Try

                                        Else
                                            ' Foreign addresses take the first token as the
                                            ' postcode without any check.
                                            DokumentVat.Podmiot.Adres.KodPocztowy = Adres(0)
                                            DokumentVat.Podmiot.Adres.Miasto = Adres(1)
                                        End If
                                    Else
                                        ' A single token is taken as the city only.
                                        DokumentVat.Podmiot.Adres.Miasto = Adres(0)
                                    End If

                                Else
                                    ' Text with no comma is kept whole as the street.
                                    DokumentVat.Podmiot.Adres.Ulica = Wezly
                                End If

                            Catch ex As Exception
                                oo()
                            End Try

                            ' When P_5A gave no ISO code, one is looked up from the country name;
                            ' if the lookup is empty, the name itself is stored as the ISO value.
                            If (IsNothing(DokumentVat.Podmiot.Adres.Kraj_ISO) OrElse DokumentVat.Podmiot.Adres.Kraj_ISO.Trim = "") And DokumentVat.Podmiot.Adres.Kraj.Trim <> "" Then
                                Dim KRAJ_ISO As String = JK_Oddaj_Kraj_ISO(DokumentVat.Podmiot.Adres.Kraj.Trim).Trim
                                If KRAJ_ISO <> "" Then
                                    DokumentVat.Podmiot.Adres.Kraj_ISO = KRAJ_ISO
                                Else
                                    DokumentVat.Podmiot.Adres.Kraj_ISO = DokumentVat.Podmiot.Adres.Kraj.Trim
                                End If
                            End If

                            oo()

                            ' A non-empty NrFaKorygowanej, or a RodzajFaktury of exactly
                            ' "KOREKTA", marks the invoice as a correction, which flips the sign
                            ' of its positive net amounts below.
                            Wezly = Faktura.GetElementsByTagName("NrFaKorygowanej")
                            If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 AndAlso Wezly(0).InnerText.Trim <> "" Then
                                DokumentVat.Korekta = 1
                            End If

                            Wezly = Faktura.GetElementsByTagName("RodzajFaktury")
                            If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 AndAlso Wezly(0).InnerText.Trim = "KOREKTA" Then
                                DokumentVat.Korekta = 1
                            End If

                            DokumentVat.DataWystawienia = Faktura.GetElementsByTagName("P_1")(0).InnerText

                            ' The operation date falls back to the issue date when P_6 is absent.
                            Wezly = Faktura.GetElementsByTagName("P_6")
                            If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 Then
                                DokumentVat.DataOperacji = Wezly(0).InnerText
                            Else
                                DokumentVat.DataOperacji = DokumentVat.DataWystawienia
                            End If

                            Wezly = Faktura.GetElementsByTagName("ZSI_TerminPlatnosci")
                            If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 Then
                                DokumentVat.Termin = Wezly(0).InnerText
                            End If

                            Wezly = Faktura.GetElementsByTagName("ZSI_IdKlient")
                            If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 Then DokumentVat.Podmiot.Kod = Wezly(0).InnerText

                            ' Reset per invoice, so the stop test below fires only after this
                            ' invoice has matched at least one row.
                            Numer_poprzedniej_faktury = ""

                            ' An invoice with no rows scans to the end of the list without
                            ' stopping, and leaves the cursor where it was.
                            For I = licznik111 To Node_Faktura_Wiersz.Count - 1

                                Try


                                    Dim Faktura_Wiersz As XmlElement = Node_Faktura_Wiersz.Item(I)

                                    ' A row without P_2B throws, and the Catch below skips just
                                    ' that row.
                                    Numer_dokumentu_VAT = Faktura_Wiersz.GetElementsByTagName("P_2B")(0).InnerText

                                    ' Once this invoice has matched rows, the first row with
                                    ' another number ends its scan.
                                    If Numer_poprzedniej_faktury.Trim <> "" And Numer_poprzedniej_faktury.Trim <> Numer_dokumentu_VAT.Trim Then Exit For

                                    If Numer_dokumentu_VAT = DokumentVat.NrDokumentu Then

                                        Numer_poprzedniej_faktury = Numer_dokumentu_VAT
                                        licznik111 = I

                                        pozycja_VAT = New Dokument_VAT_Class.Pozycja

                                        ' The numeric 0 becomes the string "0", which is the rate
                                        ' used when neither P_12 nor P_12_XII is present.
                                        Dim Stawka As String = 0

                                        Wezly = Faktura_Wiersz.GetElementsByTagName("P_12")
                                        If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 Then
                                            Stawka = Wezly(0).InnerText
                                        End If

                                        ' P_12_XII, when present, overrides P_12.
                                        Wezly = Faktura_Wiersz.GetElementsByTagName("P_12_XII")
                                        If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 Then
                                            Stawka = Wezly(0).InnerText
                                        End If
                                        ' "np", "zw" and "oo" in any case give a zero rate; "oo"
                                        ' is flagged Zwolniona, just like "zw".
                                        Select Case Stawka.ToUpper
                                            Case "NP"
                                                pozycja_VAT.StawkaVAT = 0
                                                pozycja_VAT.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.NP
                                            Case "ZW"
                                                pozycja_VAT.StawkaVAT = 0
                                                pozycja_VAT.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Zwolniona
                                            Case "OO"
                                                pozycja_VAT.StawkaVAT = 0
                                                pozycja_VAT.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Zwolniona

                                            Case Else
                                                ' The dot is turned into a comma before conversion
                                                ' under the current culture, so "8.5" becomes "8,5".
                                                ' A non-numeric rate throws and the row is skipped.
                                                pozycja_VAT.StawkaVAT = Stawka.Replace(".", ",")
                                                pozycja_VAT.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Normalna
                                        End Select

                                        Wezly = Faktura_Wiersz.GetElementsByTagName("P_11")
                                        If Not IsNothing(Wezly) AndAlso Wezly.Count > 0 Then
                                            ' Same comma conversion for the net amount: "1234.50"
                                            ' becomes "1234,50".
                                            pozycja_VAT.Netto_Wal = Wezly(0).InnerText.Replace(".", ",")
                                        End If

                                        ' On corrections, a positive net such as 100 becomes -100,
                                        ' while an already negative value is kept.
                                        If DokumentVat.Korekta = 1 AndAlso pozycja_VAT.Netto_Wal > 0 Then pozycja_VAT.Netto_Wal = pozycja_VAT.Netto_Wal * -1

                                        DokumentVat.Pozycje_AddNew(pozycja_VAT)

                                    End If
                                Catch ex As Exception
                                    oo()
                                End Try

                            Next

                            _DokumentyVAT.AddNew(DokumentVat)

                            ' Lets the progress label repaint between invoices.
                            Application.DoEvents()

                        Next
                    Catch ex As Exception
                        ' An invoice that can't be read stops the load with a message, and saving
                        ' stays disabled.
                        Throw
                    End Try

                    oo()

                    ' The raw-text pass takes everything after the first opening FakturaWiersz tag
                    ' up to the closing FakturaWierszCtrl tag, built with the current przedrostek
                    ' and przyrostek values.
                    Dim D_F_W As String = Mid(HH, InStr(HH, przedrostek & "FakturaWiersz>") + Len(przedrostek & "FakturaWiersz>"))

                    D_F_W = Mid(D_F_W, 1, InStr(D_F_W, przyrostek & "FakturaWierszCtrl>") - 1).Trim

                    ' Dropping the opening tags and splitting on the closing ones leaves one chunk
                    ' per row.
                    D_F_W = D_F_W.Replace("<FakturaWiersz>", "")

                    Dim TAB() As String = JK_Split(D_F_W, "</FakturaWiersz>")

                    For Each Wiersz As String In TAB
                        Dim P As Integer = InStr(Wiersz, "<P_2B>")
                        If P > 0 Then
                            Dim Numer As String = Mid(Wiersz, InStr(Wiersz, "<P_2B>") + Len("<P_2B>"))

                            ' The row's invoice number is the text between the P_2B tags.
                            Numer = Mid(Numer, 1, InStr(Numer, "</P_2B>") - 1)

                            ' The If guards against Dokumenty_VAT being Nothing when no invoice
                            ' was added.
                            For XYZ = 0 To If(_DokumentyVAT.Dokumenty_VAT, New Dokument_VAT_Class() {}).Length - 1

                                Dim DP As Dokument_VAT_Class = _DokumentyVAT.Dokumenty_VAT(XYZ)

                                If DP.NrDokumentu = Numer Then

                                    ' Everything after the closing P_2B tag, trimmed and followed
                                    ' by "^", is stored as the entry's Dekretacja_Tekst. Only the
                                    ' first invoice with that number receives it, one entry per
                                    ' row.
                                    DP.KwotaDodatkowa_AddNew(New KwotyDodatkowe_Class.KwotaDodatkowa_Class With {.Dekretacja_Tekst = Mid(Wiersz, InStr(Wiersz, "</P_2B>") + Len("</P_2B>")).Trim & "^"})

                                    _DokumentyVAT.Dokumenty_VAT(XYZ) = DP
                                    Exit For
                                End If

                            Next

                        End If
                    Next

                    oo()

                    ' Dokumenty_VAT is Nothing when the file held no invoices, so the count is
                    ' shown as 0.
                    If IsNothing(_DokumentyVAT.Dokumenty_VAT) Then
                        Button_Wczytaj.Text = "Otwórz plik JPK FA XML, liczba faktur: 0 (0)"
                    Else
                        Button_Wczytaj.Text = "Otwórz plik JPK FA XML, liczba faktur: " & _DokumentyVAT.Dokumenty_VAT.Length & " (" & _DokumentyVAT.Dokumenty_VAT.Length & ")"
                    End If

                    Button_Zapisz.Refresh()
                    ' Reached only after both passes complete without an unhandled error.
                    Button_Zapisz.Enabled = True
                Catch ex As Exception
                    ' Parse and invoice errors end here: the progress window is hidden and saving
                    ' stays disabled.
                    JK_Progres_Ukryj(JK_Progres)
                    JK_Komunikat(_Tlo.Blad_System, _Ikona.Ikona_Blad_20, "", "Błąd rozpoznania wersji pliku||" & ex.Message)
                    Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
                End Try

            Catch ex1 As Exception
                ' File-read and encoding errors end here, with the same clean-up as the parse
                ' failure.
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo.Blad_System, _Ikona.Ikona_Blad_20, "", "Błąd odczytu pliku XML||" & ex1.Message)
                Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
            End Try

            ' Runs after either success or failure, once a file was chosen.
            JK_Redukuj_Pamiec()
            JK_Progres_Ukryj(JK_Progres)

        End If

    End Sub

#End Region

End Class
