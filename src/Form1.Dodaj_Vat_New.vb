' Turns each parsed VAT document in _DokumentyVAT into a saved VAT register record. For each
' document it opens a fresh session, finds or creates the counterparty, and copies dates,
' currency, payment terms and line items. It can add extra amounts parsed from tag-delimited
' posting text, and it attaches JPK_V7 codes and payment or KSeF data looked up by document number
' in the shared lists tbl_FakturyVAT7 and tbl_FakturyPlatnosci. A record is saved only when the
' duplicate check returns an empty string. Progress goes to the status text, the status tree and
' the status strip, and a failing document is logged without stopping the loop.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_JK_Dialogi
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Excel_CP
Imports System.IO.Path
Imports JK_Bibliotekax_4.Properties
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.SqlClient.SqlDataAdapter
Imports CDNRVAT

Imports System.ServiceProcess


Partial Public Class Form1
    Inherits Form_Pusta


    ''' <summary>
    ''' Needs the shared state filled beforehand: _DokumentyVAT, tbl_FakturyVAT7,
    ''' tbl_FakturyPlatnosci, JK_OPT_Login and the Data_Wystawienie_z_Pola_P6 flag. It reports and
    ''' saves one document at a time, then logs out once after the loop.
    ''' </summary>
    Sub Dodaj_Vat_New()
        ' True only when the stored answer, trimmed and upper-cased, is exactly "TAK". It enables
        ' the extra-amounts block, which also requires the sales register.
        Dim czy_dodatkowe As Boolean = JK_Rejestry.Rejestr_Odczytaj("Czy plik JPK_FA zawiera informacje o kwotach dodatkowych?", False).ToString.Trim.ToUpper = "TAK"
        ' Loaded once for all documents. Dates are formatted as yyyy-MM-dd strings so the
        ' DataTable.Select filter below can compare them as text and find the period that covers a
        ' document date.
        Dim dt_OO As DataTable = Tabela_Select("OOb_OObID, format(OOb_DataOtw,'yyyy-MM-dd') as OOb_DataOtw, format( OOb_DataKoncowa,'yyyy-MM-dd') as OOb_DataKoncowa", "CDN.OkresyObrach", "")

        Dim czy_liczyc_x_ilosc As Boolean
        ' Any setting other than "NETTO X STAWKA VAT" makes this True, and then each element's VAT
        ' is recomputed as Brutto minus Netto.
        czy_liczyc_x_ilosc = JK_Rejestry.Rejestr_Odczytaj("Jak liczyć VAT na pozycji?", False).ToString.Trim.ToUpper <> "NETTO X STAWKA VAT"

        ' klientEX becomes True only when a row exists and its Fir_Wartosc equals "1". In that
        ' case a document without a NIP gets a newly created counterparty instead of the undefined
        ' one.
        Dim dt_Firma As DataTable = Module_JK_Tabele.Tabela_Select("Fir_Wartosc", "CDN.Firma", "(Fir_Numer = 2177)")
        Dim klientEX As Boolean = False
        If dt_Firma.Rows.Count > 0 Then
            If dt_Firma.Rows(0)("Fir_Wartosc") = "1" Then
                klientEX = True
            End If
        End If
        ' liczba_faktur is kept outside this method and feeds the "(n z total)" progress texts.
        liczba_faktur = _DokumentyVAT.Dokumenty_VAT.Count
        Dim licznik_dok As Integer = 0

        If _DokumentyVAT.Dokumenty_VAT.Count > 0 Then
            Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & liczba_faktur)
            Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Info, "Liczba dokumentów do przeniesienia: " & liczba_faktur, JK_TreeView._TN_Poziom.Poziom_1, -1, JK_Funkcje_Graficzne._TN_Image.Lista, False, JK_Funkcje_Graficzne._Tlo.Brak, JK_TreeView._TN_Poziom.Poziom_1)
            ' Only a notice; the ten-document cap itself is enforced at the end of each iteration.
            If demo Then
                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.")
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Liczba dokumentów do przeniesienia: " & liczba_faktur, JK_TreeView._TN_Poziom.Poziom_1, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_1)
            End If
            ' Each document is processed inside its own Try, so an exception is logged and the
            ' loop continues with the next document.
            For Each FA_VAT In _DokumentyVAT.Dokumenty_VAT
                licznik_dok += 1
                Form_Status_Dodaj_Opis("Generuję zapisy vat dla kontrahenta: " & FA_VAT.Podmiot.Nip_Pelny.Trim & vbNewLine &
                                       FA_VAT.Podmiot.Nazwa.Trim & vbNewLine & "Dokument: " & FA_VAT.NrDokumentu.Trim)
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Info, "(" & licznik_dok & " z " & liczba_faktur & ") Generuję zapisy vat dla kontrahenta: " & FA_VAT.Podmiot.Nip_Pelny.Trim & vbNewLine &
                                       FA_VAT.Podmiot.Nazwa.Trim & vbNewLine & "Dokument: " & FA_VAT.NrDokumentu.Trim, JK_TreeView._TN_Poziom.Poziom_1, -1, JK_Funkcje_Graficzne._TN_Image.Info, False, JK_Funkcje_Graficzne._Tlo.Brak, JK_TreeView._TN_Poziom.Poziom_1)
                TSL_Status.Text = "(" & licznik_dok & " z " & liczba_faktur & ") Generuję zapisy dla: " & FA_VAT.Podmiot.Nip_Pelny.Trim & vbNewLine &
                                      "Dokument: " & FA_VAT.NrDokumentu.Trim
                ' Lets the form repaint the progress texts and makes the ESC check at the end of
                ' the iteration responsive.
                My.Application.DoEvents()
                Try
                    ' A new session for every document. Everything created below belongs to it and
                    ' is committed only by Save. After a failure the session is simply replaced on
                    ' the next pass.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession
                    Dim VAT As VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                    Dim knt As New CDNHeal.Kontrahent
                    Try
                        ' With a country prefix present, the lookup uses the full NIP, otherwise
                        ' the bare NIP. Single quotes are doubled so the filter literal stays
                        ' valid. If anything in this block throws, the catch creates the
                        ' counterparty through Dodaj_KNT_New.
                        If Not FA_VAT.Podmiot.Nip_Pelny.Trim = "" Then
                            If FA_VAT.Podmiot.Nip_Kraj.Trim <> "" Then
                                knt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_NipPelny = '" & FA_VAT.Podmiot.Nip_Pelny.Trim.Replace("'", "''") & "'")
                            Else
                                knt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip = '" & FA_VAT.Podmiot.Nip.Trim.Replace("'", "''") & "'")
                            End If
                        Else
                            ' A document with no NIP gets a new counterparty only for klientEX;
                            ' otherwise Uzyj_KNT_Nieokreslony_New supplies the counterparty.
                            If klientEX Then
                                knt = Dodaj_KNT_New(FA_VAT.Podmiot, klientEX, FA_VAT.Waluta)
                            Else
                                knt = Uzyj_KNT_Nieokreslony_New(knt, FA_VAT.Podmiot)
                            End If
                        End If
                    Catch ex As Exception
                        knt = Dodaj_KNT_New(FA_VAT.Podmiot, klientEX, FA_VAT.Waluta)
                    End Try
                    VAT.Podmiot = knt
                    ' NipE is copied only when it is longer than five characters; shorter values
                    ' leave the record's NipE as it is.
                    If knt.NipE.Length > 5 Then VAT.NipE = knt.NipE
                    ' Applies to a foreign counterparty without NipE: its country is non-empty and
                    ' is neither "PL" nor "POLSKA" in any letter case. When JK_Oddaj_Kraj_ISO
                    ' returns a code, it becomes both the OSS country and the NIP country, and
                    ' Export is set to 10.
                    If VAT.NipE.ToString.Trim = "" And
                       Not knt.Adres.Kraj.ToString.Trim = "" And
                       Not knt.Adres.Kraj.ToString.Trim.ToUpper = "PL" And Not knt.Adres.Kraj.ToString.Trim.ToUpper = "POLSKA" Then

                        If JK_NIP.JK_Oddaj_Kraj_ISO(knt.Adres.Kraj.Trim.ToUpper).Trim <> "" Then
                            VAT.KodKrajuOSS = JK_NIP.JK_Oddaj_Kraj_ISO(knt.Adres.Kraj.Trim.ToUpper)
                            VAT.KntNumerNIP.NIPKraj = VAT.KodKrajuOSS
                            VAT.Export = 10
                        Else
                            oo()
                        End If
                    End If

                    VAT.JPK_FA = 1
                    VAT.Dokument = FA_VAT.NrDokumentu
                    ' The text "Sprzedaży" gives Typ 2 and register "SPRZEDAŻ"; any other text
                    ' gives Typ 1 and "ZAKUP". The date branch below, however, treats only the
                    ' exact text "Zakupu" as purchase.
                    VAT.Typ = IIf(ComboBox_ImportDoRejestru.Text = "Sprzedaży", 2, 1)
                    VAT.Rejestr = IIf(ComboBox_ImportDoRejestru.Text = "Sprzedaży", "SPRZEDAŻ", "ZAKUP")
                    Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & VAT.Rejestr)
                    ' The currency is looked up by its symbol and used both as the document
                    ' currency and the VAT currency before amounts are recalculated.
                    Dim walutaDok As CDNHeal.Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & FA_VAT.Waluta.Trim.Replace("'", "''") & "'")
                    VAT.Waluta = walutaDok
                    VAT.WalutaDoVAT = walutaDok
                    VAT.PrzeliczPoZmianieWaluty("FormaPlatnosci")
                    ' The issue date becomes the entry date. For purchases the obligation and
                    ' deduction dates follow it as well.
                    VAT.DataZap = FA_VAT.DataWystawienia
                    If ComboBox_ImportDoRejestru.Text = "Zakupu" Then
                        VAT.DataOpe = FA_VAT.DataOperacji
                        ' When Data_Wystawienie_z_Pola_P6 is False, the issue date is the entry
                        ' date (the document's issue date); when True, it is the operation date.
                        If Data_Wystawienie_z_Pola_P6 = False Then
                            VAT.DataWys = VAT.DataZap
                        Else
                            VAT.DataWys = VAT.DataOpe
                        End If
                        VAT.DataObowiazkuPodatkowego = VAT.DataZap
                        VAT.DataPrawaOdliczenia = VAT.DataZap
                    Else
                        VAT.DataOpe = FA_VAT.DataOperacji
                        VAT.DataWys = FA_VAT.DataWystawienia
                    End If
                    ' A default payment form, which a matching row in tbl_FakturyPlatnosci
                    ' replaces further down.
                    VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")
                    Dim Kurs_typy As Object = JK_OPT_Sesja.CreateObject("CDN.TypyKursowWalut").item("Wku_WkuID = 1")
                    ' A missing KorektaDo is stored as an empty string. An exception while setting
                    ' the correction fields does not stop the document.
                    Try
                        VAT.Korekta = FA_VAT.Korekta
                        VAT.KorektaDo = If(FA_VAT.KorektaDo, "")
                    Catch ex2 As Exception
                        oo()
                    End Try
                    ' DateTime's default value formats as 0001-01-01, so an unset due date is
                    ' skipped and the record keeps its own.
                    If Not Format(FA_VAT.Termin, "yyyy-MM-dd") = "0001-01-01" Then VAT.Termin = FA_VAT.Termin
                    Try
                        ' With no positions the record is still saved, with zero value, after a
                        ' logged warning.
                        If Not IsNothing(FA_VAT.Pozycje) Then
                            For Each pozycjaVAT In FA_VAT.Pozycje
                                Dim element As VATElement = VAT.Elementy.AddNew()
                                element.Stawka = pozycjaVAT.StawkaVAT
                                element.Flaga = pozycjaVAT.StawkaVAT_Flaga
                                element.Odliczenia = 1
                                element.Netto = pozycjaVAT.Netto_Wal
                                ' Brutto is taken from the source only when net is zero and gross
                                ' is not. For example, Netto 0 and Brutto 123 give element.Brutto
                                ' 123.
                                Dim wnet As Boolean? = pozycjaVAT.Netto_Wal = 0
                                Dim wbrut As Boolean? = pozycjaVAT.Brutto_Wal <> 0
                                If (wnet And wbrut) Then element.Brutto = pozycjaVAT.Brutto_Wal
                                ' For example, Netto 100 and Brutto 123 give VAT 23. With the
                                ' "NETTO X STAWKA VAT" setting this line is skipped.
                                If czy_liczyc_x_ilosc Then element.VAT = element.Brutto - element.Netto
                                ' Called once per element, with the document number and the
                                ' element just filled.
                                platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, element)
                            Next
                        Else
                            Form_Status_Dodaj_Opis("#CBrak rozpoznanych pozycji dokumentu " & VAT.Dokument & ", dokument zostanie zapisany z wartością 0 (ZERO)!")
                            Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Brak rozpoznanych pozycji dokumentu " & VAT.Dokument & ", dokument zostanie zapisany z wartością 0 (ZERO)!", JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_3)
                        End If
                    Catch ex As Exception
                        ' A position that fails fails the whole document, which is then not saved.
                        Throw
                    End Try
                    oo()

                    ' Extra amounts are added only when the setting is on, the record is in the
                    ' sales register (Typ 2) and the document has a non-empty KwotyDodatkowe
                    ' array.
                    If czy_dodatkowe Then
                        If VAT.Typ = 2 Then
                            If Not IsNothing(FA_VAT.KwotyDodatkowe) Then
                                If FA_VAT.KwotyDodatkowe.Length > 0 Then
                                    For Each kwota_dodatkowa_class In FA_VAT.KwotyDodatkowe
                                        Dim Dekretacje_tekst As String = kwota_dodatkowa_class.Dekretacja_Tekst
                                        ' Text without the word "Dekretacja" is logged as a
                                        ' missing account and produces no amounts.
                                        If Dekretacje_tekst.Trim <> "" And InStr(Dekretacje_tekst, "Dekretacja") > 0 Then
                                            Dim tablica_kwot_dodatkowych As CDNBase.ClientCollectionClass
                                            tablica_kwot_dodatkowych = VAT.KwotyDodatkowe
                                            ' Segments separated by "^" are handled independently.
                                            ' Each has its own Try, so a malformed segment is
                                            ' logged and the remaining ones are still added.
                                            Dim Dekretacje() As String = Dekretacje_tekst.Split("^")
                                            For Each _Dekretacja In Dekretacje
                                                If _Dekretacja.Trim <> "" And InStr(_Dekretacja, "Dekretacja") > 0 Then
                                                    Try
                                                        ' Finds the period whose open and end dates enclose
                                                        ' the document date. If none matches, datarows(0)
                                                        ' below throws and the segment is logged as an
                                                        ' error.
                                                        Dim datarows As DataRow() = dt_OO.Select(" OOb_DataOtw <= '" & Format(VAT.DataDok, "yyyy-MM-dd") & "' AND OOb_DataKoncowa >= '" & Format(VAT.DataDok, "yyyy-MM-dd") & "' ")
                                                        ' Tag values are cut with Mid from just after the
                                                        ' opening tag up to the closing tag. A missing
                                                        ' closing tag gives InStr 0, and therefore a
                                                        ' negative length, which throws into this segment's
                                                        ' catch.
                                                        Dim czy_korekta As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Czy_Korekta>") + Len("<ZSI_Czy_Korekta>"))
                                                        czy_korekta = Mid(czy_korekta, 1, InStr(czy_korekta, "</ZSI_Czy_Korekta>") - 1).Trim
                                                        Dim wartosc_kwoty_dodatkowej As Double
                                                        ' The comparison is case-sensitive: only the exact
                                                        ' text "true" selects the correction branch.
                                                        If czy_korekta <> "true" Then
                                                            'faktura zwykła
                                                            Dim cena As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Cena>") + Len("<ZSI_Cena>"))
                                                            ' Dots become commas so CDbl parses the number under
                                                            ' a comma-decimal culture.
                                                            cena = Mid(cena, 1, InStr(cena, "</ZSI_Cena>") - 1).Trim.Replace(".", ",")
                                                            Dim ilosc As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Ilosc>") + Len("<ZSI_Ilosc>"))
                                                            ilosc = Mid(ilosc, 1, InStr(ilosc, "</ZSI_Ilosc>") - 1).Trim.Replace(".", ",")

                                                            ' For example, cena "12.50" and ilosc "3" give
                                                            ' 37.50. AwayFromZero rounds 0.125 to 0.13.
                                                            wartosc_kwoty_dodatkowej = Math.Round(CDbl(cena) * CDbl(ilosc), 2, MidpointRounding.AwayFromZero)
                                                        Else
                                                            'zaimportuj korektę 
                                                            Dim cena As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Po_Kor_Cena>") + Len("<ZSI_Po_Kor_Cena>"))
                                                            cena = Mid(cena, 1, InStr(cena, "</ZSI_Po_Kor_Cena>") - 1).Trim.Replace(".", ",")
                                                            Dim ilosc As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Po_Kor_Ilosc>") + Len("<ZSI_Po_Kor_Ilosc>"))
                                                            ilosc = Mid(ilosc, 1, InStr(ilosc, "</ZSI_Po_Kor_Ilosc>") - 1).Trim.Replace(".", ",")

                                                            Dim cena_przed_kor As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Przed_Kor_Cena>") + Len("<ZSI_Przed_Kor_Cena>"))
                                                            cena_przed_kor = Mid(cena_przed_kor, 1, InStr(cena_przed_kor, "</ZSI_Przed_Kor_Cena>") - 1).Trim.Replace(".", ",")
                                                            Dim ilosc_przed_kor As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Przed_Kor_Ilosc>") + Len("<ZSI_Przed_Kor_Ilosc>"))
                                                            ilosc_przed_kor = Mid(ilosc_przed_kor, 1, InStr(ilosc_przed_kor, "</ZSI_Przed_Kor_Ilosc>") - 1).Trim.Replace(".", ",")
                                                            ' A correction stores the difference between the
                                                            ' after-correction and before-correction values. For
                                                            ' example, 10×2 minus 10×3 gives -10.
                                                            wartosc_kwoty_dodatkowej = Math.Round(CDbl(cena) * CDbl(ilosc), 2, MidpointRounding.AwayFromZero) - Math.Round(CDbl(cena_przed_kor) * CDbl(ilosc_przed_kor), 2, MidpointRounding.AwayFromZero)
                                                        End If

                                                        Dim konto_ks As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_Dekretacja>") + Len("<ZSI_Dekretacja>"))
                                                        ' The same dot-to-comma replacement is applied here,
                                                        ' so the account lookup uses the number exactly as
                                                        ' it results.
                                                        konto_ks = Mid(konto_ks, 1, InStr(konto_ks, "</ZSI_Dekretacja>") - 1).Trim.Replace(".", ",")

                                                        ' The account is searched within the period ID found
                                                        ' above, matching the account number text.
                                                        Dim konto As Object = JK_OPT_Sesja.CreateObject("CDN.Konta").item("Acc_OObId = " & datarows(0).Item("OOb_OObID") & " and Acc_Numer = '" & konto_ks.Replace("'", "''") & "'")

                                                        ' The description takes the form "KodOddzalu:x;
                                                        ' NumerUslugi:y; NazwaUslugi:z", using the tag name
                                                        ' exactly as spelled in the source text.
                                                        Dim KodOddzialu As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_KodOddzalu>") + Len("<ZSI_KodOddzalu>"))
                                                        Dim opis As String = "KodOddzalu:" & Mid(KodOddzialu, 1, InStr(KodOddzialu, "</ZSI_KodOddzalu>") - 1).Trim.Replace(".", ",")

                                                        Dim NumerUslugi As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_NumerUslugi>") + Len("<ZSI_NumerUslugi>"))
                                                        opis = opis & "; " & "NumerUslugi:" & Mid(NumerUslugi, 1, InStr(NumerUslugi, "</ZSI_NumerUslugi>") - 1).Trim.Replace(".", ",")

                                                        Dim NazwaUslugi As String = Mid(_Dekretacja, InStr(_Dekretacja, "<ZSI_NazwaUslugi>") + Len("<ZSI_NazwaUslugi>"))
                                                        opis = opis & "; " & "NazwaUslugi:" & Mid(NazwaUslugi, 1, InStr(NazwaUslugi, "</ZSI_NazwaUslugi>") - 1).Trim.Replace(".", ",")

                                                        Dim kwota_dodatkowa As KwotaDodatkowaClass
                                                        ' Each segment that parses without error adds one
                                                        ' new entry to the record's KwotyDodatkowe
                                                        ' collection, assigned to KontoMa.
                                                        kwota_dodatkowa = tablica_kwot_dodatkowych.AddNew
                                                        kwota_dodatkowa.KontoMa = konto
                                                        kwota_dodatkowa.Opis = opis
                                                        kwota_dodatkowa.Kwota = wartosc_kwoty_dodatkowej
                                                    Catch ex As Exception
                                                        Form_Status_Dodaj_Opis("#CBłąd generowania kwoty dodatkowej! " & ex.Message)
                                                        Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Błąd generowania kwoty dodatkowej! " & ex.Message, JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_3)
                                                    End Try
                                                Else

                                                End If
                                            Next
                                        Else
                                            Form_Status_Dodaj_Opis("#PBrak informacji o koncie księgowym, błąd generowania kwoty dodatkowej! ")
                                            Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Ostrzezenie, "Brak informacji o koncie księgowym, błąd generowania kwoty dodatkowej! ", JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_3)
                                        End If
                                    Next
                                End If
                            End If

                        End If
                    End If
                    ' Searches for the row whose item 5 matches the document number. Item 8 holds
                    ' the code list, each code with its type at index 0 and its text at index 1.
                    ' This first pass adds every non-blank code except type 3, so type-3 codes
                    ' always end up after the others.
                    Dim Kod_w_srodku As Boolean = False
                    Dim zapis_z_tabeli_kody7 As New ArrayList
                    For Each zapis_z_tabeli_kody7 In (tbl_FakturyVAT7)
                        If (zapis_z_tabeli_kody7.Item(5) & "").ToString.Trim = VAT.Dokument.Trim Then
                            Kod_w_srodku = True
                            Exit For
                        End If
                    Next
                    If (Kod_w_srodku) Then
                        For Each kod7 In zapis_z_tabeli_kody7.Item(8)
                            If kod7(0) <> 3 Then
                                If Not kod7(1).ToString.Trim = "" Then
                                    VAT.DodajKodJPKV7Bezwarunkowo(kod7(1))
                                End If
                            End If
                        Next
                    End If
                    ' The same search repeated for the second pass. When no row matches, the flag
                    ' stays False and no codes are added.
                    Dim kod_w_srodku8 As Boolean = False
                    Dim zapis_z_tabeli_kody8 As New ArrayList
                    For Each zapis_z_tabeli_kody8 In (tbl_FakturyVAT7)
                        If (zapis_z_tabeli_kody8.Item(5) & "").ToString.Trim = VAT.Dokument.Trim Then
                            kod_w_srodku8 = True
                            Exit For
                        End If
                    Next
                    If kod_w_srodku8 Then
                        Dim kody_JPK_V7 As ArrayList = zapis_z_tabeli_kody8.Item(8)
                        If kody_JPK_V7.Count > 0 Then
                            ' Every type-3 code is added, wherever it stands in the code list.
                            For Each kod3 In kody_JPK_V7
                                If kod3(0) = 3 Then
                                    Dim Kodv7 As String = ""
                                    Kodv7 = (kod3(1) & "").ToString
                                    VAT.DodajKodJPKV7Bezwarunkowo(Kodv7)
                                End If
                            Next
                        End If
                    End If

                    ' The first row whose first field matches the document number, ignoring case
                    ' and spaces, supplies the payment form name (field 2) and the due date (field
                    ' 1). Both override the defaults set earlier.
                    If tbl_FakturyPlatnosci.Count > 0 Then
                        For Each Faktura_Platnosci As Object() In tbl_FakturyPlatnosci
                            If VAT.Dokument.Trim.ToUpper = Faktura_Platnosci(0).Trim.ToUpper Then
                                VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Faktura_Platnosci(2).Trim.Replace("'", "''") & "'")
                                VAT.Termin = Faktura_Platnosci(1)
                                Exit For
                            End If
                        Next
                    End If
                    ' The KSeF number from field 5 of the first matching row. A non-blank
                    ' Numer_KSeF on the document itself overwrites it just after.
                    If tbl_FakturyPlatnosci.Count > 0 Then
                        For Each Faktura_Platnosci As Object() In tbl_FakturyPlatnosci
                            If VAT.Dokument.Trim.ToUpper = Faktura_Platnosci(0).Trim.ToUpper Then
                                VAT.NrKSeF = ("" & Faktura_Platnosci(5)).Trim
                                Exit For
                            End If
                        Next
                    End If
                    '20250320 JPK_Czesc_1_0

                    'KSeFNrReferencyjny_2
                    If Not IsNothing(FA_VAT.Numer_KSeF) AndAlso (Not FA_VAT.Numer_KSeF.Trim = "") Then VAT.NrKSeF = If(FA_VAT.Numer_KSeF, "").Trim

                    'data fizycznego dołączenia dokumentu do repozytorium 2025-03-20T09:37:20.986+01:00
                    If Not IsNothing(FA_VAT.Data_Repozytorium) AndAlso Not Format(FA_VAT.Data_Repozytorium, "yyyy-MM-dd") = "0001-01-01" Then VAT.KSeFDataPrzyjecia = FA_VAT.Data_Repozytorium
                    ' An empty result means no duplicate was found. Otherwise the text names the
                    ' conflicting documents, and the session is left unsaved.
                    Dim czy_duplikat As String = VAT.SprawdzDuplikatVATEx(0)
                    If czy_duplikat = "" Then
                        ' Commits the record, its elements, extra amounts and codes in one save.
                        JK_OPT_Sesja.Save()
                        Form_StatusTree_Opis_Zmien(JK_TreeView._TN_Status.Info, Nothing, JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Sukces, False, JK_Funkcje_Graficzne._Tlo.Brak)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & czy_duplikat)
                        Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Błąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & czy_duplikat, JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_3)
                    End If
                Catch ex As Exception
                    ' When an inner exception exists, its message is appended and the current tree
                    ' node is changed; otherwise a new error node is added.
                    If Not IsNothing(ex.InnerException) Then
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message)
                        Form_StatusTree_Opis_Zmien(JK_TreeView._TN_Status.Error, Nothing, JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message)
                        Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Błąd generowania zapisu VAT! " & vbNewLine & ex.Message, JK_TreeView._TN_Poziom.Poziom_3, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_3)
                    End If
                End Try
                ' The demo state is re-read on every pass. The counter includes failed documents,
                ' so the loop stops right after the tenth attempt.
                demo = Module_JK_Licencja._Czy_Wersja_Demo
                If licznik_dok >= 10 And demo Then
                    Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!")
                    Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status.Error, "Liczba dokumentów do przeniesienia: " & liczba_faktur, JK_TreeView._TN_Poziom.Poziom_1, -1, JK_Funkcje_Graficzne._TN_Image.Uwaga, False, JK_Funkcje_Graficzne._Tlo.Wyroznione, JK_TreeView._TN_Poziom.Poziom_1)
                    Exit For
                End If
                ' Lets the user stop the import after any document; documents already saved stay
                ' saved.
                If Czy_Bylo_ESC("Czy przerwać operację importu?") Then
                    Exit For
                End If
            Next
            ' Runs once after the loop, and only when there were documents to process.
            Wylogowanie()
            My.Application.DoEvents()
        End If
        ' Runs in every case, including when there were no documents at all.
        TSL_Status.Visible = True
        TSL_Status.Text = "Koniec generowania."

    End Sub


End Class
