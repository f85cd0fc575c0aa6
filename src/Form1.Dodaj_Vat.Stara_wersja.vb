' Builds VAT register entries in the accounting system, one for each invoice row in
' tbl_Faktury_FA, and opens a new COM session for each row. For every row it finds or creates the
' contractor and sets the register type, currency, dates and correction data. It turns up to eight
' amount fields or pairs into VAT elements and can add extra amounts parsed from tagged text in
' field 26. It then attaches JPK_V7 codes from tbl_FakturyVAT7 and payment overrides from
' tbl_FakturyPlatnosci, and saves only when the duplicate check returns nothing. Progress and
' errors go to both the status log and the status tree. The loop stops after ten rows in demo mode
' or when Czy_Bylo_ESC returns True.
Imports System.Data.SqlClient
Imports JK_Bibliotekax_4.JK_Runtime
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4


Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    ''' <summary>
    ''' Drives the whole import and takes no arguments: the registry and firm settings are read once
    ''' before the loop, and all other input comes row by row from tables this method reads but does
    ''' not fill.
    ''' </summary>
    Sub Dodaj_Vat()
        Dim Czy_Kwoty_Dodatkowe As Boolean

        Dim Stawka_VAT_dla_GV_21 As Integer
        ' Reads the registry setting that decides how the fifth amount pair (fields 15 and 16) is
        ' flagged; its label lists 1, 2 and 4. CType throws on a non-numeric value, and because
        ' this runs before the loop, the whole method stops there.
        Stawka_VAT_dla_GV_21 = CType(JK_Rejestry.Rejestr_Odczytaj("Stawka VAT dla pola JPK_FA P_13_5 <1-zwolniona, 2-opodatkowana, 4-nie podlega>", False).ToString.Trim.ToUpper, Integer)
        ' Only the text TAK, after trimming and upper-casing, turns on the extra-amounts section,
        ' so "tak " counts but "T" does not.
        Czy_Kwoty_Dodatkowe = JK_Rejestry.Rejestr_Odczytaj("Czy plik JPK_FA zawiera informacje o kwotach dodatkowych?", False).ToString.Trim.ToUpper = "TAK"

        Dim DT_So As DataTable
        If True Then
            ' Loads every accounting period with both dates as yyyy-MM-dd text, so the
            ' DataTable.Select filter in the extra-amounts section can compare them as strings,
            ' which sort in date order in that fixed format.
            DT_So = Tabela_Select("OOb_OObID, format(OOb_DataOtw,'yyyy-MM-dd') as OOb_DataOtw, format( OOb_DataKoncowa,'yyyy-MM-dd') as OOb_DataKoncowa", "CDN.OkresyObrach", "", "", False, 0)
        End If

        Dim DT As DataTable
        ' Reads firm setting number 2177. Only the text value 1 sets Czy_Gain, which makes a row
        ' with neither identifier nor external code get a new contractor through Dodaj_KNT instead
        ' of the undetermined contractor.
        DT = Tabela_Select("Fir_Wartosc", "CDN.Firma", "(Fir_Numer = 2177)", "", False, 0)
        Dim Czy_Gain As Boolean = False
        If DT.Rows.Count > 0 Then
            If DT.Rows(0)("Fir_Wartosc") = "1" Then
                Czy_Gain = True
            End If
        End If

        Dim ILOSC_dokumentow_json As Integer = 0

        ' With no rows nothing in this block runs, not even the logout; only the final status text
        ' below is set.
        If tbl_Faktury_FA.Count > 0 Then
            Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & liczba_faktur, False, "", False, False)
            JK_Bibliotekax_4.Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Informacja, "Liczba dokumentów do przeniesienia: " & liczba_faktur, JK_TreeView._TN_Poziom.Ten_Sam, -1, JK_Funkcje_Graficzne._TN_Image.Informacja, False, JK_Funkcje_Graficzne._Tlo.Brak, JK_TreeView._TN_Poziom.Ten_Sam)
            ' Only announces the limit here; the actual stop happens at the end of each iteration,
            ' after demo is refreshed from _Czy_Wersja_Demo.
            If demo Then
                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)
                JK_Bibliotekax_4.Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Blad, "Liczba dokumentów do przeniesienia: " & liczba_faktur, JK_TreeView._TN_Poziom.Ten_Sam, -1, JK_Funkcje_Graficzne._TN_Image.Blad, False, JK_Funkcje_Graficzne._Tlo.Czerwone, JK_TreeView._TN_Poziom.Ten_Sam)
            End If


            ' Each row is a string array read by fixed positions: 0 is the date put into DataZap,
            ' 1 the document number, 6 the identifier used to find the contractor, 7 to 19 and 29
            ' amounts, 20 and 21 correction data, 23 the currency symbol, 25 the operation date,
            ' 26 tagged text, 27 the payment term, 28 an external code, 31 and 32 the KSeF number
            ' and date.
            For Each Faktura_Dodawana As String() In tbl_Faktury_FA
                ' Counts every row that is started, including rows that later fail or are rejected
                ' as duplicates, so the demo limit counts attempts rather than saved entries.
                ILOSC_dokumentow_json = ILOSC_dokumentow_json + 1
                Form_Status_Dodaj_Opis("Generuję zapisy vat dla kontrahenta: " & Faktura_Dodawana(6).ToString.Trim & vbNewLine & Faktura_Dodawana(2).ToString.Trim & vbNewLine & "Dokument: " & Faktura_Dodawana(1).ToString.Trim, False, "", False, False)
                JK_Bibliotekax_4.Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Informacja, "" & "(" & ILOSC_dokumentow_json & " z " & liczba_faktur & ") " & "Generuję zapisy vat dla kontrahenta: " & Faktura_Dodawana(6).ToString.Trim & vbNewLine & Faktura_Dodawana(2).ToString.Trim & vbNewLine & "Dokument: " & Faktura_Dodawana(1).ToString.Trim, JK_TreeView._TN_Poziom.Ten_Sam, -1, JK_Funkcje_Graficzne._TN_Image.Dokument, False, JK_Funkcje_Graficzne._Tlo.Brak, JK_TreeView._TN_Poziom.Ten_Sam)

                ' The status bar shows the position as "(n z total)", for example "(3 z 12)",
                ' followed by the identifier and document number.
                TSL_Status.Text = "(" & ILOSC_dokumentow_json & " z " & liczba_faktur & ") " & "Generuję zapisy dla: " & Faktura_Dodawana(6).ToString.Trim & vbNewLine & "Dokument: " & Faktura_Dodawana(1).ToString.Trim
                ' Lets the form repaint the status text and handle queued input between rows of
                ' this long-running loop.
                My.Application.DoEvents()
                Try
                    ' A fresh session for each row means the Save at the end commits only this
                    ' row's entry. A row that fails or is a duplicate is never saved, and its
                    ' session is replaced on the next pass.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession()

                    Dim VAT As CDNRVAT.VAT
                    VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew

                    Dim Kontrahent As CDNHeal.Kontrahent
                    Kontrahent = New CDNHeal.KontrahentClass

                    Dim P9 As New JK_Struktury.Podmiot
                    ' Strips the word BRAK, spaces and dashes before splitting the identifier into
                    ' number and country, so "PL 123-456-78-90" reaches the split as
                    ' "PL1234567890".
                    P9.NIP_rozbij_na_NIP_i_kraj(Faktura_Dodawana(6).ToString.Replace("BRAK", "").Replace(" ", "").Replace("-", "").Trim)


                    Try
                        ' Lookup order: a non-empty identifier is matched by GLN, NIP or
                        ' contractor code; an empty one falls back to the external code in field
                        ' 28, then to a new or undetermined contractor. Single quotes are doubled
                        ' in every filter value so they stay inside the string literal.
                        If P9.Nip.Trim <> "" Then
                            If Mid(P9.Nip.Trim, 1, 1) <> "_" Then
                                ' Identifiers of one to four characters are matched against the
                                ' GLN code rather than the tax number.
                                If P9.Nip.Trim.Length > 0 And P9.Nip.Trim.Length < 5 Then
                                    '---Szukamy po kodzie
                                    Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_GLN='" & P9.Nip.Trim.Replace("'", "''") & "'")
                                Else
                                    '----Szukamy po NIP
                                    If InStr(Faktura_Dodawana(6).ToString.Replace("-", "").Trim, " ") > 0 Then
                                        ' When the raw field holds a space, only the text after
                                        ' the first space is matched with LIKE, so any country
                                        ' prefix is ignored: "DE 123456789" searches Knt_Nip like
                                        ' '%123456789%'. The test reads the original field because
                                        ' P9.Nip no longer contains spaces.
                                        Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip like '%" & Mid(Faktura_Dodawana(6).ToString.Replace("-", "").Trim, InStr(Faktura_Dodawana(6).ToString.Replace("-", "").Trim, " ") + 1).Trim.Replace("'", "''") & "%'")
                                    Else
                                        ' Without a space the normalised number must equal Knt_Nip
                                        ' exactly.
                                        Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip = '" & P9.Nip.Replace("'", "''") & "'")
                                    End If
                                End If
                            Else
                                ' An identifier starting with an underscore is used as a
                                ' contractor code: Mid from position 3 drops the first two
                                ' characters of P9.Nip, so "_XABC" looks up Knt_Kod "ABC".
                                Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Mid(P9.Nip.Trim, 3).Trim.Replace("'", "''") & "'")
                            End If
                        Else


                            '-------------------Szukanie po zewnętrznym kodzie z NR_IDENTYFIKACYJNY_PLATNIKA
                            If Not IsNothing(Faktura_Dodawana(28)) AndAlso Not (Faktura_Dodawana(28).ToString.ToUpper.Trim = "") Then
                                '-----------------Próba dodania Kontrahenta
                                Try
                                    ' The external code is looked up with
                                    ' Przedrostek_dla_kontrahentow_ZSI in front of it. If that
                                    ' lookup throws, the catch below creates the contractor from
                                    ' the row instead.
                                    Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Przedrostek_dla_kontrahentow_ZSI & Faktura_Dodawana(28).Replace("'", "''") & "'")
                                Catch ex As Exception
                                    Kontrahent = Dodaj_KNT(Faktura_Dodawana, Czy_Gain)
                                End Try
                            Else
                                '-------------Dodaj kontrahenta 
                                If Czy_Gain Then
                                    ' Without any identifier or external code, Czy_Gain decides
                                    ' between creating a contractor from the row and using the
                                    ' undetermined contractor.
                                    Kontrahent = Dodaj_KNT(Faktura_Dodawana, Czy_Gain)
                                Else
                                    '-------------Uzyskaj kontrahenta nieokreslonego
                                    Kontrahent = Uzyj_KNT_Nieokreslony(Kontrahent, Faktura_Dodawana)
                                End If

                            End If

                        End If

                    Catch ex As Exception
                        ' Any exception from the lookups above, including one from Dodaj_KNT or
                        ' Uzyj_KNT_Nieokreslony, leads to creating the contractor from the row. An
                        ' exception thrown here goes on to the row's outer catch.
                        Kontrahent = Dodaj_KNT(Faktura_Dodawana, Czy_Gain)
                    End Try
                    VAT.Podmiot = Kontrahent
                    ' Copies the contractor's EU VAT number only when it is longer than five
                    ' characters; a shorter value leaves VAT.NipE as the new entry had it.
                    If Kontrahent.NipE.Length > 5 Then
                        VAT.NipE = Kontrahent.NipE
                    End If

                    ' Applies to a contractor with no EU VAT number and a non-empty country other
                    ' than PL or POLSKA. The country name is mapped to an ISO code that sets the
                    ' OSS country and the NIP country.
                    If VAT.NipE.ToString.Trim = "" And Kontrahent.Adres.Kraj.ToString.Trim <> "" And Kontrahent.Adres.Kraj.ToString.Trim.ToUpper <> "PL" And Kontrahent.Adres.Kraj.ToString.Trim.ToUpper <> "POLSKA" Then

                        If True Then
                            If JK_NIP.JK_Oddaj_Kraj_ISO(Kontrahent.Adres.Kraj.Trim.ToUpper).Trim <> "" Then
                                VAT.KodKrajuOSS = JK_NIP.JK_Oddaj_Kraj_ISO(Kontrahent.Adres.Kraj.Trim.ToUpper)
                                VAT.KntNumerNIP.NIPKraj = VAT.KodKrajuOSS
                                ' Export 10 is set only together with a found ISO code; when the
                                ' mapping returns blank, these fields keep their defaults and oo()
                                ' is called.
                                VAT.Export = 10
                            Else
                                oo()
                            End If
                        End If

                    End If

                    VAT.JPK_FA = 1
                    VAT.Dokument = Faktura_Dodawana(1).ToString.Trim
                    ' The combo box text drives both the register type and the register name.
                    ' Sprzedaży gives Typ 2 and SPRZEDAŻ; any other text gives Typ 1 and ZAKUP.
                    ' Typ 2 also gates the extra amounts further down.
                    VAT.Typ = IIf(ComboBox_ImportDoRejestru.Text = "Sprzedaży", 2, 1)
                    VAT.Rejestr = IIf(ComboBox_ImportDoRejestru.Text = "Sprzedaży", "SPRZEDAŻ", "ZAKUP")
                    Form_Status_Dodaj_Opis("#S    " & "Ustawiono rejestr: " & VAT.Rejestr, False, "", False, False)

                    Dim Waluta As CDNHeal.Waluta
                    ' The symbol from field 23 is looked up by WNa_Symbol and set as both the
                    ' document currency and the VAT currency before recalculation. The same field,
                    ' compared with PLN, later decides whether system amounts are converted.
                    Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & Faktura_Dodawana(23).Trim.Replace("'", "''") & "'")
                    VAT.Waluta = Waluta
                    VAT.WalutaDoVAT = Waluta

                    'TERAZ PO ZMIANIE WALUTY
                    VAT.PrzeliczPoZmianieWaluty("FormaPlatnosci")

                    '---Daty podstawowe

                    VAT.DataZap = Faktura_Dodawana(0).ToString.Trim
                    ' Any selection other than Zakupu, including Sprzedaży, takes the issue date
                    ' from field 0. For both kinds, an empty field 25 makes the operation date
                    ' equal the recording date.
                    If ComboBox_ImportDoRejestru.Text <> "Zakupu" Then
                        VAT.DataOpe = IIf(JK_Null(Faktura_Dodawana(25), "").ToString.Trim = "", VAT.DataZap, Faktura_Dodawana(25).ToString.Trim)
                        VAT.DataWys = Faktura_Dodawana(0).ToString.Trim
                    Else
                        VAT.DataOpe = IIf(JK_Null(Faktura_Dodawana(25), "").ToString.Trim = "", VAT.DataZap, Faktura_Dodawana(25).ToString.Trim)
                        ' For purchases, Data_Wystawienie_z_Pola_P6 chooses whether the issue date
                        ' is the recording date or the operation date. The tax obligation date and
                        ' the deduction date both follow the recording date.
                        If Not Data_Wystawienie_z_Pola_P6 Then
                            VAT.DataWys = VAT.DataZap
                        Else
                            VAT.DataWys = VAT.DataOpe
                        End If
                        VAT.DataObowiazkuPodatkowego = VAT.DataZap
                        VAT.DataPrawaOdliczenia = VAT.DataZap
                    End If

                    ' Every entry starts with the payment form named przelew; a match in
                    ' tbl_FakturyPlatnosci near the end replaces it.
                    VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")

                    '----------------------Ustawianie parametow kurs -------------------------
                    Dim Typ_kursu As Object = JK_OPT_Sesja.CreateObject("CDN.TypyKursowWalut").item("Wku_WkuID = 1")
                    ' Both rate parts are read after the currency has been assigned and
                    ' recalculated, so they hold the rate the entry carries at that point. Each
                    ' converted amount below is amount × KursM / KursL: with KursL 1 and KursM
                    ' 4,30, a net of 100 becomes 430.
                    Dim Kurs_L_str As String = VAT.KursL
                    Dim Kurs_M_str As String = VAT.KursM

                    '---FLAGA KOREKTA

                    Try
                        ' A row marked KOREKTA becomes a correction of the document named in field
                        ' 21. An exception here, such as from an empty element, goes to oo() and
                        ' does not stop the row.
                        If Faktura_Dodawana(20).ToString.ToUpper.Trim = "KOREKTA" Then
                            VAT.Korekta = 1
                            VAT.KorektaDo = Faktura_Dodawana(21).ToString.Trim
                        End If
                    Catch e As Exception
                        oo()
                    End Try

                    '26.04.2022 Termin Płatności z PLIKU 
                    If Not IsNothing(Faktura_Dodawana(27)) AndAlso Not (Faktura_Dodawana(27).ToString.ToUpper.Trim = "") Then
                        ' A non-empty term in field 27 is parsed by JK_Data_Parse; a match in
                        ' tbl_FakturyPlatnosci can still overwrite it later.
                        VAT.Termin = JK_Data_Parse(Faktura_Dodawana(27).ToString.Trim, "")
                    End If

                    '---Zapisy --------------------------------------------

                    '-----------------------------------------------------------------------------------------------
                    '---Zapisy 1 - Python wiersz 7 do 8
                    '-----------------------------------------------------------------------------------------------

                    Try
                        ' A pair is used only when its net field is neither empty nor numerically
                        ' zero, and AndAlso keeps the numeric test from running on an empty value.
                        ' Dots become commas because the late-bound string-to-number conversions
                        ' follow the current culture, which is expected to use a comma as the
                        ' decimal separator.
                        If (Faktura_Dodawana(7) & "") <> "" AndAlso Faktura_Dodawana(7).ToString.Replace(".", ",") <> 0 Then

                            Dim Element As CDNRVAT.VATElement
                            Element = VAT.Elementy.AddNew()

                            ' The rate is derived from the amounts, not read from the row: VAT ×
                            ' 100 / net, rounded to a whole number. Net 200 with VAT 16 gives 8,
                            ' and net 100 with VAT 22,99 gives 23.
                            Element.Stawka = Math.Round(Faktura_Dodawana(8).ToString.Replace(".", ",") * 100 / Faktura_Dodawana(7).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)

                            Element.Flaga = 2
                            Element.Odliczenia = 1
                            ' For a foreign currency the document amounts are stored as given, and
                            ' the system and VAT-system amounts are converted with the rates read
                            ' above. For PLN only Netto and VAT are set.
                            If Faktura_Dodawana(23).Trim <> "PLN" Then
                                Element.Netto = Faktura_Dodawana(7).ToString.Replace(".", ",")
                                Element.NettoSys = Faktura_Dodawana(7).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.NettoSysDoVAT = Faktura_Dodawana(7).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                                Element.VAT = Faktura_Dodawana(8).ToString.Replace(".", ",")
                                Element.VATSys = Faktura_Dodawana(8).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.VATSysDoVAT = Faktura_Dodawana(8).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                            Else
                                Element.Netto = Faktura_Dodawana(7).ToString.Replace(".", ",")
                                Element.VAT = Faktura_Dodawana(8).ToString.Replace(".", ",")
                            End If

                            ' Called once for each added element, with the document number, after
                            ' the element's amounts are filled.
                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Element)
                        End If
                    Catch ex As Exception
                        ' Rethrowing sends any error to the row's outer catch, which logs it and
                        ' skips the save for the whole row.
                        Throw
                    End Try

                    '-----------------------------------------------------------------------------------------------
                    '----Zapisy 2 - Python wiersz 9 do 10
                    '-----------------------------------------------------------------------------------------------
                    Try
                        ' Same handling as the first pair, for net field 9 and VAT field 10.
                        If (Faktura_Dodawana(9) & "") <> "" AndAlso Faktura_Dodawana(9).ToString.Replace(".", ",") <> 0 Then

                            Dim Element As CDNRVAT.VATElement
                            Element = VAT.Elementy.AddNew()

                            Element.Stawka = Math.Round(Faktura_Dodawana(10).ToString.Replace(".", ",") * 100 / Faktura_Dodawana(9).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)

                            Element.Flaga = 2
                            Element.Odliczenia = 1
                            If Faktura_Dodawana(23).Trim <> "PLN" Then
                                Element.Netto = Faktura_Dodawana(9).ToString.Replace(".", ",")
                                Element.NettoSys = Faktura_Dodawana(9).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.NettoSysDoVAT = Faktura_Dodawana(9).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                                Element.VAT = Faktura_Dodawana(10).ToString.Replace(".", ",")
                                Element.VATSys = Faktura_Dodawana(10).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.VATSysDoVAT = Faktura_Dodawana(10).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                            Else
                                Element.Netto = Faktura_Dodawana(9).ToString.Replace(".", ",")
                                Element.VAT = Faktura_Dodawana(10).ToString.Replace(".", ",")
                            End If

                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Element)

                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    '-----------------------------------------------------------------------------------------------
                    '----Zapisy 3 - Python wiersz 11 do 12
                    '-----------------------------------------------------------------------------------------------
                    Try
                        ' Same handling for net field 11 and VAT field 12.
                        If (Faktura_Dodawana(11) & "") <> "" AndAlso Faktura_Dodawana(11).ToString.Replace(".", ",") <> 0 Then

                            Dim Element As CDNRVAT.VATElement
                            Element = VAT.Elementy.AddNew()

                            Element.Stawka = Math.Round(Faktura_Dodawana(12).ToString.Replace(".", ",") * 100 / Faktura_Dodawana(11).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)

                            Element.Flaga = 2
                            Element.Odliczenia = 1
                            If Faktura_Dodawana(23).Trim <> "PLN" Then
                                Element.Netto = Faktura_Dodawana(11).ToString.Replace(".", ",")
                                Element.NettoSys = Faktura_Dodawana(11).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.NettoSysDoVAT = Faktura_Dodawana(11).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                                Element.VAT = Faktura_Dodawana(12).ToString.Replace(".", ",")
                                Element.VATSys = Faktura_Dodawana(12).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.VATSysDoVAT = Faktura_Dodawana(12).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                            Else
                                Element.Netto = Faktura_Dodawana(11).ToString.Replace(".", ",")
                                Element.VAT = Faktura_Dodawana(12).ToString.Replace(".", ",")
                            End If

                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Element)

                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                    '-----------------------------------------------------------------------------------------------
                    '----Zapisy 4 - Python wiersz 13 do 14
                    '-----------------------------------------------------------------------------------------------

                    Try
                        ' Same handling for net field 13 and VAT field 14.
                        If (Faktura_Dodawana(13) & "") <> "" AndAlso Faktura_Dodawana(13).ToString.Replace(".", ",") <> 0 Then

                            Dim Element As CDNRVAT.VATElement
                            Element = VAT.Elementy.AddNew()

                            Element.Stawka = Math.Round(Faktura_Dodawana(14).ToString.Replace(".", ",") * 100 / Faktura_Dodawana(13).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)

                            Element.Flaga = 2
                            Element.Odliczenia = 1
                            If Faktura_Dodawana(23).Trim <> "PLN" Then
                                Element.Netto = Faktura_Dodawana(13).ToString.Replace(".", ",")
                                Element.NettoSys = Faktura_Dodawana(13).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.NettoSysDoVAT = Faktura_Dodawana(13).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                                Element.VAT = Faktura_Dodawana(14).ToString.Replace(".", ",")
                                Element.VATSys = Faktura_Dodawana(14).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.VATSysDoVAT = Faktura_Dodawana(14).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                            Else
                                Element.Netto = Faktura_Dodawana(13).ToString.Replace(".", ",")
                                Element.VAT = Faktura_Dodawana(14).ToString.Replace(".", ",")
                            End If

                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Element)

                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    '-----------------------------------------------------------
                    '----Zapisy 5 - Python wiersz 15 do 16
                    '-----------------------------------------------------------
                    Try
                        If (Faktura_Dodawana(15) & "") <> "" AndAlso Faktura_Dodawana(15).ToString.Replace(".", ",") <> 0 Then

                            Dim Element As CDNRVAT.VATElement
                            Element = VAT.Elementy.AddNew()

                            ' The fifth pair follows the registry setting. With 2 it is taxed,
                            ' with the derived rate when field 16 has a value and as a zero-rate
                            ' taxed element when field 16 is blank. Any other value gives a
                            ' zero-rate element with VAT 0 whose Flaga is the setting itself.
                            If Stawka_VAT_dla_GV_21 = 2 Then
                                ' A blank VAT field skips the rate division and records the net
                                ' with zero VAT.
                                If Faktura_Dodawana(16).ToString.Replace(".", ",").Trim = "" Then
                                    Element.Stawka = 0
                                    Element.Flaga = 2
                                    Element.Odliczenia = 1

                                    If Faktura_Dodawana(23).Trim <> "PLN" Then
                                        Element.Netto = Faktura_Dodawana(15).ToString.Replace(".", ",")
                                        Element.NettoSys = Faktura_Dodawana(15).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                        Element.NettoSysDoVAT = Faktura_Dodawana(15).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                                        Element.VAT = 0
                                        Element.VATSys = 0
                                        Element.VATSysDoVAT = 0

                                    Else
                                        Element.Netto = Faktura_Dodawana(15).ToString.Replace(".", ",")
                                        Element.VAT = 0
                                    End If

                                Else
                                    ' Same derived rate as the first four pairs: net 100 with VAT
                                    ' 8 gives 8.
                                    Element.Stawka = Math.Round(Faktura_Dodawana(16).ToString.Replace(".", ",") * 100 / Faktura_Dodawana(15).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)

                                    Element.Flaga = 2
                                    Element.Odliczenia = 1

                                    If Faktura_Dodawana(23).Trim <> "PLN" Then
                                        Element.Netto = Faktura_Dodawana(15).ToString.Replace(".", ",")
                                        Element.NettoSys = Faktura_Dodawana(15).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                        Element.NettoSysDoVAT = Faktura_Dodawana(15).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                                        Element.VAT = Faktura_Dodawana(16).ToString.Replace(".", ",")
                                        Element.VATSys = Faktura_Dodawana(16).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                        Element.VATSysDoVAT = Faktura_Dodawana(16).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                    Else
                                        Element.Netto = Faktura_Dodawana(15).ToString.Replace(".", ",")
                                        Element.VAT = Faktura_Dodawana(16).ToString.Replace(".", ",")
                                    End If

                                End If
                            Else
                                Element.Stawka = 0
                                ' The setting is copied straight into Flaga, so a registry value
                                ' of 1 or 4 reaches the element unchanged.
                                Element.Flaga = Stawka_VAT_dla_GV_21
                                Element.Odliczenia = 1

                                If Faktura_Dodawana(23).Trim <> "PLN" Then
                                    Element.Netto = Faktura_Dodawana(15).ToString.Replace(".", ",")
                                    Element.NettoSys = Faktura_Dodawana(15).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                    Element.NettoSysDoVAT = Faktura_Dodawana(15).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                                    Element.VAT = 0
                                    Element.VATSys = 0
                                    Element.VATSysDoVAT = 0

                                Else
                                    Element.Netto = Faktura_Dodawana(15).ToString.Replace(".", ",")
                                    Element.VAT = 0
                                End If
                            End If

                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Element)

                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    '-----------------------------------------------------------
                    '----Zapisy 6 - Python wiersz 17 do 18
                    '-----------------------------------------------------------
                    Try
                        ' Fields 17, 19 and 29 carry net amounts only: each becomes a zero-rate
                        ' element, and no VAT amount is assigned to it.
                        If (Faktura_Dodawana(17) & "") <> "" AndAlso Faktura_Dodawana(17).ToString.Replace(".", ",") <> 0 Then

                            Dim Element As CDNRVAT.VATElement
                            Element = VAT.Elementy.AddNew()

                            Element.Stawka = 0
                            Element.Flaga = 2
                            Element.Odliczenia = 1

                            If Faktura_Dodawana(23).Trim <> "PLN" Then
                                Element.Netto = Faktura_Dodawana(17).ToString.Replace(".", ",")
                                Element.NettoSys = Faktura_Dodawana(17).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.NettoSysDoVAT = Faktura_Dodawana(17).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                            Else
                                Element.Netto = Faktura_Dodawana(17).ToString.Replace(".", ",")
                            End If

                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Element)

                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                    '-----------------------------------------------------------
                    '----Zapisy 7 - Python wiersz 19 
                    '-----------------------------------------------------------
                    Try
                        ' Same net-only handling as field 17, for field 19.
                        If (Faktura_Dodawana(19) & "") <> "" AndAlso Faktura_Dodawana(19).ToString.Replace(".", ",") <> 0 Then

                            Dim Element As CDNRVAT.VATElement
                            Element = VAT.Elementy.AddNew()

                            Element.Stawka = 0
                            Element.Flaga = 2
                            Element.Odliczenia = 1

                            If Faktura_Dodawana(23).Trim <> "PLN" Then
                                Element.Netto = Faktura_Dodawana(19).ToString.Replace(".", ",")
                                Element.NettoSys = Faktura_Dodawana(19).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.NettoSysDoVAT = Faktura_Dodawana(19).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                            Else
                                Element.Netto = Faktura_Dodawana(19).ToString.Replace(".", ",")
                            End If

                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Element)

                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    '-----------------------------------------------------------------------------------------------
                    '----Zapisy 8 - Python wiersz 29 
                    '-----------------------------------------------------------------------------------------------
                    Try
                        If (Faktura_Dodawana(29) & "") <> "" AndAlso Faktura_Dodawana(29).ToString.Replace(".", ",") <> 0 Then

                            Dim Element As CDNRVAT.VATElement
                            Element = VAT.Elementy.AddNew()

                            Element.Stawka = 0
                            ' Unlike the elements for fields 17 and 19, which use Flaga 2, this
                            ' one uses Flaga 4.
                            Element.Flaga = 4
                            Element.Odliczenia = 1

                            If Faktura_Dodawana(23).Trim <> "PLN" Then
                                Element.Netto = Faktura_Dodawana(29).ToString.Replace(".", ",")
                                Element.NettoSys = Faktura_Dodawana(29).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str
                                Element.NettoSysDoVAT = Faktura_Dodawana(29).ToString.Replace(".", ",") * Kurs_M_str / Kurs_L_str

                            Else
                                Element.Netto = Faktura_Dodawana(29).ToString.Replace(".", ",")
                            End If

                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Element)

                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                    '---------------------------------------------------------
                    '---Kwoty dodatkowe

                    If Czy_Kwoty_Dodatkowe Then
                        ' Extra amounts are built only for sales entries (Typ 2) and only when
                        ' field 26 contains the word Dekretacja.
                        If VAT.Typ = 2 Then
                            Dim Opis_nag As String = ""
                            Opis_nag = Faktura_Dodawana(26)
                            If Opis_nag.Trim <> "" And InStr(Opis_nag, "Dekretacja") > 0 Then
                                Dim Kwoty As CDNBase.ClientCollectionClass
                                Kwoty = VAT.KwotyDodatkowe
                                Dim Tablica_obiektow() As String
                                ' Field 26 holds pieces separated by ^, and each piece carries
                                ' tags such as <ZSI_Dekretacja>…</ZSI_Dekretacja>. Pieces without
                                ' the word Dekretacja are skipped.
                                Tablica_obiektow = Opis_nag.Split("^")
                                For Each Obiekt In Tablica_obiektow
                                    If Obiekt.Trim <> "" And InStr(Obiekt, "Dekretacja") > 0 Then
                                        Dim Konto_XML As Object

                                        Try
                                            ' Finds the accounting period whose open and end dates
                                            ' enclose the document date, compared as yyyy-MM-dd
                                            ' strings. If no period matches, R(0) throws and the
                                            ' piece is logged as an error.
                                            Dim R() As DataRow = DT_So.Select(" OOb_DataOtw <= '" & Format(VAT.DataDok, "yyyy-MM-dd") & "' AND OOb_DataKoncowa >= '" & Format(VAT.DataDok, "yyyy-MM-dd") & "' ")

                                            Dim AccNum_str As String
                                            ' Each tag value is cut out by taking the text after
                                            ' the opening tag and then everything before the
                                            ' closing tag. A missing closing tag gives Mid a
                                            ' length of -1, which throws and sends the piece to
                                            ' the catch below.
                                            AccNum_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_Dekretacja>") + Len("<ZSI_Dekretacja>"))
                                            AccNum_str = Mid(AccNum_str, 1, InStr(AccNum_str, "</ZSI_Dekretacja>") - 1).Trim.Replace(".", ",")
                                            ' The account is looked up by number within the period
                                            ' found above, so the same number in another period
                                            ' resolves to that period's account.
                                            Konto_XML = JK_OPT_Sesja.CreateObject("CDN.Konta").item("Acc_OObId = " & R(0)("OOb_OObID") & " and Acc_Numer = '" & AccNum_str.Replace("'", "''") & "'")

                                            Dim KodOddzalu_str As String
                                            KodOddzalu_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_KodOddzalu>") + Len("<ZSI_KodOddzalu>"))
                                            ' The branch code, service number and service name are
                                            ' kept with label prefixes and joined into the
                                            ' description of the extra amount.
                                            KodOddzalu_str = "KodOddzalu:" & Mid(KodOddzalu_str, 1, InStr(KodOddzalu_str, "</ZSI_KodOddzalu>") - 1).Trim.Replace(".", ",")

                                            Dim NumerUslugi_str As String
                                            NumerUslugi_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_NumerUslugi>") + Len("<ZSI_NumerUslugi>"))
                                            NumerUslugi_str = "NumerUslugi:" & Mid(NumerUslugi_str, 1, InStr(NumerUslugi_str, "</ZSI_NumerUslugi>") - 1).Trim.Replace(".", ",")

                                            Dim NazwaUslugi_str As String
                                            NazwaUslugi_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_NazwaUslugi>") + Len("<ZSI_NazwaUslugi>"))
                                            NazwaUslugi_str = "NazwaUslugi:" & Mid(NazwaUslugi_str, 1, InStr(NazwaUslugi_str, "</ZSI_NazwaUslugi>") - 1).Trim.Replace(".", ",")

                                            Dim Czy_Korekta_str As String
                                            ' The correction flag is read without the dot
                                            ' replacement because it is only compared as text.
                                            Czy_Korekta_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_Czy_Korekta>") + Len("<ZSI_Czy_Korekta>"))
                                            Czy_Korekta_str = Mid(Czy_Korekta_str, 1, InStr(Czy_Korekta_str, "</ZSI_Czy_Korekta>") - 1).Trim

                                            Dim Cena_str As String
                                            Dim Ilosc_str As String
                                            Dim Kwota_dodatkowa_wyliczona As Double

                                            ' Only the exact lowercase text true selects
                                            ' correction handling; any other value, including
                                            ' True, uses plain price and quantity.
                                            If Czy_Korekta_str <> "true" Then

                                                Cena_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_Cena>") + Len("<ZSI_Cena>"))
                                                Cena_str = Mid(Cena_str, 1, InStr(Cena_str, "</ZSI_Cena>") - 1).Trim.Replace(".", ",")

                                                Ilosc_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_Ilosc>") + Len("<ZSI_Ilosc>"))
                                                Ilosc_str = Mid(Ilosc_str, 1, InStr(Ilosc_str, "</ZSI_Ilosc>") - 1).Trim.Replace(".", ",")

                                                ' Price times quantity, rounded to two decimals with
                                                ' midpoints away from zero: price 12,5 and quantity
                                                ' 3 give 37,5.
                                                Kwota_dodatkowa_wyliczona = Math.Round(Cena_str * Ilosc_str, 2, MidpointRounding.AwayFromZero)
                                            Else

                                                Cena_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_Po_Kor_Cena>") + Len("<ZSI_Po_Kor_Cena>"))
                                                Cena_str = Mid(Cena_str, 1, InStr(Cena_str, "</ZSI_Po_Kor_Cena>") - 1).Trim.Replace(".", ",")

                                                Ilosc_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_Po_Kor_Ilosc>") + Len("<ZSI_Po_Kor_Ilosc>"))
                                                Ilosc_str = Mid(Ilosc_str, 1, InStr(Ilosc_str, "</ZSI_Po_Kor_Ilosc>") - 1).Trim.Replace(".", ",")

                                                Dim Cena_Kor_Pop_str As String
                                                Dim Ilosc_Kor_Pop_str As String

                                                Cena_Kor_Pop_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_Przed_Kor_Cena>") + Len("<ZSI_Przed_Kor_Cena>"))
                                                Cena_Kor_Pop_str = Mid(Cena_Kor_Pop_str, 1, InStr(Cena_Kor_Pop_str, "</ZSI_Przed_Kor_Cena>") - 1).Trim.Replace(".", ",")

                                                Ilosc_Kor_Pop_str = Mid(Obiekt, InStr(Obiekt, "<ZSI_Przed_Kor_Ilosc>") + Len("<ZSI_Przed_Kor_Ilosc>"))
                                                Ilosc_Kor_Pop_str = Mid(Ilosc_Kor_Pop_str, 1, InStr(Ilosc_Kor_Pop_str, "</ZSI_Przed_Kor_Ilosc>") - 1).Trim.Replace(".", ",")

                                                ' For a correction the amount is the difference of
                                                ' the separately rounded after and before totals:
                                                ' after 10 × 2 = 20 and before 10 × 3 = 30 give −10.
                                                Kwota_dodatkowa_wyliczona = Math.Round(Cena_str * Ilosc_str, 2, MidpointRounding.AwayFromZero) - Math.Round(Cena_Kor_Pop_str * Ilosc_Kor_Pop_str, 2, MidpointRounding.AwayFromZero)
                                            End If

                                            Dim KwotaDodatkowa As CDNRVAT.KwotaDodatkowaClass
                                            ' The new amount is credited to the account found
                                            ' above, with the labelled fields as its description.
                                            KwotaDodatkowa = Kwoty.AddNew()
                                            KwotaDodatkowa.KontoMa = Konto_XML
                                            KwotaDodatkowa.Opis = KodOddzalu_str & "; " & NumerUslugi_str & "; " & NazwaUslugi_str
                                            KwotaDodatkowa.Kwota = Kwota_dodatkowa_wyliczona

                                        Catch ex As Exception
                                            ' An error in one piece is logged under the row, and
                                            ' the remaining pieces still run; the entry is later
                                            ' saved without the failed amount.
                                            Form_Status_Dodaj_Opis("#CBłąd generowania kwoty dodatkowej! " & ex.Message, False, "", False, False)
                                            JK_Bibliotekax_4.Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Blad, "Błąd generowania kwoty dodatkowej! " & ex.Message, JK_TreeView._TN_Poziom.Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image.Blad, False, JK_Funkcje_Graficzne._Tlo.Czerwone, JK_TreeView._TN_Poziom.Podrzedny)

                                        End Try
                                    End If
                                Next

                            Else
                                ' Reached when field 26 is blank or lacks Dekretacja. Only a
                                ' warning is logged, and the entry is still saved.
                                Form_Status_Dodaj_Opis("#PBrak informacji o koncie księgowym, błąd generowania kwoty dodatkowej! ", False, "", False, False)
                                JK_Bibliotekax_4.Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Ostrzezenie, "Brak informacji o koncie księgowym, błąd generowania kwoty dodatkowej! ", JK_TreeView._TN_Poziom.Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image.Blad, False, JK_Funkcje_Graficzne._Tlo.Czerwone, JK_TreeView._TN_Poziom.Podrzedny)

                            End If
                        End If
                    End If


                    Dim Czy_Korekta = False
                    Dim Faktura_poz_kor As ArrayList = Nothing
                    ' The loop variable is declared outside the loop so that after Exit For it
                    ' still holds the matching entry. Element 5 is compared with the document
                    ' number, and element 8 holds a list of lines, each with a type at 0 and a
                    ' code at 1.
                    For Each Faktura_poz_kor In tbl_FakturyVAT7
                        If (Faktura_poz_kor(5) & "").ToString.Trim = VAT.Dokument.Trim Then
                            Czy_Korekta = True
                            Exit For
                        End If
                    Next
                    If Czy_Korekta Then
                        For Each Linijka_ArrayList0 In Faktura_poz_kor(8)
                            ' This pass adds every non-blank code whose line type is not 3. Type 3
                            ' lines are left to the second pass below, so their codes are added
                            ' after the others.
                            If Linijka_ArrayList0(0) <> 3 Then
                                If Linijka_ArrayList0(1).ToString.Trim <> "" Then
                                    VAT.DodajKodJPKV7Bezwarunkowo(Linijka_ArrayList0(1))
                                End If
                            End If
                        Next
                    End If

                    Dim Czy_GV As Boolean = False
                    Dim Faktura_poz As New ArrayList
                    ' Repeats the same search by document number, so Czy_GV always ends up equal
                    ' to Czy_Korekta and Faktura_poz holds the same entry.
                    For Each Faktura_poz In tbl_FakturyVAT7
                        If (Faktura_poz(5) & "").ToString.Trim = VAT.Dokument.Trim Then
                            Czy_GV = True
                            Exit For
                        End If
                    Next

                    ' Every type 3 entry of the list adds its code, wherever it stands.
                    If Czy_GV Then
                        Dim Licznik As Integer = 0
                        Dim Linijki_arraylist As New ArrayList
                        Linijki_arraylist = Faktura_poz(8)
                        If Linijki_arraylist.Count > 0 Then
                            For Each Linijka In Linijki_arraylist
                                If Linijka(0) = 3 Then
                                    Licznik = Licznik + 1
                                    Dim Kod_str As String = ""
                                    Kod_str = (Linijka(1) & "").ToString
                                    ' Unlike the first pass, a blank code is not filtered out
                                    ' here.
                                    VAT.DodajKodJPKV7Bezwarunkowo(Kod_str)
                                End If
                            Next
                        End If

                    End If

                    ' The first entry whose element 0 matches the document number, ignoring case
                    ' and surrounding spaces, replaces the payment form with the one named in
                    ' element 2 and the term with element 1.
                    If tbl_FakturyPlatnosci.Count > 0 Then
                        For Each Platnosc_definicja As Object() In tbl_FakturyPlatnosci
                            If VAT.Dokument.Trim.ToUpper = Platnosc_definicja(0).Trim.ToUpper Then
                                VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Platnosc_definicja(2).Trim.Replace("'", "''") & "'")
                                VAT.Termin = Platnosc_definicja(1)

                                Exit For
                            End If
                        Next

                    End If
                    '---Numer KSeF

                    If Not IsNothing(Faktura_Dodawana(31).ToString.Trim) AndAlso Not (Faktura_Dodawana(31).ToString.Trim = "") Then
                        ' A non-empty field 31 becomes the KSeF number.
                        VAT.NrKSeF = (Faktura_Dodawana(31).ToString.Trim & "").Trim
                    End If

                    ' Field 32 is copied as the KSeF acceptance date unless it comes out as
                    ' 0001-01-01.
                    If Not IsNothing(Faktura_Dodawana(32).ToString.Trim) AndAlso Not (Format(Faktura_Dodawana(32).ToString.Trim, "yyyy-MM-dd") = "0001-01-01") Then
                        VAT.KSeFDataPrzyjecia = Faktura_Dodawana(32).ToString.Trim
                    End If
                    Dim JSON_Duplikaty_info As String

                    ' The duplicate check returns an empty string when it finds no duplicate;
                    ' otherwise its text names the conflicting documents and is shown in the log.
                    JSON_Duplikaty_info = VAT.SprawdzDuplikatVATEx(0)

                    If JSON_Duplikaty_info = "" Then
                        ' Saves this row's session and switches the row's tree node to an OK
                        ' entry.
                        JK_OPT_Sesja.Save()
                        Form_StatusTree_Opis_Zmien(JK_TreeView._TN_Status.Informacja, Nothing, JK_TreeView._TN_Poziom.Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image.OK, False, JK_Funkcje_Graficzne._Tlo.Brak)
                    Else
                        ' A duplicate is only logged: nothing is saved for this row, and the loop
                        ' continues with the next one.
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & JSON_Duplikaty_info, False, "", False, False)
                        JK_Bibliotekax_4.Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Blad, "Błąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & JSON_Duplikaty_info, JK_TreeView._TN_Poziom.Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image.Blad, False, JK_Funkcje_Graficzne._Tlo.Czerwone, JK_TreeView._TN_Poziom.Podrzedny)

                    End If

                Catch ex As Exception
                    ' With an inner exception, both messages are logged and the row's existing
                    ' tree node is switched to an error. Without one, a new child error node is
                    ' added instead.
                    If Not IsNothing(ex.InnerException) Then
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False, "", False, False)
                        Form_StatusTree_Opis_Zmien(JK_TreeView._TN_Status.Blad, Nothing, JK_TreeView._TN_Poziom.Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image.Blad, False, JK_Funkcje_Graficzne._Tlo.Czerwone)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message, False, "", False, False)
                        JK_Bibliotekax_4.Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Blad, "Błąd generowania zapisu VAT! " & vbNewLine & ex.Message, JK_TreeView._TN_Poziom.Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image.Blad, False, JK_Funkcje_Graficzne._Tlo.Czerwone, JK_TreeView._TN_Poziom.Podrzedny)
                    End If
                End Try

                ' demo is refreshed on every pass, so a change to _Czy_Wersja_Demo during the
                ' import takes effect at the next row.
                demo = _Czy_Wersja_Demo
                ' In demo mode the loop stops after the tenth attempted row, failures included.
                ' Otherwise the user can end it when Czy_Bylo_ESC returns True.
                If ILOSC_dokumentow_json >= 10 And demo Then
                    Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!", False, "", False, False)
                    JK_Bibliotekax_4.Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Blad, "Liczba dokumentów do przeniesienia: " & liczba_faktur, JK_TreeView._TN_Poziom.Ten_Sam, -1, JK_Funkcje_Graficzne._TN_Image.Blad, False, JK_Funkcje_Graficzne._Tlo.Czerwone, JK_TreeView._TN_Poziom.Ten_Sam)
                    Exit For

                Else
                    If Czy_Bylo_ESC("Czy przerwać operację importu?") Then
                        Exit For
                    End If
                End If

            Next

            ' Logs out once after the loop, whether it ran to the end, hit the demo limit or was
            ' stopped by the user.
            JK_Module_Optima.Wylogowanie(Nothing, False)
            My.Application.DoEvents()
        End If

        ' Runs even when there were no rows to import.
        TSL_Status.Visible = True
        TSL_Status.Text = "Koniec generowania."

    End Sub

End Class
