' Moves every document in _DokumentyVAT into a VAT register through CDN session objects, one
' document at a time. For each document it resolves the contractor, fills the header (register,
' currency, dates, payment), adds one VAT element per line, optionally builds additional amounts
' from tagged text, copies JPK codes found for the same number in tbl_FakturyVAT7, takes payment
' and KSeF data from tbl_FakturyPlatnosci and the document, then saves only if the duplicate check
' returns empty text. The method reads the shared fields _DokumentyVAT, tbl_FakturyVAT7,
' tbl_FakturyPlatnosci, JK_OPT_Login and demo, so they must be set before the call. An error on
' one document is logged to the status list and tree, and the loop goes on to the next document.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestr_Optivat
Imports JK_Bibliotekax_4.JK_TreeView
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.Module_Form_StatusTree

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta


#Region "Pobór danych z pliku xml"
#End Region '---------------------------------------------------------------------------------------------------


#Region "Dodawanie kontrahenta do Komfort/Start"
#End Region


#Region "Dodawanie kontrahenta do Optima - Optivat 7"
#End Region


#Region "Dodawanie zapisów na liście Faktury_vat"



#End Region

#Region "Sprawdzenie duplikacji dla Optivat 7"
    'Optivat 7
#End Region

#Region "Dodawanie pól na liście, odczyt interfejsu dokumnety--------------------------------------------------------"


#End Region


    ''' <summary>
    ''' Each document gets a fresh session from JK_OPT_Login, and JK_OPT_Sesja.Save is called only
    ''' after the duplicate check passes. Logout happens once, after the loop, and only when there
    ''' was at least one document.
    ''' </summary>
    Public Sub Dodaj_Vat_New() 'To jest dla Optivat 7
        ' True only when the stored answer, trimmed and upper-cased, equals TAK. The default False
        ' becomes the text "False", so a missing setting turns the additional amounts off.
        Dim Dodawac_Kwoty_Dodatkowe As Boolean = (JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Czy plik JPK_FA zawiera informacje o kwotach dodatkowych?", False).ToString.Trim.ToUpper = "TAK")
        ' The dates are formatted as yyyy-MM-dd strings, so the later DataTable.Select can compare
        ' them as text and still get chronological order.
        Dim Dane_OkresyObrach_DT As DataTable = Tabela_Select("OOb_OObID, format(OOb_DataOtw,'yyyy-MM-dd') as OOb_DataOtw, format( OOb_DataKoncowa,'yyyy-MM-dd') as OOb_DataKoncowa", "CDN.OkresyObrach", "", "", False, 0)
        ' The contractor flag is set only when this Firma row exists and its value is exactly "1".
        ' It decides what happens below to documents without a NIP.
        Dim tbl_Firma As DataTable = Tabela_Select("Fir_Wartosc", "CDN.Firma", "(Fir_Numer = 2177)", "", False, 0)
        Dim Kontrahent_Waarzwa As Boolean = False
        If tbl_Firma.Rows.Count > 0 Then
            If tbl_Firma.Rows(0)("Fir_Wartosc") = "1" Then Kontrahent_Waarzwa = True
        End If
        ' liczba_faktur is a field, not a local, and is used as the total in the "(n z total)"
        ' progress texts.
        liczba_faktur = _DokumentyVAT.Dokumenty_VAT.Count
        Dim nr_faktury As Integer = 0

        ' With an empty collection nothing is logged in and nothing is logged out. Only the final
        ' status text is shown.
        If _DokumentyVAT.Dokumenty_VAT.Count > 0 Then
            Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & liczba_faktur, False, "", False, False)
            Form_StatusTree_Opis_AddNew(_TN_Status.Information, "Liczba dokumentów do przeniesienia: " & liczba_faktur, _TN_Poziom.Glowny, -1, _TN_Image.Type_szyld_32_16_Dokumenty, False, _Tlo.Brak, _TN_Poziom.Glowny)
            ' This warning uses whatever demo held before the call. The field is refreshed from
            ' _Czy_Wersja_Demo only at the end of each loop pass.
            If demo Then
                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)
                Form_StatusTree_Opis_AddNew(_TN_Status.Error, "Liczba dokumentów do przeniesienia: " & liczba_faktur, _TN_Poziom.Glowny, -1, _TN_Image.Type_szyld_32_16_Error, False, _Tlo.Czerwone, _TN_Poziom.Glowny)
            End If

            For Each JK_Faktura_VAT As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class In _DokumentyVAT.Dokumenty_VAT

                ' nr_faktury counts documents attempted, including failed ones, and the demo limit
                ' below is checked against it.
                nr_faktury += 1

                Form_Status_Dodaj_Opis("Generuję zapisy vat dla kontrahenta: " & JK_Faktura_VAT.Podmiot.Nip_Pelny.Trim() & vbCrLf & JK_Faktura_VAT.Podmiot.Nazwa.Trim & vbCrLf & "Dokument: " & JK_Faktura_VAT.NrDokumentu.Trim, False, "", False, False)
                Form_StatusTree_Opis_AddNew(_TN_Status.Information, "(" & nr_faktury & " z " & liczba_faktur & ") Generuję zapisy vat dla kontrahenta: " & JK_Faktura_VAT.Podmiot.Nip_Pelny.Trim() & vbCrLf & JK_Faktura_VAT.Podmiot.Nazwa.Trim & vbCrLf & "Dokument: " & JK_Faktura_VAT.NrDokumentu.Trim, _TN_Poziom.Glowny, -1, _TN_Image.Type_szyld_32_16_Info, False, _Tlo.Brak, _TN_Poziom.Glowny)

                TSL_Status.Text = "(" & nr_faktury & " z " & liczba_faktur & ") Generuję zapisy dla: " & JK_Faktura_VAT.Podmiot.Nip_Pelny.Trim() & vbCrLf & "Dokument: " & JK_Faktura_VAT.NrDokumentu.Trim

                ' Lets the form repaint the status texts set just above before the COM calls block
                ' the UI thread.
                Application.DoEvents()

                Try
                    ' Overwrites the shared session field, so anything outside this method that
                    ' uses JK_OPT_Sesja afterwards sees the last document's session.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession

                    Dim VAT As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew()
                    ' This placeholder instance is used only as the argument to
                    ' Uzyj_KNT_Nieokreslony_New. Every other branch replaces it.
                    Dim Kontrahent As CDNHeal.Kontrahent = New CDNHeal.KontrahentClass

                    Try
                        ' Lookup order: a blank full NIP leads to the flag-dependent branch.
                        ' Otherwise the contractor is searched by Knt_NipPelny when a country
                        ' prefix is present, and by Knt_Nip when it is not. Quotes are doubled
                        ' because the value is put inside an SQL-style filter.
                        If JK_Faktura_VAT.Podmiot.Nip_Pelny.Trim <> "" Then
                            If JK_Faktura_VAT.Podmiot.Nip_Kraj.Trim <> "" Then
                                Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_NipPelny = '" & JK_Faktura_VAT.Podmiot.Nip_Pelny.Trim.Replace("'", "''") & "'")
                            Else
                                Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip = '" & JK_Faktura_VAT.Podmiot.Nip.Trim.Replace("'", "''") & "'")
                            End If
                        Else
                            If Kontrahent_Waarzwa Then
                                ' With the flag set, contractors without a NIP go through
                                ' Dodaj_KNT_New with the document's subject and currency instead
                                ' of the helper below.
                                Kontrahent = Dodaj_KNT_New(JK_Faktura_VAT.Podmiot, Kontrahent_Waarzwa, JK_Faktura_VAT.Waluta)
                            Else
                                Kontrahent = Uzyj_KNT_Nieokreslony_New(Kontrahent, JK_Faktura_VAT.Podmiot)
                            End If
                        End If
                    Catch ex As Exception
                        ' Any exception in the lookups or helpers above lands here. Dodaj_KNT_New
                        ' is not guarded again, so if it throws, the whole document fails in the
                        ' outer Catch.
                        Kontrahent = Dodaj_KNT_New(JK_Faktura_VAT.Podmiot, Kontrahent_Waarzwa, JK_Faktura_VAT.Waluta)
                    End Try

                    'kontrahent
                    VAT.Podmiot = Kontrahent

                    ' NipE is copied only when it has more than five characters. A shorter value
                    ' leaves the register entry's own NipE unchanged, and that value feeds the
                    ' test below.
                    If Kontrahent.NipE.Length > 5 Then VAT.NipE = Kontrahent.NipE

                    ' Applies only when there is no NipE and the contractor's country is set and
                    ' is neither PL nor POLSKA. For example, country "Niemcy" with an empty NipE
                    ' enters this branch, while "polska" does not, because the text is upper-cased
                    ' first.
                    If VAT.NipE.ToString.Trim = "" And Kontrahent.Adres.Kraj.ToString.Trim <> "" And Kontrahent.Adres.Kraj.ToString.Trim.ToUpper <> "PL" And Kontrahent.Adres.Kraj.ToString.Trim.ToUpper <> "POLSKA" Then
                        'Dla krajów spoza Polski kiedy nie ma numeru NIP kontrahenta zasilamy kraj OSS
                        If JK_NIP.JK_Oddaj_Kraj_ISO(Kontrahent.Adres.Kraj.Trim.ToUpper).Trim <> "" Then
                            'kod kraju znaleziony
                            VAT.KodKrajuOSS = JK_NIP.JK_Oddaj_Kraj_ISO(Kontrahent.Adres.Kraj.Trim.ToUpper)
                            ' The same ISO code goes into both the OSS country and the NIP country
                            ' prefix, so the two fields stay consistent.
                            VAT.KntNumerNIP.NIPKraj = VAT.KodKrajuOSS

                            VAT.Export = 10
                        Else
                            'błąd importu
                            oo()
                        End If
                    End If
                    ' Every record created here is marked with JPK_FA = 1, whatever the register
                    ' chosen below.
                    VAT.JPK_FA = 1
                    VAT.Dokument = JK_Faktura_VAT.NrDokumentu
                    ' Only the exact text "Sprzedaży" selects type 2 with register SPRZEDAŻ. Any
                    ' other combo text gives type 1 with ZAKUP. Type 2 is also what allows the
                    ' additional amounts further down.
                    VAT.Typ = IIf(ComboBox_ImportDoRejestru.Text = "Sprzedaży", 2, 1)
                    VAT.Rejestr = IIf(ComboBox_ImportDoRejestru.Text = "Sprzedaży", "SPRZEDAŻ", "ZAKUP")
                    Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & VAT.Rejestr, False, "", False, False)
                    'nadanie waluty
                    Dim KWO_Waluta As CDNHeal.Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & JK_Faktura_VAT.Waluta.Trim.Replace("'", "''") & "'")
                    VAT.Waluta = KWO_Waluta
                    VAT.WalutaDoVAT = KWO_Waluta
                    '    dodatkowa aktualizacja waluty bo ostatnio zgłoszono ze przy imporcie i zmianie formy płatności VAT nie jest przeliczany. Trzeba robić to ręcznie klikając "zmiane waluty"
                    VAT.PrzeliczPoZmianieWaluty("FormaPlatnosci")

                    ' The entry date always comes from the document's issue date, for both
                    ' registers.
                    VAT.DataZap = JK_Faktura_VAT.DataWystawienia

                    ' This test checks for "Zakupu", while the register choice above checks for
                    ' "Sprzedaży". Any combo text other than "Zakupu" takes the sales date rules
                    ' here, even when the purchase register was chosen.
                    If ComboBox_ImportDoRejestru.Text <> "Zakupu" Then
                        VAT.DataOpe = JK_Faktura_VAT.DataOperacji
                        VAT.DataWys = JK_Faktura_VAT.DataWystawienia
                    Else
                        VAT.DataOpe = JK_Faktura_VAT.DataOperacji
                        ' On purchases the issue date is the entry date by default. For example,
                        ' with issue 2024-03-05 and operation 2024-03-01, DataWys is 2024-03-05,
                        ' or 2024-03-01 when Data_Wystawienie_z_Pola_P6 is True.
                        If Me.Data_Wystawienie_z_Pola_P6 = False Then
                            VAT.DataWys = VAT.DataZap
                        Else
                            VAT.DataWys = VAT.DataOpe
                        End If
                        ' On purchases the tax obligation and deduction dates both follow the
                        ' entry date, which is the document's issue date.
                        VAT.DataObowiazkuPodatkowego = VAT.DataZap
                        VAT.DataPrawaOdliczenia = VAT.DataZap
                    End If

                    ' The default payment form is the one named przelew. A matching row in
                    ' tbl_FakturyPlatnosci replaces it later.
                    VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")

                    Dim Kurs_walut As Object
                    Kurs_walut = JK_OPT_Sesja.CreateObject("CDN.TypyKursowWalut").item("Wku_WkuID = 1")

                    Dim Kurs_L1 As String = VAT.KursL
                    Dim Kurs_M2 As String = VAT.KursM

                    Try
                        ' KorektaDo falls back to an empty string when the document has Nothing
                        ' there.
                        VAT.Korekta = JK_Faktura_VAT.Korekta
                        VAT.KorektaDo = If(JK_Faktura_VAT.KorektaDo, "")
                    Catch ex As Exception
                        oo()
                    End Try

                    ' A Termin equal to the DateTime default, which formats as 0001-01-01, counts
                    ' as "no due date" and leaves the record's own value in place.
                    If Format(JK_Faktura_VAT.Termin, "yyyy-MM-dd") <> "0001-01-01" Then
                        VAT.Termin = JK_Faktura_VAT.Termin
                    End If

                    ' One Try covers all lines; an exception fails the whole invoice, which is then
                    ' not saved.
                    Try
                        'obsługa pozycji
                        For Each Pozycja As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja In JK_Faktura_VAT.Pozycje
                            ' One register element per document line: rate, rate flag and net
                            ' amount in currency come from the line, and Odliczenia is always 1.
                            Dim VATElement As CDNRVAT.VATElement = VAT.Elementy.AddNew
                            VATElement.Stawka = Pozycja.StawkaVAT
                            VATElement.Flaga = Pozycja.StawkaVAT_Flaga
                            VATElement.Odliczenia = 1
                            VATElement.Netto = Pozycja.Netto_Wal

                            ' The helper receives the document number and the element just filled,
                            ' after its amounts are set.
                            platnosci_z_XLS_pola_Dodatkowe(VAT.Dokument, VATElement)

                        Next
                    Catch ex As Exception
                        Throw
                    End Try

                    'kwoty dodatkowe 
                    If Dodawac_Kwoty_Dodatkowe Then
                        ' Additional amounts are built only when the setting read at the start is
                        ' on, the register type is 2, and the document has a non-empty array of
                        ' them.
                        If VAT.Typ = 2 Then
                            ' na razie kwoty dodatkowe tylko dla sprzedaży
                            If Not IsNothing(JK_Faktura_VAT.KwotyDodatkowe) Then
                                If JK_Faktura_VAT.KwotyDodatkowe.Length > 0 Then
                                    'wiersz dla kwot dodatkowych

                                    For Each Kwota_dodatkowa As JK_Bibliotekax_4.JK_Struktury.KwotyDodatkowe_Class.KwotaDodatkowa_Class In JK_Faktura_VAT.KwotyDodatkowe

                                        ' The text must contain the word Dekretacja. Without it, a
                                        ' warning about missing account data is logged and that
                                        ' amount adds nothing.
                                        Dim Dekretacja_Tekst As String = Kwota_dodatkowa.Dekretacja_Tekst
                                        If Dekretacja_Tekst.Trim <> "" And InStr(Dekretacja_Tekst, "Dekretacja") > 0 Then
                                            Dim Kolekcja_Kwot_Dodatkowych As CDNBase.ClientCollectionClass = VAT.KwotyDodatkowe
                                            ' Each piece between ^ signs is one posting with its
                                            ' own tagged fields, and each piece is handled on its
                                            ' own.
                                            Dim Dekretacje() As String = Dekretacja_Tekst.Split("^"c)

                                            For Each Dekretacja As String In Dekretacje
                                                If Dekretacja.Trim <> "" And InStr(Dekretacja, "Dekretacja") > 0 Then
                                                    Try
                                                        ' Finds the fiscal period whose text date range
                                                        ' contains VAT.DataDok. If no period matches,
                                                        ' Okres(0) below throws, the Catch logs it, and only
                                                        ' this posting is skipped.
                                                        Dim Okres() As DataRow = Dane_OkresyObrach_DT.Select(" OOb_DataOtw <= '" & Format(VAT.DataDok, "yyyy-MM-dd") & "' AND OOb_DataKoncowa >= '" & Format(VAT.DataDok, "yyyy-MM-dd") & "' ")

                                                        Dim Wartosc_Netto_Kwoty_Dodatkowej As Double
                                                        Dim Ilosc_Kwoty_Dodatkowej As Double
                                                        Dim Cena_Kwoty_Dodatkowej As Double
                                                        'ZSI_Po_Kor_Cena Cena Wartość po korekcie
                                                        'ZSI_Po_Kor_Ilosc Ilosc Liczba po korekcie
                                                        'ZSI_Przed_Kor_Cena Cena (Pierwotna) Wartość przed korektą
                                                        'ZSI_Przed_Kor_Ilosc Ilosc Liczba przed korektą

                                                        Dim ZSI_Czy_Korekta As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_Czy_Korekta>") + Len("<ZSI_Czy_Korekta>"))
                                                        ' Each tag is extracted in two steps: cut after the
                                                        ' opening tag, then keep the text before the closing
                                                        ' tag. If the closing tag is missing, InStr gives 0,
                                                        ' Mid gets length -1 and throws, which the Catch
                                                        ' below logs.
                                                        ZSI_Czy_Korekta = Mid(ZSI_Czy_Korekta, 1, InStr(ZSI_Czy_Korekta, "</ZSI_Czy_Korekta>") - 1).Trim
                                                        If ZSI_Czy_Korekta <> "true" Then
                                                            ' The dot becomes a comma and the text is converted
                                                            ' implicitly to Double, so the result depends on the
                                                            ' current culture reading a comma as the decimal
                                                            ' separator.
                                                            Dim ZSI_Cena As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_Cena>") + Len("<ZSI_Cena>"))
                                                            ZSI_Cena = Mid(ZSI_Cena, 1, InStr(ZSI_Cena, "</ZSI_Cena>") - 1).Trim().Replace(".", ",")
                                                            Cena_Kwoty_Dodatkowej = ZSI_Cena

                                                            Dim ZSI_Ilosc As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_Ilosc>") + Len("<ZSI_Ilosc>"))
                                                            ZSI_Ilosc = Mid(ZSI_Ilosc, 1, InStr(ZSI_Ilosc, "</ZSI_Ilosc>") - 1).Trim().Replace(".", ",")
                                                            Ilosc_Kwoty_Dodatkowej = ZSI_Ilosc

                                                            ' Net is price times quantity, rounded to two places
                                                            ' with halves away from zero. For example, 10.25 ×
                                                            ' 0.5 = 5.125 gives 5.13.
                                                            Wartosc_Netto_Kwoty_Dodatkowej = Math.Round(Cena_Kwoty_Dodatkowej * Ilosc_Kwoty_Dodatkowej, 2, MidpointRounding.AwayFromZero)
                                                        Else
                                                            ' For a correction the amount is the difference
                                                            ' between the values after and before the
                                                            ' correction. For example, 10 × 3 = 30 after and 10
                                                            ' × 5 = 50 before gives −20.
                                                            Dim ZSI_Cena As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_Po_Kor_Cena>") + Len("<ZSI_Po_Kor_Cena>"))
                                                            ZSI_Cena = Mid(ZSI_Cena, 1, InStr(ZSI_Cena, "</ZSI_Po_Kor_Cena>") - 1).Trim().Replace(".", ",")
                                                            Cena_Kwoty_Dodatkowej = ZSI_Cena

                                                            Dim ZSI_Ilosc As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_Po_Kor_Ilosc>") + Len("<ZSI_Po_Kor_Ilosc>"))
                                                            ZSI_Ilosc = Mid(ZSI_Ilosc, 1, InStr(ZSI_Ilosc, "</ZSI_Po_Kor_Ilosc>") - 1).Trim().Replace(".", ",")
                                                            Ilosc_Kwoty_Dodatkowej = ZSI_Ilosc

                                                            '*************************************
                                                            Dim ZSI_Cena_Pocz As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_Przed_Kor_Cena>") + Len("<ZSI_Przed_Kor_Cena>"))
                                                            ZSI_Cena_Pocz = Mid(ZSI_Cena_Pocz, 1, InStr(ZSI_Cena_Pocz, "</ZSI_Przed_Kor_Cena>") - 1).Trim().Replace(".", ",")
                                                            Dim Cena_Pocz_Kwoty_Dodatkowej As String = ZSI_Cena_Pocz

                                                            Dim ZSI_Ilosc_Pocz As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_Przed_Kor_Ilosc>") + Len("<ZSI_Przed_Kor_Ilosc>"))
                                                            ZSI_Ilosc_Pocz = Mid(ZSI_Ilosc_Pocz, 1, InStr(ZSI_Ilosc_Pocz, "</ZSI_Przed_Kor_Ilosc>") - 1).Trim().Replace(".", ",")
                                                            Dim Ilosc_Pocz_Kwoty_Dodatkowej As String = ZSI_Ilosc_Pocz
                                                            '*************************************

                                                            Dim Wartosc_Netto_Kwoty_Dodatkowej_Pocz As Double

                                                            Wartosc_Netto_Kwoty_Dodatkowej = Math.Round(Cena_Kwoty_Dodatkowej * Ilosc_Kwoty_Dodatkowej, 2, MidpointRounding.AwayFromZero)
                                                            ' The before-correction texts are kept as String and
                                                            ' converted with CDbl here, which follows the same
                                                            ' culture rule as the implicit conversions above.
                                                            Wartosc_Netto_Kwoty_Dodatkowej_Pocz = Math.Round(CDbl(Cena_Pocz_Kwoty_Dodatkowej) * CDbl(Ilosc_Pocz_Kwoty_Dodatkowej), 2, MidpointRounding.AwayFromZero)

                                                            Wartosc_Netto_Kwoty_Dodatkowej = Wartosc_Netto_Kwoty_Dodatkowej - Wartosc_Netto_Kwoty_Dodatkowej_Pocz
                                                        End If


                                                        Dim Konto_t As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_Dekretacja>") + Len("<ZSI_Dekretacja>"))
                                                        ' The account number goes through the same
                                                        ' dot-to-comma replacement as the numbers, so any
                                                        ' dots in it become commas before the lookup.
                                                        Konto_t = Mid(Konto_t, 1, InStr(Konto_t, "</ZSI_Dekretacja>") - 1).Trim().Replace(".", ",")
                                                        ' The account is looked up within the chart of the
                                                        ' period found above, by that period's id and the
                                                        ' account number.
                                                        Dim Konto As Object = JK_OPT_Sesja.CreateObject("CDN.Konta").item("Acc_OObId = " & Okres(0)("OOb_OObID") & " and Acc_Numer = '" & Konto_t.Replace("'", "''") & "'")

                                                        Dim Tekst_Pole_Dodatkowe_Opis As String

                                                        '<ZSI_KodOddzalu>OV-KR-INTERCK</ZSI_KodOddzalu>
                                                        Dim KodOddzalu As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_KodOddzalu>") + Len("<ZSI_KodOddzalu>"))
                                                        ' Each tag value gets a label prefix. The
                                                        ' description reads, for example, "KodOddzalu:A;
                                                        ' NumerUslugi:; NazwaUslugi:B", and an empty tag
                                                        ' still keeps its label.
                                                        KodOddzalu = "KodOddzalu:" & Mid(KodOddzalu, 1, InStr(KodOddzalu, "</ZSI_KodOddzalu>") - 1).Trim().Replace(".", ",")

                                                        '<ZSI_NumerUslugi></ZSI_NumerUslugi>
                                                        Dim NumerUslugi As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_NumerUslugi>") + Len("<ZSI_NumerUslugi>"))
                                                        NumerUslugi = "NumerUslugi:" & Mid(NumerUslugi, 1, InStr(NumerUslugi, "</ZSI_NumerUslugi>") - 1).Trim().Replace(".", ",")

                                                        Dim NazwaUslugi As String = Mid(Dekretacja, InStr(Dekretacja, "<ZSI_NazwaUslugi>") + Len("<ZSI_NazwaUslugi>"))
                                                        NazwaUslugi = "NazwaUslugi:" & Mid(NazwaUslugi, 1, InStr(NazwaUslugi, "</ZSI_NazwaUslugi>") - 1).Trim().Replace(".", ",")

                                                        Tekst_Pole_Dodatkowe_Opis = KodOddzalu & "; " & NumerUslugi & "; " & NazwaUslugi

                                                        ' Every posting becomes a separate additional amount
                                                        ' on the credit side (KontoMa), carrying the
                                                        ' description and the net amount computed above.
                                                        Dim Przychod_Kwoty_Dodatkowej As CDNRVAT.KwotaDodatkowaClass = Kolekcja_Kwot_Dodatkowych.AddNew()
                                                        Przychod_Kwoty_Dodatkowej.KontoMa = Konto
                                                        Przychod_Kwoty_Dodatkowej.Opis = Tekst_Pole_Dodatkowe_Opis
                                                        Przychod_Kwoty_Dodatkowej.Kwota = Wartosc_Netto_Kwoty_Dodatkowej
                                                    Catch ex As Exception
                                                        ' A failure here is logged at the child level and
                                                        ' the loop moves to the next posting. The document
                                                        ' is still saved without that amount.
                                                        Form_Status_Dodaj_Opis("#CBłąd generowania kwoty dodatkowej! " & ex.Message, False, "", False, False)
                                                        Form_StatusTree_Opis_AddNew(_TN_Status.Error, "Błąd generowania kwoty dodatkowej! " & ex.Message, _TN_Poziom.Podrzedny, -1, _TN_Image.Type_szyld_32_16_Error, False, _Tlo.Czerwone, _TN_Poziom.Podrzedny)
                                                    End Try
                                                End If
                                            Next
                                        Else
                                            Form_Status_Dodaj_Opis("#PBrak informacji o koncie księgowym, błąd generowania kwoty dodatkowej! ", False, "", False, False)
                                            Form_StatusTree_Opis_AddNew(_TN_Status.Warning, "Brak informacji o koncie księgowym, błąd generowania kwoty dodatkowej! ", _TN_Poziom.Podrzedny, -1, _TN_Image.Type_szyld_32_16_Error, False, _Tlo.Czerwone, _TN_Poziom.Podrzedny)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If

                    Dim duplikat_znaleziony As Boolean = False
                    Dim Duplikacja_Dokumentu As ArrayList = Nothing
                    'oblicz duplikację w Optivat 7

                    For Each Duplikacja_Dokumentu In tbl_FakturyVAT7
                        ' Takes the first entry whose element 5, trimmed, equals the document
                        ' number. Element 8 of that entry holds pairs of a type and a code.
                        If (Duplikacja_Dokumentu(5) & "").ToString.Trim = VAT.Dokument.Trim Then
                            duplikat_znaleziony = True
                            Exit For
                        End If
                    Next

                    If duplikat_znaleziony Then
                        ' Codes of every type except 3 are added first, skipping blank ones. The
                        ' duplicate flag guards this loop, because without a match the loop
                        ' variable is left holding the last entry of the list.
                        For Each lista_pol_dodatkowych As Object In Duplikacja_Dokumentu(8)
                            If lista_pol_dodatkowych(0) <> 3 Then

                                If lista_pol_dodatkowych(1).ToString.Trim <> "" Then
                                    VAT.DodajKodJPKV7Bezwarunkowo(lista_pol_dodatkowych(1))
                                End If
                            End If
                        Next
                    End If

                    Dim Duplikat_znaleziony_Uwagi As Boolean = False
                    Dim Duplikacja_Dokumentu_Uwagi As New ArrayList()
                    'oblicz duplikację w Optivat 7

                    For Each Duplikacja_Dokumentu_Uwagi In tbl_FakturyVAT7
                        If (Duplikacja_Dokumentu_Uwagi(5) & "").ToString.Trim = VAT.Dokument.Trim Then
                            Duplikat_znaleziony_Uwagi = True
                            Exit For
                        End If
                    Next

                    If Duplikat_znaleziony_Uwagi Then
                        Dim li_Pola As Integer = 0
                        Dim Lista_Pol As New ArrayList
                        ' The new list created on the line above is replaced by the entry's
                        ' element 8 list.
                        Lista_Pol = Duplikacja_Dokumentu_Uwagi(8)
                        If Lista_Pol.Count > 0 Then
                            ' Every type 3 entry is added, wherever it stands in the list.
                            For Each Pole_3 In Lista_Pol
                                If Pole_3(0) = 3 Then
                                    li_Pola += 1

                                    Dim Uwaga As String = ""
                                    ' Unlike the pass above, blank type 3 codes are not filtered
                                    ' out. A Nothing value is turned into an empty string before
                                    ' it is added.
                                    Uwaga = (Pole_3(1) & "").ToString

                                    VAT.DodajKodJPKV7Bezwarunkowo(Uwaga)
                                End If
                            Next
                        End If
                    End If

                    If tbl_FakturyPlatnosci.Count > 0 Then
                        For Each Platnosc As Object() In tbl_FakturyPlatnosci
                            ' The first row whose element 0 matches the document number, ignoring
                            ' case and outer spaces, overrides the payment form (named in element
                            ' 2) and the due date (element 1).
                            If VAT.Dokument.Trim.ToUpper = Platnosc(0).Trim.ToUpper Then
                                VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Platnosc(2).Trim.Replace("'", "''") & "'")
                                VAT.Termin = Platnosc(1)
                                Exit For
                            End If
                        Next
                    End If
                    If tbl_FakturyPlatnosci.Count > 0 Then
                        For Each Platnosc As Object() In tbl_FakturyPlatnosci
                            If VAT.Dokument.Trim.ToUpper = Platnosc(0).Trim.ToUpper Then
                                ' The KSeF number from element 5 of the first matching row is set
                                ' even when it is empty. A Nothing value becomes an empty string.
                                VAT.NrKSeF = ("" & Platnosc(5)).Trim
                                Exit For
                            End If
                        Next
                    End If

                    ' A non-blank KSeF number on the document itself wins over the one taken from
                    ' the payments list.
                    If Not IsNothing(JK_Faktura_VAT.Numer_KSeF) Then
                        If JK_Faktura_VAT.Numer_KSeF.Trim <> "" Then
                            VAT.NrKSeF = ("" & JK_Faktura_VAT.Numer_KSeF).Trim
                        End If
                    End If
                    If Not IsNothing(JK_Faktura_VAT.Data_Repozytorium) Then
                        ' The acceptance date is copied only when it is not the DateTime default.
                        If Format(JK_Faktura_VAT.Data_Repozytorium, "yyyy-MM-dd") <> "0001-01-01" Then
                            VAT.KSeFDataPrzyjecia = JK_Faktura_VAT.Data_Repozytorium.Value
                        End If
                    End If

                    Dim Info_Duplikat As String
                    ' An empty result means no duplicate was found, and only then is the session
                    ' saved. Otherwise the record is left unsaved, and the next document starts a
                    ' new session.
                    Info_Duplikat = VAT.SprawdzDuplikatVATEx(0)
                    If Info_Duplikat = "" Then
                        JK_OPT_Sesja.Save()
                        ' On success the current status-tree entry is switched to the OK state
                        ' without new text.
                        Form_StatusTree_Opis_Zmien(_TN_Status.Information, Nothing, _TN_Poziom.Podrzedny, -1, _TN_Image.Type_szyld_32_16_Ok, False, _Tlo.Brak)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & Info_Duplikat, False, "", False, False)
                        Form_StatusTree_Opis_AddNew(_TN_Status.Error, "Błąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & Info_Duplikat, _TN_Poziom.Podrzedny, -1, _TN_Image.Type_szyld_32_16_Error, False, _Tlo.Czerwone, _TN_Poziom.Podrzedny)
                    End If

                Catch ex As Exception
                    ' When there is an inner exception, its message is added and the existing tree
                    ' entry is switched to error. Otherwise a new error entry is added with the
                    ' outer message.
                    If Not IsNothing(ex.InnerException) Then
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
                        Form_StatusTree_Opis_Zmien(_TN_Status.Error, Nothing, _TN_Poziom.Podrzedny, -1, _TN_Image.Type_szyld_32_16_Error, False, _Tlo.Czerwone)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message, False, "", False, False)
                        Form_StatusTree_Opis_AddNew(_TN_Status.Error, "Błąd generowania zapisu VAT! " & vbCrLf & ex.Message, _TN_Poziom.Podrzedny, -1, _TN_Image.Type_szyld_32_16_Error, False, _Tlo.Czerwone, _TN_Poziom.Podrzedny)
                    End If
                End Try

                demo = _Czy_Wersja_Demo
                ' The limit is checked after the document has been processed, so in demo mode ten
                ' documents are attempted before the loop stops. Outside demo, the user may stop
                ' the import after each document.
                If nr_faktury >= 10 And demo Then
                    Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!", False, "", False, False)
                    Form_StatusTree_Opis_AddNew(_TN_Status.Error, "Liczba dokumentów do przeniesienia: " & liczba_faktur, _TN_Poziom.Glowny, -1, _TN_Image.Type_szyld_32_16_Error, False, _Tlo.Czerwone, _TN_Poziom.Glowny)
                    Exit For
                Else
                    If Czy_Bylo_ESC("Czy przerwać operację importu?") Then Exit For
                End If

            Next
            ' Logs out once after the loop, whether it ended normally, by the demo limit or on
            ' user request.
            JK_Module_Optima.Wylogowanie(Nothing, False)
            Application.DoEvents()
        End If
        ' Runs whether or not any documents were processed.
        TSL_Status.Visible = True
        TSL_Status.Text = "Koniec generowania."
    End Sub

End Class
