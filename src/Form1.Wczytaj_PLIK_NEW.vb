' Loads a user-chosen JPK FA XML file into _DokumentyVAT, with one document per Faktura element
' and its rows. Saving is enabled only if the whole load succeeds. The file text is read with the
' encoding set in the registry and, when kasuj_przedrostki is set, namespace prefixes are stripped
' from it. The text is then parsed as XML, and each invoice header is read together with its
' FakturaWiersz rows, which are matched by P_2B in file order. A second pass over the raw text
' attaches each row's text after P_2B to the document with that number. Read errors and parse
' errors each show their own red message and reset the load button's text.
#Region " Imports "

Imports System.IO
Imports JK_Bibliotekax_4

#End Region

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

#Region " Metoda Wczytaj_PLIK_NEW "

    ''' <summary>
    ''' Takes no arguments and returns nothing. Its result is left in _DokumentyVAT, in the load
    ''' button's caption and in whether Button_Zapisz is enabled. It relies on the form fields
    ''' kasuj_przedrostki, przedrostek, przyrostek and JK_Progres.
    ''' </summary>
    Private Sub Wczytaj_PLIK_NEW()

        ' The caption, the table and the disabled save button are reset before the dialog opens,
        ' so a cancelled dialog also leaves the form with nothing to save.
        Me.Button_Wczytaj.Text = "Otwórz plik JPK FA XML"

        Me._DataTable_FA = New DataTable

        Me.Button_Zapisz.Enabled = False

        Me.OpenFileDialog1.Filter = "Plik XML|*.xml"
        ' The preset name also serves as the cancel marker checked below, because a cancelled
        ' dialog leaves FileName unchanged.
        Me.OpenFileDialog1.FileName = "*.xml"
        Me.OpenFileDialog1.ShowDialog()
        Me.Refresh()

        ' Both collections are replaced before the file check, so the previous load's invoices are
        ' dropped even when no file is chosen.
        Me.tbl_Faktury_FA = New ArrayList

        _DokumentyVAT = New JK_Struktury.Dokumenty_VAT_Class

        If OpenFileDialog1.FileName <> "*.xml" Then

            ' The progress window is hidden again in each catch and once more at the end.
            Call JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Dim Zawartosc_pliku As String = ""

            Try
                ' The encoding name comes from the registry. If GetEncoding rejects the name, the
                ' outer catch shows the XML read error.
                Dim kodowanie As System.Text.Encoding = System.Text.Encoding.GetEncoding(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kodowanie znaków <Windows-1250/UTF-8>", False))

                ' Passing True lets a byte order mark in the file take precedence over the
                ' encoding chosen above.
                Dim Plik_tekst As StreamReader = New StreamReader(OpenFileDialog1.FileName, kodowanie, True)

                Zawartosc_pliku = Plik_tekst.ReadToEnd
                Plik_tekst.Close()

                Try


                    Dim separator As String = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Separator <1 - CRLF / 2 - LF>", False).ToString.Trim = "1", vbCrLf, vbLf)

                    ' Removing prefixes lets the unqualified XPath and tag-name lookups below find
                    ' the elements. For example, <tns:Faktura> becomes <Faktura>. Only the listed
                    ' prefixes in all-lower or all-upper case are handled, plus the custom pair
                    ' held in przedrostek and przyrostek.
                    If kasuj_przedrostki = True Then
                        Zawartosc_pliku = Zawartosc_pliku.Replace("<tns:", "<").Replace("</tns:", "</").Replace("<TNS:", "<").Replace("</TNS:", "</")
                        Zawartosc_pliku = Zawartosc_pliku.Replace("<etd:", "<").Replace("</etd:", "</").Replace("<ETD:", "<").Replace("</ETD:", "</")
                        Zawartosc_pliku = Zawartosc_pliku.Replace("<nsvat:", "<").Replace("</nsvat:", "</").Replace("<NSVAT:", "<").Replace("</NSVAT:", "</")
                        Zawartosc_pliku = Zawartosc_pliku.Replace("<q1:", "<").Replace("</q1:", "</").Replace("<Q1:", "<").Replace("</Q1:", "</")
                        Zawartosc_pliku = Zawartosc_pliku.Replace("<ns:", "<").Replace("</ns:", "</").Replace("<NS:", "<").Replace("</NS:", "</")
                        If przedrostek <> "<" Then
                            Zawartosc_pliku = Zawartosc_pliku.Replace(przedrostek, "<")
                        End If
                        If przyrostek <> "<" Then
                            Zawartosc_pliku = Zawartosc_pliku.Replace(przyrostek, "</")
                        End If
                        ' After this reset, the raw-text search near the end looks for plain tags.
                        ' A later load also skips the custom replacement unless something sets
                        ' these fields again.
                        przedrostek = "<"
                        przyrostek = "</"
                    End If

                    ' The attribute is dropped so the element reads as a plain <Faktura> tag in
                    ' the text.
                    Zawartosc_pliku = Zawartosc_pliku.Replace("<Faktura typ=""G"">", "<Faktura>")

                    Dim ile_kolejna As Integer = 0

                    Dim Faktury_VATdoc As New System.Xml.XmlDocument
                    ' Malformed XML throws here and ends in the catch that shows the version
                    ' recognition error.
                    Faktury_VATdoc.LoadXml(Zawartosc_pliku)

                    Dim Pierwszy_wiersz As Integer = 0

                    Try
                        ' The XPath is relative to the document, so it matches only a JPK root
                        ' with no default namespace. The fallback below finds Faktura elements by
                        ' qualified name at any depth.
                        Dim listaFAktur As System.Xml.XmlNodeList = Faktury_VATdoc.SelectNodes("JPK/Faktura") 'tns:JPK/tns:Faktura

                        If listaFAktur.Count = 0 Then
                            listaFAktur = Faktury_VATdoc.GetElementsByTagName("Faktura")
                        End If

                        ' Rows are looked up in three tries: direct FakturaWiersz children of JPK,
                        ' then FakturyWiersze children, then FakturaWiersz elements anywhere in
                        ' the document.
                        Dim listaPozycji As System.Xml.XmlNodeList = Faktury_VATdoc.SelectNodes("JPK/FakturaWiersz")

                        If listaPozycji.Count = 0 Then
                            listaPozycji = Faktury_VATdoc.SelectNodes("JPK/FakturyWiersze")
                        End If

                        If listaPozycji.Count = 0 Then
                            listaPozycji = Faktury_VATdoc.GetElementsByTagName("FakturaWiersz")
                        End If

                        Dim El_pozycje As System.Xml.XmlElement

                        ' Akt_Nr_dokumentu holds the current row's uppercased P_2B.
                        ' Nowy_Nr_dokumentu holds the number of the first row matched for the
                        ' current invoice, and stays empty until a row matches.
                        Dim Akt_Nr_dokumentu As String = ""
                        Dim Nowy_Nr_dokumentu As String = ""

                        Dim ile_rekordów As Integer = listaFAktur.Count

                        Dim _Dokument_VAT As New JK_Struktury.Dokument_VAT_Class

                        Dim _Pozycja_Dokumentu As New JK_Struktury.Dokument_VAT_Class.Pozycja
                        ' The rate is kept as text because it may be a code such as NP or ZW
                        ' rather than a number.
                        Dim _Stawka_VAT As String

                        ' The registry words are uppercased to match the uppercased document
                        ' numbers. An empty setting gives a single empty word, which the matching
                        ' below ignores.
                        Dim _Tekst_rozbijany As String() = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Dodatkowy tekst w numerze dokumentu aktywujący wyszukanie pozycji po fragmencie numeru. Opcja wymaga szegółowego sprawdzenia pozycji dokumentów zawierających ten tekst! (słowa rozdzielone znakiem ^)", False).ToString.Trim.ToUpper.Split("^")

                        For Each El_FAktury As System.Xml.XmlElement In listaFAktur

                            ' The counter drives only the progress caption, as in "Wczytywanie
                            ' faktur: 3 z 10".
                            ile_kolejna += 1

                            JK_Progres.Label.Text = "Wczytywanie faktur: " & ile_kolejna & " z " & ile_rekordów

                            ' The variable is reset for each invoice so that no header or row data
                            ' carries over from the previous one.
                            _Dokument_VAT = Nothing

                            ' The currency is the first KodWaluty found within the invoice, and
                            ' PLN when there is none.
                            Dim Pole_XML As Object = El_FAktury.GetElementsByTagName("KodWaluty")

                            If Not IsNothing(Pole_XML) Then
                                If Pole_XML.Count > 0 Then
                                    _Dokument_VAT.Waluta = Pole_XML(0).InnerText
                                Else
                                    _Dokument_VAT.Waluta = "PLN"
                                End If
                            Else
                                _Dokument_VAT.Waluta = "PLN"
                            End If

                            ' P_2A is required. A missing element throws, which ends the whole
                            ' load with the version recognition error.
                            _Dokument_VAT.NrDokumentu = El_FAktury.GetElementsByTagName("P_2A")(0).InnerText


                            ' A missing or failing P_3A gives the same placeholder name rather
                            ' than stopping the load.
                            Try
                                If El_FAktury.GetElementsByTagName("P_3A").Count > 0 Then
                                    _Dokument_VAT.Podmiot.Nazwa_rozbij_na_123(El_FAktury.GetElementsByTagName("P_3A")(0).InnerText)
                                Else
                                    _Dokument_VAT.Podmiot.Nazwa_rozbij_na_123("Brak nazwy w pliku - brak pola P_3A")
                                End If
                            Catch ex As Exception
                                _Dokument_VAT.Podmiot.Nazwa_rozbij_na_123("Brak nazwy w pliku - brak pola P_3A")
                            End Try

                            ' The KSeF number is optional, and any error reading it is caught so
                            ' the invoice carries on.
                            Try
                                Pole_XML = El_FAktury.GetElementsByTagName("KodDokumentuKSEF")

                                If Not IsNothing(Pole_XML) Then
                                    If Pole_XML.Count > 0 Then
                                        _Dokument_VAT.Numer_KSeF = Pole_XML(0).InnerText
                                    End If
                                End If
                            Catch ex As Exception
                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                            End Try

                            ' The placeholder date 0001-01-01 and an empty value are skipped. A
                            ' value CDate can't parse is caught and leaves Data_Repozytorium
                            ' unset.
                            Try
                                Pole_XML = El_FAktury.GetElementsByTagName("DataWyslaniaKSEF")

                                If Not IsNothing(Pole_XML) Then
                                    If Pole_XML.Count > 0 Then
                                        If Pole_XML(0).InnerText <> "0001-01-01" Then
                                            If Pole_XML(0).InnerText <> "" Then
                                                _Dokument_VAT.Data_Repozytorium = CDate(Pole_XML(0).InnerText)
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                            End Try

                            ' The text BRAK, in any case and with surrounding spaces, means there
                            ' is no tax number, so it isn't passed to the NIP split.
                            Pole_XML = El_FAktury.GetElementsByTagName("P_5B")

                            If Not IsNothing(Pole_XML) Then
                                If Pole_XML.Count > 0 Then
                                    If Pole_XML(0).InnerText.ToString.Trim.ToUpper <> "BRAK" Then
                                        _Dokument_VAT.Podmiot.NIP_rozbij_na_NIP_i_kraj(Pole_XML(0).InnerText)
                                        Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                    End If
                                End If
                            End If

                            ' P_5A fills the NIP country only if the P_5B split left it empty. PL
                            ' is stored as an empty string, so Polish tax numbers carry no country
                            ' prefix.
                            Pole_XML = El_FAktury.GetElementsByTagName("P_5A")

                            If Not IsNothing(Pole_XML) Then
                                If Pole_XML.Count > 0 Then
                                    If IsNothing(_Dokument_VAT.Podmiot.Nip_Kraj) OrElse _Dokument_VAT.Podmiot.Nip_Kraj.Trim = "" Then
                                        If Pole_XML(0).InnerText.ToString.Trim <> "PL" Then
                                            _Dokument_VAT.Podmiot.Nip_Kraj = Pole_XML(0).InnerText
                                        Else
                                            _Dokument_VAT.Podmiot.Nip_Kraj = ""
                                        End If
                                        Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                    End If
                                End If
                            End If

                            ' Pole_XML still holds the P_5A list here. Kraj_ISO takes its value even
                            ' when it is PL.
                            If Not IsNothing(Pole_XML) Then
                                If Pole_XML.Count > 0 Then
                                    _Dokument_VAT.Podmiot.Adres.Kraj_ISO = Pole_XML(0).InnerText
                                Else
                                End If
                            End If

                            ' P_3B is split on commas as street, then postal code with city, then
                            ' country. Without P_3B the country defaults to Polska and no address
                            ' fields are set.
                            Try
                                If El_FAktury.GetElementsByTagName("P_3B").Count = 0 Then
                                    _Dokument_VAT.Podmiot.Adres.Kraj = "Polska"
                                Else

                                    ' Pole_XML now holds the whole address string instead of a
                                    ' node list. The fallbacks below store it unchanged as the
                                    ' street.
                                    Pole_XML = El_FAktury.GetElementsByTagName("P_3B")(0).InnerText

                                    Dim Adres As String() = Pole_XML.Split(",")

                                    ' With exactly three parts, the third part becomes the
                                    ' country, leading space included.
                                    If Adres.Length = 3 Then

                                        _Dokument_VAT.Podmiot.Adres.Kraj = Adres(2)

                                        ' Text from "(" onward is cut off only when the EU lookup
                                        ' gives a non-empty result for the part before it. For
                                        ' example, " Niemcy (DE)" becomes "Niemcy" if the lookup
                                        ' knows "Niemcy", and is kept whole otherwise.
                                        If JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_ISO(_Dokument_VAT.Podmiot.Adres.Kraj.Split("(")(0).Trim).Trim <> "" Then
                                            _Dokument_VAT.Podmiot.Adres.Kraj = _Dokument_VAT.Podmiot.Adres.Kraj.Split("(")(0).Trim
                                        End If

                                        Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()


                                    Else
                                        ' Without a country part, the country name is taken from
                                        ' the NIP country code when there is one, and otherwise
                                        ' defaults to Polska.
                                        If IsNothing(_Dokument_VAT.Podmiot.Nip_Kraj) = False AndAlso _Dokument_VAT.Podmiot.Nip_Kraj.Trim <> "" Then
                                            _Dokument_VAT.Podmiot.Adres.Kraj = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(_Dokument_VAT.Podmiot.Nip_Kraj)
                                        Else
                                            _Dokument_VAT.Podmiot.Adres.Kraj = "Polska"
                                        End If
                                    End If

                                    ' Addresses with at least one comma keep their first part as
                                    ' the street. The second part is trimmed and split on spaces
                                    ' into the postal code and city words.
                                    If Adres.Length > 1 Then

                                        _Dokument_VAT.Podmiot.Adres.Ulica = Adres(0)
                                        Adres = Adres(1).Trim.Split(" ")

                                        If Adres.Length > 1 Then
                                            ' For Polish or empty countries, the code is checked
                                            ' by converting it to a number with the hyphen
                                            ' removed. Other countries take the first word as the
                                            ' code without any check.
                                            If _Dokument_VAT.Podmiot.Adres.Kraj.Trim = "" Or _Dokument_VAT.Podmiot.Adres.Kraj.Trim.ToUpper = "PL" Or _Dokument_VAT.Podmiot.Adres.Kraj.Trim.ToUpper = "POLSKA" Then
                                                Try
                                                    ' Example: "00-950" becomes "00950", which converts
                                                    ' to 950, so "00-950" is stored as the code and the
                                                    ' next word as the city.
                                                    Dim kod_pocztowy As Integer = CInt(Adres(0).Trim.Replace("-", ""))
                                                    _Dokument_VAT.Podmiot.Adres.KodPocztowy = Adres(0)
                                                    _Dokument_VAT.Podmiot.Adres.Miasto = Adres(1)
                                                Catch ex As Exception
                                                    ' If the first word isn't numeric, the order is
                                                    ' assumed reversed, as in "Warszawa 00-950", and the
                                                    ' second word becomes the code.
                                                    Try
                                                        Dim kod_pocztowy_2 As Integer = CInt(Adres(1).Trim.Replace("-", ""))
                                                        _Dokument_VAT.Podmiot.Adres.KodPocztowy = Adres(1)
                                                        _Dokument_VAT.Podmiot.Adres.Miasto = Adres(0)
                                                    Catch ex2 As Exception
                                                        ' When neither word is numeric, the whole P_3B text
                                                        ' is stored as the street.
                                                        _Dokument_VAT.Podmiot.Adres.Ulica = Pole_XML
                                                    End Try
                                                End Try
                                            Else
                                                _Dokument_VAT.Podmiot.Adres.KodPocztowy = Adres(0)
                                                _Dokument_VAT.Podmiot.Adres.Miasto = Adres(1)
                                            End If
                                        Else
                                            ' A single word after the comma is taken as the city
                                            ' alone.
                                            _Dokument_VAT.Podmiot.Adres.Miasto = Adres(0)
                                        End If

                                    Else
                                        _Dokument_VAT.Podmiot.Adres.Ulica = Pole_XML
                                    End If
                                End If
                            Catch ex As Exception
                                Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                            End Try

                            ' When P_5A gave no ISO code, the ISO lookup of the country name is
                            ' used. If the lookup returns nothing, the country name itself is
                            ' stored as Kraj_ISO.
                            If IsNothing(_Dokument_VAT.Podmiot.Adres.Kraj_ISO) OrElse _Dokument_VAT.Podmiot.Adres.Kraj_ISO.Trim = "" Then
                                If IsNothing(_Dokument_VAT.Podmiot.Adres.Kraj) = False AndAlso _Dokument_VAT.Podmiot.Adres.Kraj.Trim <> "" Then
                                    Dim Kraj_Iso As String = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_ISO(_Dokument_VAT.Podmiot.Adres.Kraj.Trim).Trim
                                    If Kraj_Iso <> "" Then
                                        _Dokument_VAT.Podmiot.Adres.Kraj_ISO = Kraj_Iso
                                    Else
                                        _Dokument_VAT.Podmiot.Adres.Kraj_ISO = _Dokument_VAT.Podmiot.Adres.Kraj.Trim
                                    End If
                                End If
                            End If

                            Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                            ' Either a non-empty NrFaKorygowanej or RodzajFaktury equal to KOREKTA
                            ' marks the invoice as a correction. Korekta is only ever set to TAK
                            ' here, never cleared.
                            Pole_XML = El_FAktury.GetElementsByTagName("NrFaKorygowanej")

                            If Not IsNothing(Pole_XML) Then
                                If Pole_XML.Count > 0 Then
                                    If Pole_XML(0).InnerText.Trim <> "" Then
                                        _Dokument_VAT.Korekta = JK_Bibliotekax_4.JK_Struktury._Tak_Nie.TAK
                                    End If
                                End If
                            End If

                            Pole_XML = El_FAktury.GetElementsByTagName("RodzajFaktury")

                            If Not IsNothing(Pole_XML) Then
                                If Pole_XML.Count > 0 Then
                                    If Pole_XML(0).InnerText.Trim = "KOREKTA" Then
                                        _Dokument_VAT.Korekta = JK_Bibliotekax_4.JK_Struktury._Tak_Nie.TAK
                                    End If
                                End If
                            End If


                            ' P_1 is required. A missing element or an unparseable date ends the
                            ' whole load.
                            _Dokument_VAT.DataWystawienia = CDate(El_FAktury.GetElementsByTagName("P_1")(0).InnerText)

                            ' The operation date falls back to the issue date when P_6 is absent.
                            Pole_XML = El_FAktury.GetElementsByTagName("P_6")

                            If Not IsNothing(Pole_XML) Then
                                If Pole_XML.Count > 0 Then
                                    _Dokument_VAT.DataOperacji = CDate(Pole_XML(0).InnerText)
                                Else
                                    _Dokument_VAT.DataOperacji = _Dokument_VAT.DataWystawienia
                                End If
                            Else
                                _Dokument_VAT.DataOperacji = _Dokument_VAT.DataWystawienia
                            End If

                            ' The payment term and client code are optional and stay unset when
                            ' their elements are missing.
                            Pole_XML = El_FAktury.GetElementsByTagName("ZSI_TerminPlatnosci")

                            If Not IsNothing(Pole_XML) Then
                                If Pole_XML.Count > 0 Then
                                    _Dokument_VAT.Termin = CDate(Pole_XML(0).InnerText)
                                End If
                            End If

                            Pole_XML = El_FAktury.GetElementsByTagName("ZSI_IdKlient")

                            If Not IsNothing(Pole_XML) Then
                                If Pole_XML.Count > 0 Then
                                    _Dokument_VAT.Podmiot.Kod = Pole_XML(0).InnerText
                                End If
                            End If

                            ' The number is cleared for each invoice so the scan below starts by
                            ' looking for a first match.
                            Nowy_Nr_dokumentu = ""

                            ' The comparison ignores case because both sides are uppercased.
                            Dim Nr_dokumentu_upper As String = _Dokument_VAT.NrDokumentu.ToUpper

                            ' Rows are read in file order from index Pierwszy_wiersz, so they must be grouped by
                            ' document number and appear in the same order as the invoices. Once a
                            ' row has matched, the first row with a different number ends the
                            ' scan. An invoice with no rows makes the scan run to the end of the
                            ' list.
                            For i As Integer = Pierwszy_wiersz To listaPozycji.Count - 1

                                Try
                                    El_pozycje = listaPozycji.Item(i)

                                    ' A row without P_2B throws, and the catch below skips only
                                    ' that row.
                                    Akt_Nr_dokumentu = El_pozycje.GetElementsByTagName("P_2B")(0).InnerText.ToUpper

                                    ' Example: after rows for FV/1 have matched, a row for FV/2
                                    ' stops the scan. FV/2 is then picked up from that point by
                                    ' the next invoice.
                                    If Nowy_Nr_dokumentu.Trim <> "" And Nowy_Nr_dokumentu.Trim <> Akt_Nr_dokumentu.Trim Then
                                        Exit For
                                    Else
                                        Dim wrzuć_dane As Boolean

                                        If Akt_Nr_dokumentu <> Nr_dokumentu_upper Then
                                            ' A row whose number differs is still taken when the
                                            ' invoice number contains one of the registry words
                                            ' and also contains the row number. Example: invoice
                                            ' FV/1/KOR with the word KOR takes rows numbered FV/1.
                                            ' An empty word matches nothing.
                                            wrzuć_dane = _Tekst_rozbijany.Any(Function(tekst) tekst <> "" AndAlso InStr(Nr_dokumentu_upper, tekst, CompareMethod.Binary) > 0) AndAlso InStr(Nr_dokumentu_upper, Akt_Nr_dokumentu, CompareMethod.Binary) > 0
                                        Else
                                            wrzuć_dane = True
                                        End If

                                        If wrzuć_dane = True Then

                                            ' The first matched number is fixed, so later rows
                                            ' must carry that same number to keep the scan going.
                                            Nowy_Nr_dokumentu = Akt_Nr_dokumentu

                                            ' Pierwszy_wiersz is set to the last matched row, not the next one.
                                            ' That row is checked again for the next invoice and
                                            ' is skipped there unless the numbers match.
                                            Pierwszy_wiersz = i

                                            ' The row is reset so values such as VAT_Wal don't
                                            ' carry over from the previous row.
                                            _Pozycja_Dokumentu = Nothing

                                            ' The integer 0 is stored as the text "0", which is
                                            ' the rate used when neither P_12 nor P_12_XII is
                                            ' present.
                                            _Stawka_VAT = 0

                                            Pole_XML = El_pozycje.GetElementsByTagName("P_12")

                                            If Not IsNothing(Pole_XML) Then
                                                If Pole_XML.Count > 0 Then
                                                    _Stawka_VAT = Pole_XML(0).InnerText
                                                End If
                                            End If

                                            ' P_12_XII is read after P_12, so it wins when both
                                            ' are present.
                                            Pole_XML = El_pozycje.GetElementsByTagName("P_12_XII")

                                            If Not IsNothing(Pole_XML) Then
                                                If Pole_XML.Count > 0 Then
                                                    _Stawka_VAT = Pole_XML(0).InnerText
                                                End If
                                            End If

                                            ' Exempt, not-taxable and OO rates all get a zero
                                            ' rate. OO is flagged the same as ZW. A numeric "0"
                                            ' falls to the default branch and keeps the taxable
                                            ' flag.
                                            Select Case _Stawka_VAT.ToUpper
                                                Case "NP"
                                                    _Pozycja_Dokumentu.StawkaVAT = 0
                                                    _Pozycja_Dokumentu.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.NP
                                                Case "ZW"
                                                    _Pozycja_Dokumentu.StawkaVAT = 0
                                                    _Pozycja_Dokumentu.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.ZW
                                                Case "OO"
                                                    _Pozycja_Dokumentu.StawkaVAT = 0
                                                    _Pozycja_Dokumentu.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.ZW
                                                Case Else
                                                    ' The decimal point is turned into a comma before
                                                    ' the implicit conversion, so a value like "8.5"
                                                    ' converts correctly only under a culture that uses
                                                    ' a decimal comma.
                                                    _Pozycja_Dokumentu.StawkaVAT = _Stawka_VAT.Replace(".", ",")
                                                    _Pozycja_Dokumentu.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.Stawka_OpodatkowaniaVAT
                                            End Select

                                            Pole_XML = El_pozycje.GetElementsByTagName("P_11")

                                            If Not IsNothing(Pole_XML) Then
                                                If Pole_XML.Count > 0 Then
                                                    ' The same comma precondition applies to the net and
                                                    ' gross amounts.
                                                    _Pozycja_Dokumentu.Netto_Wal = CDbl(Pole_XML(0).InnerText.Replace(".", ","))
                                                End If
                                            End If

                                            Pole_XML = El_pozycje.GetElementsByTagName("P_11A")

                                            If Not IsNothing(Pole_XML) Then
                                                If Pole_XML.Count > 0 Then
                                                    _Pozycja_Dokumentu.Brutto_Wal = CDbl(Pole_XML(0).InnerText.Replace(".", ","))
                                                End If
                                            End If

                                            ' Corrections keep amounts negative: 100 becomes -100,
                                            ' while -100 stays as it is.
                                            If _Dokument_VAT.Korekta = JK_Bibliotekax_4.JK_Struktury._Tak_Nie.TAK AndAlso _Pozycja_Dokumentu.Netto_Wal > 0 Then
                                                _Pozycja_Dokumentu.Netto_Wal = _Pozycja_Dokumentu.Netto_Wal * -1
                                            End If

                                            If _Dokument_VAT.Korekta = JK_Bibliotekax_4.JK_Struktury._Tak_Nie.TAK AndAlso _Pozycja_Dokumentu.Brutto_Wal > 0 Then
                                                _Pozycja_Dokumentu.Brutto_Wal = _Pozycja_Dokumentu.Brutto_Wal * -1
                                            End If

                                            If _Pozycja_Dokumentu.VAT_Wal Is Nothing AndAlso _Pozycja_Dokumentu.Netto_Wal IsNot Nothing AndAlso _Pozycja_Dokumentu.Brutto_Wal IsNot Nothing Then
                                                ' Example: gross 123.00 and net 100.00 give 23.00,
                                                ' and the same amounts on a correction give -23.00.
                                                ' Halves round away from zero.
                                                _Pozycja_Dokumentu.VAT_Wal = Math.Round(_Pozycja_Dokumentu.Brutto_Wal.Value - _Pozycja_Dokumentu.Netto_Wal.Value, 2, MidpointRounding.AwayFromZero)
                                            End If

                                            _Dokument_VAT.Pozycje_AddNew(_Pozycja_Dokumentu)

                                        End If
                                    End If
                                Catch ex As Exception
                                    JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                End Try

                            Next i

                            ' The document is added even when no row matched it.
                            _DokumentyVAT.AddNew(_Dokument_VAT)

                            ' Lets the progress caption repaint between invoices.
                            Windows.Forms.Application.DoEvents()

                        Next El_FAktury

                    Catch ex As Exception
                        ' An invoice that can't be read stops the load with a message, and
                        ' saving stays disabled.
                        Throw
                    End Try

                    JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                    ' The second pass works on the raw text. It starts after the first
                    ' FakturaWiersz opening tag, built from the prefix fields, and cuts at the
                    ' FakturaWierszCtrl closing tag.
                    Dim Faktura_Wiersz As String = Mid(Zawartosc_pliku, InStr(Zawartosc_pliku, przedrostek & "FakturaWiersz>") + Len(przedrostek & "FakturaWiersz>"))

                    ' If the closing control tag is missing, InStr returns 0 and Mid gets a length
                    ' of -1. That throws and ends the load with the version recognition error
                    ' after all invoices were built.
                    Faktura_Wiersz = Mid(Faktura_Wiersz, 1, InStr(Faktura_Wiersz, przyrostek & "FakturaWierszCtrl>") - 1).Trim

                    Faktura_Wiersz = Faktura_Wiersz.Replace("<FakturaWiersz>", "")

                    ' After the opening tags are removed, splitting on the closing tag leaves one
                    ' piece of text per row.
                    Dim Faktura_Wiersz_() As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_Split(Faktura_Wiersz, "</FakturaWiersz>", StringSplitOptions.None)

                    Dim poz_P_2B As Integer
                    Dim nr_faktury As String
                    Dim Wiersz_tekst As String

                    For Each Wiersz_tekst In Faktura_Wiersz_
                        poz_P_2B = InStr(Wiersz_tekst, "<P_2B>")

                        If poz_P_2B > 0 Then
                            ' The number between <P_2B> and </P_2B> is taken as written, without
                            ' trimming or uppercasing.
                            nr_faktury = Mid(Wiersz_tekst, InStr(Wiersz_tekst, "<P_2B>") + Len("<P_2B>"))
                            nr_faktury = Mid(nr_faktury, 1, InStr(nr_faktury, "</P_2B>") - 1)

                            ' A null document array is replaced by an empty one, so the loop
                            ' simply doesn't run.
                            For nr_dok As Integer = 0 To If(_DokumentyVAT.Dokumenty_VAT, New JK_Struktury.Dokument_VAT_Class() {}).Length - 1

                                Dim _Dokument_VAT As JK_Struktury.Dokument_VAT_Class = _DokumentyVAT.Dokumenty_VAT(nr_dok)

                                ' Unlike the row matching above, this comparison is exact and
                                ' case-sensitive.
                                If _Dokument_VAT.NrDokumentu = nr_faktury Then

                                    ' Everything in the row after </P_2B>, trimmed and ended with
                                    ' "^", becomes the Dekretacja_Tekst of a new additional
                                    ' amount.
                                    _Dokument_VAT.KwotaDodatkowa_AddNew(New JK_Struktury.KwotyDodatkowe_Class.KwotaDodatkowa_Class With {.Dekretacja_Tekst = Mid(Wiersz_tekst, InStr(Wiersz_tekst, "</P_2B>") + Len("</P_2B>")).Trim & "^"})

                                    ' Stores the updated document back at its index in the array.
                                    _DokumentyVAT.Dokumenty_VAT(nr_dok) = _Dokument_VAT

                                    ' Only the first document with that number gets the row.
                                    Exit For

                                End If
                            Next nr_dok
                        End If
                    Next

                    Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                    ' The same count is shown twice in the caption.
                    If IsNothing(_DokumentyVAT.Dokumenty_VAT) Then
                        Me.Button_Wczytaj.Text = "Otwórz plik JPK FA XML, liczba faktur: 0 (0)"
                    Else
                        Me.Button_Wczytaj.Text = "Otwórz plik JPK FA XML, liczba faktur: " & _DokumentyVAT.Dokumenty_VAT.Length & " (" & _DokumentyVAT.Dokumenty_VAT.Length & ")"
                    End If

                    Me.Button_Zapisz.Refresh()

                    ' This is the only place saving gets enabled, so any exception above leaves it
                    ' disabled.
                    Me.Button_Zapisz.Enabled = True

                Catch ex As Exception

                    ' Catches parse and processing errors from the XML stage. It shows the version
                    ' recognition message and resets the caption.
                    Call JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)

                    Call JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Bibliotekax_4.JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Bibliotekax_4.JK_Funkcje_Graficzne._Ikona._error, "", "Błąd rozpoznania wersji pliku||" & ex.Message, "", _
                        JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona._Button_OK, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, True, -1, System.Windows.Forms.DialogResult.OK, -1, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, Nothing)

                    Me.Button_Wczytaj.Text = "Otwórz plik JPK FA XML"

                End Try

            Catch ex As Exception

                ' Catches errors from choosing the encoding and reading the file, and shows the
                ' XML read message.
                Call JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)

                Call JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Bibliotekax_4.JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Bibliotekax_4.JK_Funkcje_Graficzne._Ikona._error, "", "Błąd odczytu pliku XML||" & ex.Message, "", _
                    JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona._Button_OK, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, True, -1, System.Windows.Forms.DialogResult.OK, -1, "", JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, Nothing)

                Me.Button_Wczytaj.Text = "Otwórz plik JPK FA XML"

            End Try

            ' Runs after both success and failure, once a file has been chosen.
            Call JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()

            ' Hiding happens here even when a catch has already hidden the progress window.
            Call JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)

        End If

    End Sub

#End Region


End Class
