' Imports each invoice row of tbl_Faktury_FA into the VAT register through the CDN COM session
' objects, creating one session and one register entry per row. For every row Dodaj_Vat finds or
' creates the counterparty, then fills header fields, dates and currency. It adds one VAT element
' per non-zero amount column and can add extra booking amounts parsed from tagged text. It
' attaches JPK_V7 codes from tbl_FakturyVAT7 and a payment form and due date from
' tbl_FakturyPlatnosci, and saves only when the duplicate check finds nothing. Two settings and
' two lookup tables are read once before the loop, and the session is logged out once after it,
' while progress and per-row failures go to the status text and status tree.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_NIP

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    ''' <summary>
    ''' Reads tbl_Faktury_FA, liczba_faktur, demo, Przedrostek_dla_kontrahentow_ZSI,
    ''' Data_Wystawienie_z_Pola_P6 and ComboBox_ImportDoRejestru from the form, and replaces the
    ''' shared JK_OPT_Sesja and demo fields as it goes.
    ''' </summary>
    Public Sub Dodaj_Vat()

        ' The setting text offers 1, 2 and 4, and the value steers the column 15/16 element
        ' further down. CInt throws on a non-numeric setting, and because this line sits outside
        ' any Try, the whole method then stops before any invoice is touched.
        Dim VatOption As Integer = CInt(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Stawka VAT dla pola JPK_FA P_13_5 <1-zwolniona, 2-opodatkowana, 4-nie podlega>", False).ToString.Trim.ToUpper)

        ' True only for TAK in any letter case after trimming, so any other value, including an
        ' empty one, turns the extra-amount import off.
        Dim czyImportKwotDodatkowychJPK_FA As Boolean = JK_Rejestry.Rejestr_Odczytaj("Czy plik JPK_FA zawiera informacje o kwotach dodatkowych?", False).ToString.Trim.ToUpper = "TAK"

        ' Loaded once and reused for every invoice. The dates are turned into fixed-width
        ' year-month-day text so that the later string comparisons in DataTable.Select follow date
        ' order.
        Dim TBL_OkresyObr As DataTable = Module_JK_Tabele.Tabela_Select("OOb_OObID, format(OOb_DataOtw,'yyyy-MM-dd') as OOb_DataOtw, format( OOb_DataKoncowa,'yyyy-MM-dd') as OOb_DataKoncowa", "CDN.OkresyObrach", "", "", False, 0)

        ' ImportKnt ends up true only when this row exists and its value is exactly the string 1.
        Dim TBL_Firma As DataTable = Module_JK_Tabele.Tabela_Select("Fir_Wartosc", "CDN.Firma", "(Fir_Numer = 2177)", "", False, 0)
        Dim ImportKnt = False

        ' ImportKnt decides whether a counterparty that cannot be matched is created by Dodaj_KNT
        ' or replaced by Uzyj_KNT_Nieokreslony.
        If TBL_Firma.Rows.Count > 0 Then
            If TBL_Firma.Rows(0)("Fir_Wartosc") = "1" Then
                ImportKnt = True
            End If
        End If

        ' Counts rows attempted, failed ones included; it feeds the progress text and the demo
        ' limit checked at the end of each pass.
        Dim LS As Integer = 0

        ' With no rows, no session is created and no logout runs, so only the final status text
        ' below is set.
        If tbl_Faktury_FA.Count > 0 Then

            Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & liczba_faktur, False, "", False, False)
            Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Info, "Liczba dokumentów do przeniesienia: " & liczba_faktur, JK_TreeView._TN_Poziom.Poziom_1, -1, JK_Funkcje_Graficzne._TN_Image.Lista, False, JK_Funkcje_Graficzne._Tlo.Brak, JK_TreeView._TN_Poziom.Poziom_1)
            ' Only a notice here; the limit itself is enforced after each row, using the licence
            ' value read again inside the loop.
            If demo Then
                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Liczba dokumentów do przeniesienia: " & liczba_faktur, JK_TreeView._TN_Poziom.Poziom_1, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_1)
            End If

            ' Each row is a string array addressed by fixed column indexes, for example 0 for the
            ' record date, 1 for the document number, 6 for the tax number text and 23 for the
            ' currency symbol.
            For Each Row_Faktura As String() In tbl_Faktury_FA

                LS = LS + 1

                Form_Status_Dodaj_Opis("Generuję zapisy vat dla kontrahenta: " & Row_Faktura(6).ToString.Trim & vbCrLf & Row_Faktura(2).ToString.Trim & vbCrLf & "Dokument: " & Row_Faktura(1).ToString.Trim, False, "", False, False)
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Info, "(" & LS & " z " & liczba_faktur & ") Generuję zapisy vat dla kontrahenta: " & Row_Faktura(6).ToString.Trim & vbCrLf & Row_Faktura(2).ToString.Trim & vbCrLf & "Dokument: " & Row_Faktura(1).ToString.Trim, JK_TreeView._TN_Poziom.Poziom_1, -1, JK_Funkcje_Graficzne._TN_Image.Info, False, JK_Funkcje_Graficzne._Tlo.Brak, JK_TreeView._TN_Poziom.Poziom_1)
                TSL_Status.Text = "(" & LS & " z " & liczba_faktur & ") Generuję zapisy dla: " & Row_Faktura(6).ToString.Trim & vbCrLf & "Dokument: " & Row_Faktura(1).ToString.Trim

                ' Lets the form repaint the new status text before the blocking COM calls for this
                ' row start.
                My.Application.DoEvents()

                ' All the work for one invoice is inside this Try, so any exception, including
                ' those rethrown by the element blocks, skips the save and is logged by the Catch
                ' at the end, after which the loop moves on to the next row.
                Try
                    ' A new session for every invoice replaces the shared JK_OPT_Sesja, and every
                    ' object below is created in it, so the Save near the end acts on this
                    ' session.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession
                    Dim VAT As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                    Dim Kontrahent As CDNHeal.Kontrahent = New CDNHeal.Kontrahent
                    Dim Podmiot As JK_Struktury.Podmiot = Nothing

                    ' Spaces, hyphens and the literal BRAK are removed before splitting, so a
                    ' column holding only BRAK leaves an empty Nip and sends the row to the
                    ' code-based branch.
                    Podmiot.NIP_rozbij_na_NIP_i_kraj(Row_Faktura(6).ToString.Replace("BRAK", "").Replace(" ", "").Replace("-", "").Trim)

                    Try
                        ' Lookup order: a tax number that does not start with an underscore is
                        ' matched by GLN, by LIKE or exactly. A leading underscore means a
                        ' contractor code, and an empty tax number falls back to column 28 or to a
                        ' created or placeholder contractor.
                        If (Podmiot.Nip.Trim <> "") Then
                            If (Mid(Podmiot.Nip.Trim, 1, 1) <> "_") Then
                                ' A value of one to four characters is looked up as Knt_GLN rather
                                ' than as a tax number.
                                If (Podmiot.Nip.Trim.Length > 0 And Podmiot.Nip.Trim.Length < 5) Then
                                    Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_GLN='" & Podmiot.Nip.Trim.Replace("'", "''") & "'")
                                ElseIf (InStr(Row_Faktura(6).ToString.Replace("-", "").Trim, " ") > 0) Then
                                    ' The space test runs on the raw column 6, not on the cleaned
                                    ' Nip. For "DE 123456789", InStr gives 3, and the zero-based
                                    ' Substring(3) returns "123456789", which is then matched with
                                    ' LIKE '%…%'.
                                    Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip like '%" & Row_Faktura(6).ToString.Replace("-", "").Trim.Substring(InStr(Row_Faktura(6).ToString.Replace("-", "").Trim, " ")).Trim.Replace("'", "''") & "%'")
                                Else
                                    ' Single quotes are doubled in every filter built here so that
                                    ' a quote in the data does not end the SQL string literal.
                                    Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip = '" & Podmiot.Nip.Replace("'", "''") & "'")
                                End If
                            Else
                                ' Mid from position 3 drops the first two characters before
                                ' matching Knt_Kod, so "_ K001" becomes " K001" and then "K001"
                                ' after Trim.
                                Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Mid(Podmiot.Nip.Trim, 3).Trim.Replace("'", "''") & "'")
                            End If
                        Else
                            ' With no tax number, column 28 is used as a contractor code with
                            ' Przedrostek_dla_kontrahentow_ZSI put in front of it.
                            If (Not IsNothing(Row_Faktura(28))) Then
                                If (Row_Faktura(28).ToString.ToUpper.Trim <> "") Then
                                    Try
                                        Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Przedrostek_dla_kontrahentow_ZSI & Row_Faktura(28).Replace("'", "''") & "'")
                                    Catch ex As Exception
                                        ' If the code lookup throws, a contractor is built from
                                        ' the row. An exception raised here is caught by the outer
                                        ' Catch, which calls Dodaj_KNT again.
                                        Kontrahent = Dodaj_KNT(Row_Faktura, ImportKnt)
                                    End Try
                                Else
                                    If (ImportKnt = True) Then
                                        Kontrahent = Dodaj_KNT(Row_Faktura, ImportKnt)
                                    Else
                                        ' No tax number, no code and ImportKnt off:
                                        ' Uzyj_KNT_Nieokreslony supplies the contractor, starting
                                        ' from the fresh Kontrahent object.
                                        Kontrahent = Uzyj_KNT_Nieokreslony(Kontrahent, Row_Faktura)
                                    End If
                                End If
                            Else
                                If (ImportKnt = True) Then
                                    Kontrahent = Dodaj_KNT(Row_Faktura, ImportKnt)
                                Else
                                    Kontrahent = Uzyj_KNT_Nieokreslony(Kontrahent, Row_Faktura)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Every exception from the lookups above ends here and leads to Dodaj_KNT.
                        ' If that throws too, the invoice fails at the outer Catch and is not
                        ' saved.
                        Kontrahent = Dodaj_KNT(Row_Faktura, ImportKnt)
                    End Try

                    VAT.Podmiot = Kontrahent

                    ' NipE is copied onto the entry only when it is longer than five characters.
                    If Kontrahent.NipE.Length > 5 Then
                        VAT.NipE = Kontrahent.NipE
                    End If

                    ' Runs only when the entry still has no NipE and the contractor's country is
                    ' set and is not PL or POLSKA in any case. If JK_Oddaj_Kraj_ISO gives a blank
                    ' result for the country, none of the three fields below is set.
                    If (VAT.NipE.ToString.Trim = "" And Not Kontrahent.Adres.Kraj.ToString.Trim = "" And Not Kontrahent.Adres.Kraj.ToString.Trim.ToUpper = "PL" And Not Kontrahent.Adres.Kraj.ToString.Trim.ToUpper = "POLSKA") Then
                        If (JK_Oddaj_Kraj_ISO(Kontrahent.Adres.Kraj.Trim.ToUpper).Trim <> "") Then
                            VAT.KodKrajuOSS = JK_Oddaj_Kraj_ISO(Kontrahent.Adres.Kraj.Trim.ToUpper)
                            VAT.KntNumerNIP.NIPKraj = VAT.KodKrajuOSS
                            VAT.Export = 10
                        Else
                            Module_JK_Funkcje.oo()
                        End If
                    End If

                    VAT.JPK_FA = 1
                    VAT.Dokument = Row_Faktura(1).ToString.Trim
                    ' Only the exact combo text Sprzedaży gives type 2 and register SPRZEDAŻ; any
                    ' other text gives type 1 and ZAKUP.
                    VAT.Typ = CInt(IIf(ComboBox_ImportDoRejestru.Text = "Sprzedaży", 2, 1))
                    VAT.Rejestr = IIf(ComboBox_ImportDoRejestru.Text = "Sprzedaży", "SPRZEDAŻ", "ZAKUP")

                    Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & VAT.Rejestr, False, "", False, False)

                    ' Column 23 is matched against WNa_Symbol here, and later compared with PLN to
                    ' decide whether system-currency amounts are computed.
                    Dim WalutaImportu As CDNHeal.Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & Row_Faktura(23).Trim.Replace("'", "''") & "'")

                    VAT.Waluta = WalutaImportu
                    VAT.WalutaDoVAT = WalutaImportu
                    ' Called after both currency properties are set and before the dates, rates
                    ' and amounts are filled in.
                    VAT.PrzeliczPoZmianieWaluty("FormaPlatnosci")
                    ' Column 0 also serves as the fallback operation date and, for purchases, as
                    ' the source of the other dates.
                    VAT.DataZap = Row_Faktura(0).ToString.Trim

                    ' Any combo text other than Zakupu takes this branch, where the issue date is
                    ' column 0 itself.
                    If ComboBox_ImportDoRejestru.Text <> "Zakupu" Then
                        ' A blank or null column 25 makes the operation date fall back to DataZap.
                        VAT.DataOpe = IIf(Module_JK_Funkcje.JK_Null(Row_Faktura(25), "").ToString.Trim = "", VAT.DataZap, Row_Faktura(25).ToString.Trim)
                        VAT.DataWys = Row_Faktura(0).ToString.Trim
                    Else
                        VAT.DataOpe = IIf(Module_JK_Funkcje.JK_Null(Row_Faktura(25), "").ToString.Trim = "", VAT.DataZap, Row_Faktura(25).ToString.Trim)
                        ' For purchases the issue date is DataZap, or the operation date when
                        ' Data_Wystawienie_z_Pola_P6 is set. The tax-obligation and deduction
                        ' dates are always DataZap.
                        If Data_Wystawienie_z_Pola_P6 = False Then
                            VAT.DataWys = VAT.DataZap
                        Else
                            VAT.DataWys = VAT.DataOpe

                        End If
                        VAT.DataObowiazkuPodatkowego = VAT.DataZap
                        VAT.DataPrawaOdliczenia = VAT.DataZap
                    End If
                    ' Default payment form. A matching row in tbl_FakturyPlatnosci later replaces
                    ' it, together with the due date.
                    VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")
                    Dim Kurs_typy = JK_OPT_Sesja.CreateObject("CDN.TypyKursowWalut").item("Wku_WkuID = 1")

                    ' The rates are read once, after the currency was assigned, and reused for
                    ' every foreign amount. For example, net 100 with KursM 4,30 and KursL 1 gives
                    ' NettoSys 430.
                    Dim KursL As String = VAT.KursL
                    Dim KursM As String = VAT.KursM

                    Try
                        ' Column 20 equal to KOREKTA in any case marks a correction of the
                        ' document named in column 21. Errors in this step are swallowed, so the
                        ' invoice continues either way.
                        If (Row_Faktura(20).ToString.ToUpper.Trim = "KOREKTA") Then
                            VAT.Korekta = 1
                            VAT.KorektaDo = Row_Faktura(21).ToString.Trim
                        End If
                    Catch ex As Exception
                        Module_JK_Funkcje.oo()
                    End Try


                    '####TERMIN
                    If Not IsNothing(Row_Faktura(27)) Then
                        If Row_Faktura(27).ToString.ToUpper.Trim <> "" Then
                            ' A non-blank column 27 sets the due date; a match in
                            ' tbl_FakturyPlatnosci further down overwrites it.
                            VAT.Termin = Module_JK_Funkcje.JK_Data_Parse(Row_Faktura(27).ToString.Trim, "").Value
                        End If
                    End If

                    '#####VAT 7
                    Dim Eldef As CDNRVAT.VATElement

                    'Wartości powtarzalne VAT23,VAT22,VAT7,PPT
                    Try
                        ' Columns come in net/VAT pairs (7/8, 9/10, 11/12, 13/14). The rate is VAT
                        ' × 100 / net rounded to a whole number, e.g. 100 and 23 give 23. Amounts
                        ' have "." replaced by "," before conversion, which assumes a comma
                        ' decimal separator. An error in any pair fails the whole invoice, which
                        ' is then logged and not saved.
                        If ((Row_Faktura(7) <> "") AndAlso (Row_Faktura(7).ToString.Replace(".", ",")) <> 0) Then
                            Eldef = VAT.Elementy.AddNew
                            ' AwayFromZero sends an exact half upwards in size: net 200 and VAT 13
                            ' give 6.5, which is stored as rate 7 rather than 6.
                            Eldef.Stawka = Math.Round(CDbl(Row_Faktura(8).ToString.Replace(".", ",")) * 100 / Row_Faktura(7).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)
                            Eldef.Flaga = 2
                            Eldef.Odliczenia = 1
                            ' Foreign amounts also fill the system-currency fields, converted with
                            ' KursM / KursL. For PLN only Netto and VAT are written here.
                            If Row_Faktura(23).Trim <> "PLN" Then
                                Eldef.Netto = Row_Faktura(7).ToString.Replace(".", ",")
                                Eldef.NettoSys = Row_Faktura(7).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.NettoSysDoVAT = Row_Faktura(7).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.VAT = Row_Faktura(8).ToString.Replace(".", ",")
                                Eldef.VATSys = Row_Faktura(8).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.VATSysDoVAT = Row_Faktura(8).ToString.Replace(".", ",") * KursM / KursL
                            Else
                                Eldef.Netto = Row_Faktura(7).ToString.Replace(".", ",")
                                Eldef.VAT = Row_Faktura(8).ToString.Replace(".", ",")
                            End If
                            ' Called once for each element created, with the document number and
                            ' that element.
                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Eldef)
                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    Try
                        ' Same handling as the first pair, for net column 9 and VAT column 10.
                        If ((Row_Faktura(9) <> "") AndAlso (Row_Faktura(9).ToString.Replace(".", ",")) <> 0) Then
                            Eldef = VAT.Elementy.AddNew
                            Eldef.Stawka = Math.Round(CDbl(Row_Faktura(10).ToString.Replace(".", ",")) * 100 / Row_Faktura(9).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)
                            Eldef.Flaga = 2
                            Eldef.Odliczenia = 1

                            If Row_Faktura(23).Trim <> "PLN" Then
                                Eldef.Netto = Row_Faktura(9).ToString.Replace(".", ",")
                                Eldef.NettoSys = Row_Faktura(9).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.NettoSysDoVAT = Row_Faktura(9).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.VAT = Row_Faktura(10).ToString.Replace(".", ",")
                                Eldef.VATSys = Row_Faktura(10).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.VATSysDoVAT = Row_Faktura(10).ToString.Replace(".", ",") * KursM / KursL
                            Else
                                Eldef.Netto = Row_Faktura(9).ToString.Replace(".", ",")
                                Eldef.VAT = Row_Faktura(10).ToString.Replace(".", ",")
                            End If
                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Eldef)
                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    Try
                        ' Same handling for net column 11 and VAT column 12.
                        If ((Row_Faktura(11) <> "") AndAlso (Row_Faktura(11).ToString.Replace(".", ",")) <> 0) Then
                            Eldef = VAT.Elementy.AddNew
                            Eldef.Stawka = Math.Round(CDbl(Row_Faktura(12).ToString.Replace(".", ",")) * 100 / Row_Faktura(11).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)
                            Eldef.Flaga = 2
                            Eldef.Odliczenia = 1

                            If Row_Faktura(23).Trim <> "PLN" Then
                                Eldef.Netto = Row_Faktura(11).ToString.Replace(".", ",")
                                Eldef.NettoSys = Row_Faktura(11).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.NettoSysDoVAT = Row_Faktura(11).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.VAT = Row_Faktura(12).ToString.Replace(".", ",")
                                Eldef.VATSys = Row_Faktura(12).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.VATSysDoVAT = Row_Faktura(12).ToString.Replace(".", ",") * KursM / KursL
                            Else
                                Eldef.Netto = Row_Faktura(11).ToString.Replace(".", ",")
                                Eldef.VAT = Row_Faktura(12).ToString.Replace(".", ",")
                            End If
                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Eldef)
                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    Try
                        ' Same handling for net column 13 and VAT column 14.
                        If ((Row_Faktura(13) <> "") AndAlso (Row_Faktura(13).ToString.Replace(".", ",")) <> 0) Then
                            Eldef = VAT.Elementy.AddNew
                            Eldef.Stawka = Math.Round(CDbl(Row_Faktura(14).ToString.Replace(".", ",")) * 100 / Row_Faktura(13).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)
                            Eldef.Flaga = 2
                            Eldef.Odliczenia = 1

                            If Row_Faktura(23).Trim <> "PLN" Then
                                Eldef.Netto = Row_Faktura(13).ToString.Replace(".", ",")
                                Eldef.NettoSys = Row_Faktura(13).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.NettoSysDoVAT = Row_Faktura(13).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.VAT = Row_Faktura(14).ToString.Replace(".", ",")
                                Eldef.VATSys = Row_Faktura(14).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.VATSysDoVAT = Row_Faktura(14).ToString.Replace(".", ",") * KursM / KursL
                            Else
                                Eldef.Netto = Row_Faktura(13).ToString.Replace(".", ",")
                                Eldef.VAT = Row_Faktura(14).ToString.Replace(".", ",")
                            End If
                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Eldef)
                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    Try
                        If ((Row_Faktura(15) <> "") AndAlso (Row_Faktura(15).ToString.Replace(".", ",")) <> 0) Then
                            Eldef = VAT.Elementy.AddNew

                            ' This pair depends on VatOption. With 2 the element is taxed, and a
                            ' blank column 16 gives rate 0 and VAT 0 instead of a rate computed by
                            ' division.
                            If VatOption = 2 Then

                                If Row_Faktura(16).ToString.Replace(".", ",").Trim = "" Then

                                    Eldef.Stawka = 0
                                    Eldef.Flaga = 2
                                    Eldef.Odliczenia = 1

                                    If Row_Faktura(23).Trim <> "PLN" Then
                                        Eldef.Netto = Row_Faktura(15).ToString.Replace(".", ",")
                                        Eldef.NettoSys = Row_Faktura(15).ToString.Replace(".", ",") * KursM / KursL
                                        Eldef.NettoSysDoVAT = Row_Faktura(15).ToString.Replace(".", ",") * KursM / KursL
                                        Eldef.VAT = 0
                                        Eldef.VATSys = 0
                                        Eldef.VATSysDoVAT = 0
                                    Else
                                        Eldef.Netto = Row_Faktura(15).ToString.Replace(".", ",")
                                        Eldef.VAT = 0
                                    End If
                                Else
                                    Eldef.Stawka = Math.Round(CDbl(Row_Faktura(16).ToString.Replace(".", ",")) * 100 / Row_Faktura(15).ToString.Replace(".", ","), 0, MidpointRounding.AwayFromZero)
                                    Eldef.Flaga = 2
                                    Eldef.Odliczenia = 1

                                    If Row_Faktura(23).Trim <> "PLN" Then
                                        Eldef.Netto = Row_Faktura(15).ToString.Replace(".", ",")
                                        Eldef.NettoSys = Row_Faktura(15).ToString.Replace(".", ",") * KursM / KursL
                                        Eldef.NettoSysDoVAT = Row_Faktura(15).ToString.Replace(".", ",") * KursM / KursL
                                        Eldef.VAT = Row_Faktura(16).ToString.Replace(".", ",")
                                        Eldef.VATSys = Row_Faktura(16).ToString.Replace(".", ",") * KursM / KursL
                                        Eldef.VATSysDoVAT = Row_Faktura(16).ToString.Replace(".", ",") * KursM / KursL
                                    Else
                                        Eldef.Netto = Row_Faktura(15).ToString.Replace(".", ",")
                                        Eldef.VAT = Row_Faktura(16).ToString.Replace(".", ",")
                                    End If
                                End If
                            Else
                                ' For any other VatOption the element gets rate 0 and VAT 0, and
                                ' Flaga takes the option value itself, such as 1 or 4 from the
                                ' setting text. Column 16 is ignored in this case.
                                Eldef.Stawka = 0
                                Eldef.Flaga = VatOption
                                Eldef.Odliczenia = 1

                                If Row_Faktura(23).Trim <> "PLN" Then
                                    Eldef.Netto = Row_Faktura(15).ToString.Replace(".", ",")
                                    Eldef.NettoSys = Row_Faktura(15).ToString.Replace(".", ",") * KursM / KursL
                                    Eldef.NettoSysDoVAT = Row_Faktura(15).ToString.Replace(".", ",") * KursM / KursL
                                    Eldef.VAT = 0
                                    Eldef.VATSys = 0
                                    Eldef.VATSysDoVAT = 0
                                Else
                                    Eldef.Netto = Row_Faktura(15).ToString.Replace(".", ",")
                                    Eldef.VAT = 0
                                End If
                            End If
                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Eldef)
                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    Try
                        ' Columns 17 and 19 carry a net amount only: rate 0, Flaga 2, and no VAT
                        ' fields are written.
                        If (Row_Faktura(17) <> "") AndAlso Row_Faktura(17).ToString.Replace(".", ",") <> 0 Then
                            Eldef = VAT.Elementy.AddNew

                            Eldef.Stawka = 0
                            Eldef.Flaga = 2
                            Eldef.Odliczenia = 1

                            If Row_Faktura(23).Trim <> "PLN" Then
                                Eldef.Netto = Row_Faktura(17).ToString.Replace(".", ",")
                                Eldef.NettoSys = Row_Faktura(17).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.NettoSysDoVAT = Row_Faktura(17).ToString.Replace(".", ",") * KursM / KursL
                            Else
                                Eldef.Netto = Row_Faktura(17).ToString.Replace(".", ",")
                            End If
                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Eldef)
                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    Try
                        If (Row_Faktura(19) <> "") AndAlso Row_Faktura(19).ToString.Replace(".", ",") <> 0 Then
                            Eldef = VAT.Elementy.AddNew
                            Eldef.Stawka = 0
                            Eldef.Flaga = 2
                            Eldef.Odliczenia = 1
                            If Row_Faktura(23).Trim <> "PLN" Then
                                Eldef.Netto = Row_Faktura(19).ToString.Replace(".", ",")
                                Eldef.NettoSys = Row_Faktura(19).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.NettoSysDoVAT = Row_Faktura(19).ToString.Replace(".", ",") * KursM / KursL
                            Else
                                Eldef.Netto = Row_Faktura(19).ToString.Replace(".", ",")
                            End If
                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Eldef)
                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    Try
                        ' Column 29 is also net only, but with Flaga 4, the value the VatOption
                        ' setting text lists as nie podlega.
                        If (Row_Faktura(29) <> "") AndAlso Row_Faktura(29).ToString.Replace(".", ",") <> 0 Then
                            Eldef = VAT.Elementy.AddNew
                            Eldef.Stawka = 0
                            Eldef.Flaga = 4
                            Eldef.Odliczenia = 1

                            If Row_Faktura(23).Trim <> "PLN" Then
                                Eldef.Netto = Row_Faktura(29).ToString.Replace(".", ",")
                                Eldef.NettoSys = Row_Faktura(29).ToString.Replace(".", ",") * KursM / KursL
                                Eldef.NettoSysDoVAT = Row_Faktura(29).ToString.Replace(".", ",") * KursM / KursL
                            Else
                                Eldef.Netto = Row_Faktura(29).ToString.Replace(".", ",")
                            End If
                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, Eldef)
                        End If
                    Catch ex As Exception
                        Throw
                    End Try

                    ' Extra booking amounts are added only when the setting is TAK and the entry
                    ' is type 2, which the combo text Sprzedaży selects.
                    If czyImportKwotDodatkowychJPK_FA = True AndAlso VAT.Typ = 2 Then
                        Dim Dekretacje_tekst As String = Row_Faktura(26)
                        ' Column 26 must be non-blank and contain Dekretacja somewhere; otherwise
                        ' a warning is logged and the invoice still goes on to be saved.
                        If Dekretacje_tekst.Trim <> "" And InStr(Dekretacje_tekst, "Dekretacja") > 0 Then

                            Dim Rekord_dodatkowe As CDNBase.ClientCollectionClass = VAT.KwotyDodatkowe
                            Dim Dekretacje() As String
                            ' Pieces are separated by ^; each piece that contains Dekretacja is
                            ' parsed into one extra amount.
                            Dekretacje = Dekretacje_tekst.Split("^")

                            Dim Konto_Kwota As Double

                            For Each _Dekretacja As String In Dekretacje

                                If _Dekretacja.Trim <> "" And InStr(_Dekretacja, "Dekretacja") > 0 Then

                                    ' Each piece has its own Try, so a malformed piece is logged
                                    ' and the remaining pieces and the invoice itself carry on.
                                    Try

                                        ' Finds the accounting period whose open and end dates
                                        ' enclose the entry's DataDok, using the same
                                        ' year-month-day text comparison. If no period matches,
                                        ' the (0) index below throws and the piece is logged as
                                        ' failed.
                                        Dim TBL_OkresyObr_Ksiegowe() As DataRow = TBL_OkresyObr.Select(" OOb_DataOtw <= '" & Format(VAT.DataDok, "yyyy-MM-dd") & "' AND OOb_DataKoncowa >= '" & Format(VAT.DataDok, "yyyy-MM-dd") & "' ")

                                        ' Each tag value is cut out with InStr and Mid, starting
                                        ' just after the opening tag and ending before the closing
                                        ' tag. A missing closing tag makes InStr return 0, so Mid
                                        ' gets length -1 and throws, which fails this piece.
                                        Dim AccountNumber As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Dekretacja>") + Len("<ZSI_Dekretacja>"))
                                        AccountNumber = Mid(AccountNumber, 1, InStr(AccountNumber, "</ZSI_Dekretacja>") - 1).Trim.Replace(".", ",")

                                        ' The account is looked up by the period found above
                                        ' together with the account number.
                                        Dim Konto As CDNKH.Konto = JK_OPT_Sesja.CreateObject("CDN.Konta").item("Acc_OObId = " & TBL_OkresyObr_Ksiegowe(0)("OOb_OObID") & " and Acc_Numer = '" & AccountNumber.Replace("'", "''") & "'")

                                        Dim KodOddzalu As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_KodOddzalu>") + Len("<ZSI_KodOddzalu>"))
                                        ' These three values are given fixed labels so they can be
                                        ' joined into the extra amount's description.
                                        KodOddzalu = "KodOddzalu:" & Mid(KodOddzalu, 1, InStr(KodOddzalu, "</ZSI_KodOddzalu>") - 1).Trim.Replace(".", ",")

                                        Dim NumerUslugi As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_NumerUslugi>") + Len("<ZSI_NumerUslugi>"))
                                        NumerUslugi = "NumerUslugi:" & Mid(NumerUslugi, 1, InStr(NumerUslugi, "</ZSI_NumerUslugi>") - 1).Trim.Replace(".", ",")

                                        Dim NazwaUslugi As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_NazwaUslugi>") + Len("<ZSI_NazwaUslugi>"))
                                        NazwaUslugi = "NazwaUslugi:" & Mid(NazwaUslugi, 1, InStr(NazwaUslugi, "</ZSI_NazwaUslugi>") - 1).Trim.Replace(".", ",")

                                        Dim Czy_Korekta As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Czy_Korekta>") + Len("<ZSI_Czy_Korekta>"))
                                        Czy_Korekta = Mid(Czy_Korekta, 1, InStr(Czy_Korekta, "</ZSI_Czy_Korekta>") - 1).Trim

                                        Dim Cena As String
                                        Dim Ilosc As String

                                        ' Only the exact lowercase text true selects the
                                        ' correction formula; any other value, True included, uses
                                        ' price times quantity.
                                        If Czy_Korekta <> "true" Then

                                            Cena = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Cena>") + Len("<ZSI_Cena>"))
                                            Cena = Mid(Cena, 1, InStr(Cena, "</ZSI_Cena>") - 1).Trim.Replace(".", ",")

                                            Ilosc = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Ilosc>") + Len("<ZSI_Ilosc>"))
                                            Ilosc = Mid(Ilosc, 1, InStr(Ilosc, "</ZSI_Ilosc>") - 1).Trim.Replace(".", ",")

                                            ' The product is rounded to two decimals with halves
                                            ' going away from zero, so price 0,125 and quantity 1
                                            ' give 0,13.
                                            Konto_Kwota = CDbl(Math.Round(CDbl(Cena) * CDbl(Ilosc), 2, MidpointRounding.AwayFromZero))
                                        Else
                                            Cena = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Po_Kor_Cena>") + Len("<ZSI_Po_Kor_Cena>"))
                                            Cena = Mid(Cena, 1, InStr(Cena, "</ZSI_Po_Kor_Cena>") - 1).Trim.Replace(".", ",")

                                            Ilosc = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Po_Kor_Ilosc>") + Len("<ZSI_Po_Kor_Ilosc>"))
                                            Ilosc = Mid(Ilosc, 1, InStr(Ilosc, "</ZSI_Po_Kor_Ilosc>") - 1).Trim.Replace(".", ",")


                                            Dim Cena_przed_Korekta As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Przed_Kor_Cena>") + Len("<ZSI_Przed_Kor_Cena>"))
                                            Cena_przed_Korekta = Mid(Cena_przed_Korekta, 1, InStr(Cena_przed_Korekta, "</ZSI_Przed_Kor_Cena>") - 1).Trim.Replace(".", ",")

                                            Dim Ilosc_przed_Korekta As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Przed_Kor_Ilosc>") + Len("<ZSI_Przed_Kor_Ilosc>"))
                                            Ilosc_przed_Korekta = Mid(Ilosc_przed_Korekta, 1, InStr(Ilosc_przed_Korekta, "</ZSI_Przed_Kor_Ilosc>") - 1).Trim.Replace(".", ",")

                                            ' A correction amount is the difference of the two
                                            ' rounded products: after 3 × 10,00 = 30,00 and before
                                            ' 5 × 10,00 = 50,00 give -20,00.
                                            Konto_Kwota = CDbl(Math.Round(CDbl(Cena) * CDbl(Ilosc), 2, MidpointRounding.AwayFromZero)) - CDbl(Math.Round(CDbl(Cena_przed_Korekta) * CDbl(Ilosc_przed_Korekta), 2, MidpointRounding.AwayFromZero))
                                        End If

                                        ' Each valid piece becomes one extra amount on the found
                                        ' account, described as "KodOddzalu:…; NumerUslugi:…;
                                        ' NazwaUslugi:…".
                                        Dim KwotaDodatkowa As CDNRVAT.KwotaDodatkowaClass = Rekord_dodatkowe.AddNew

                                        KwotaDodatkowa.KontoMa = Konto
                                        KwotaDodatkowa.Opis = KodOddzalu & "; " & NumerUslugi & "; " & NazwaUslugi
                                        KwotaDodatkowa.Kwota = Konto_Kwota

                                    Catch ex As Exception
                                        Form_Status_Dodaj_Opis("#CBłąd generowania kwoty dodatkowej! " & ex.Message, False, "", False, False)
                                        Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Błąd generowania kwoty dodatkowej! " & ex.Message, JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_3)
                                    End Try
                                Else

                                End If
                            Next

                        Else
                            ' Logged as a warning only; the entry is still checked for duplicates
                            ' and saved.
                            Form_Status_Dodaj_Opis("#PBrak informacji o koncie księgowym, błąd generowania kwoty dodatkowej! ", False, "", False, False)
                            Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Ostrzezenie, "Brak informacji o koncie księgowym, błąd generowania kwoty dodatkowej! ", JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_3)

                        End If
                    End If
                    '####Transakcja_zwolniona_z_VAT - Oznacza zasady szczególne zgodnie z art215 PL
                    Dim Pozycja_ZWol_VAT As Boolean = False
                    ' ZWol_VAT is reused as the For Each variable, so the New ArrayList is
                    ' discarded. After Exit For it holds the first row whose column 5 equals the
                    ' document number. The flag is needed because a loop that finds nothing leaves
                    ' the last row in the variable.
                    Dim ZWol_VAT As New ArrayList
                    '#start
                    For Each ZWol_VAT In tbl_FakturyVAT7
                        If (ZWol_VAT(5) & "").ToString.Trim = VAT.Dokument.Trim Then
                            Pozycja_ZWol_VAT = True
                            Exit For
                        End If
                    Next

                    If (Pozycja_ZWol_VAT = True) Then
                        ' Column 8 of the matched row is a list of entries whose item 0 is a type
                        ' and item 1 a code. This loop adds every entry of a type other than 3
                        ' that has a non-blank code.
                        For Each KodVAT7 As Object In ZWol_VAT(8)
                            If KodVAT7(0) <> 3 Then
                                If (KodVAT7(1).ToString.Trim <> "") Then
                                    VAT.DodajKodJPKV7Bezwarunkowo(KodVAT7(1))
                                End If
                            End If

                        Next
                    End If
                    '####Transakcja_prostej_stuktury_JPK_V7
                    Dim Pozycja_V7 As Boolean = False
                    Dim V7 As New ArrayList
                    '#start
                    For Each V7 In tbl_FakturyVAT7
                        If (V7(5) & "").ToString.Trim = VAT.Dokument.Trim Then
                            Pozycja_V7 = True
                            Exit For
                        End If
                    Next

                    If (Pozycja_V7 = True) Then
                        Dim items_v7 As ArrayList = V7(8)
                        If (items_v7.Count > 0) Then
                            ' Every type-3 entry is added here, wherever it stands in the list.
                            For Each Kod_v7 As Object In items_v7
                                If (Kod_v7(0) = 3) Then
                                    Dim Kodv7 As String = ""
                                    ' Appending "" turns a null code into an empty string. Unlike
                                    ' the loop above, blank codes are not filtered out here.
                                    Kodv7 = Kod_v7(1) & ""
                                    VAT.DodajKodJPKV7Bezwarunkowo(Kodv7)
                                End If
                            Next
                        End If
                    End If

                    ' Item 0 of each payment row is a document number, item 1 a due date and item
                    ' 2 a payment form name.
                    If tbl_FakturyPlatnosci.Count > 0 Then
                        For Each Faktura_Platnosci As Object() In tbl_FakturyPlatnosci
                            ' Matching ignores letter case and surrounding spaces, and only the
                            ' first matching row is applied.
                            If VAT.Dokument.Trim.ToUpper = Faktura_Platnosci(0).Trim.ToUpper Then
                                VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Faktura_Platnosci(2).Trim.Replace("'", "''") & "'")
                                VAT.Termin = Faktura_Platnosci(1)
                                Exit For
                            End If
                        Next
                    End If

                    If (Not IsNothing(Row_Faktura(31).ToString.Trim)) Then
                        If Row_Faktura(31).ToString.Trim <> "" Then
                            ' Column 31, when non-blank, becomes the KSeF number of the entry.
                            VAT.NrKSeF = (Row_Faktura(31).ToString.Trim & "").Trim
                        End If
                    End If

                    If (Not IsNothing(Row_Faktura(32).ToString.Trim)) Then
                        ' Column 32 is copied unless its formatted value equals 0001-01-01.
                        If Format(Row_Faktura(32).ToString.Trim, "yyyy-MM-dd") <> "0001-01-01" Then
                            VAT.KSeFDataPrzyjecia = Row_Faktura(32).ToString.Trim
                        End If
                    End If

                    ' An empty result means no duplicate was found. Otherwise the entry is never
                    ' saved, and the result text naming the clashing documents is logged.
                    Dim czy_duplikat As String = VAT.SprawdzDuplikatVATEx(0)
                    If czy_duplikat = "" Then
                        JK_OPT_Sesja.Save()
                        ' Marks the most recent tree node as a success rather than adding a new
                        ' one.
                        Form_StatusTree_Opis_Zmien(JK_TreeView._TN_Status.Info, Nothing, JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Sukces, False, JK_Funkcje_Graficzne._Tlo.Brak)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & czy_duplikat, False, "", False, False)
                        Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Błąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & czy_duplikat, JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_3)
                    End If


                Catch ex As Exception
                    ' With an inner exception both messages are logged and the existing tree node
                    ' is switched to an error; otherwise a new error node is added.
                    If Not IsNothing(ex.InnerException) Then
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                        Form_StatusTree_Opis_Zmien(JK_TreeView._TN_Status.Error, Nothing, JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message, False, "", False, False)
                        Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Błąd generowania zapisu VAT! " & vbCrLf & ex.Message, JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_3)
                    End If
                End Try

                ' The licence state is read again on every pass. Because LS counts failed rows
                ' too, a demo run stops after ten rows attempted, not ten saved.
                demo = Module_JK_Licencja._Czy_Wersja_Demo
                If LS >= 10 And demo = True Then
                    Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!", False, "", False, False)
                    Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Liczba dokumentów do przeniesienia: " & liczba_faktur, JK_TreeView._TN_Poziom.Poziom_1, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_1)
                    Exit For
                End If
                ' Lets the user stop the import between rows; the current row has already been
                ' finished or logged by then.
                If Module_JK_Funkcje.Czy_Bylo_ESC("Czy przerwać operację importu?") = True Then Exit For

            Next
            ' The single logout runs after the loop ends, whether every row was processed or the
            ' loop was left early.
            JK_Module_Optima.Wylogowanie(Nothing, False)
            My.Application.DoEvents()
        End If
        ' Runs even when there were no rows to import.
        TSL_Status.Visible = True
        TSL_Status.Text = "Koniec generowania."
    End Sub



End Class
