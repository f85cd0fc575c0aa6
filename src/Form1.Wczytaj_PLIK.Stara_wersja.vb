' Lets the user pick a JPK_FA XML file, reads it whole as text and turns each invoice record into
' a 33-element string array added to tbl_Faktury_FA, enabling Button_Zapisz only when the whole
' pass succeeds. Parsing uses string searches, not an XML parser: namespace prefixes are
' optionally stripped, the invoice block is cut out, each record is split into one tag per line,
' and each line is matched by its opening tag to a fixed array slot. Registry settings choose the
' file encoding, the line separator, how addresses are split and whether P_15 is kept. After the
' records, the declared invoice count is read and each FakturaWiersz row is attached to the
' invoice whose number matches its P_2B. The form fields przedrostek, przyrostek,
' kasuj_przedrostki, wersja_XML and liczba_faktur are read or set along the way.
Imports System.IO
Imports System.Text
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_ImportVAT_JPK.Module_OPT

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta
   ''' <summary>
   ''' Every handled failure shows a message, hides the progress window and restores the button
   ''' caption, and the user can simply retry.
   ''' </summary>
   Private Sub Wczytaj_PLIK()
      Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
      _DataTable_FA = New DataTable
      ' Save is disabled before anything is read, so a cancelled or failed load leaves nothing
      ' savable until a later pass finishes.
      Button_Zapisz.Enabled = False
      OpenFileDialog1.Filter = "Plik XML|*.xml"
      OpenFileDialog1.FileName = "*.xml"
      ' A cancelled dialog leaves FileName as the preset *.xml mask, which the If below treats as
      ' no file chosen, so nothing else runs.
      OpenFileDialog1.ShowDialog()
      Refresh()

      Dim separator As String
      Dim przerwano As Boolean = False
      Dim wal As String = "PLN"
      ' The registry text is trimmed and upper-cased, so tak, Tak and TAK all switch on storing
      ' the P_15 amount in slot 29.
      Dim p_15_vat_marza As Boolean = IIf(JK_Rejestry.Rejestr_Odczytaj("Pole P_15 zawiera kwotę sprzedaży VAT Marża").ToString.Trim.ToUpper = "TAK", True, False)
      ' The list is reset on every call, even when the dialog is cancelled, so invoices from an
      ' earlier file never mix with a new one.
      tbl_Faktury_FA = New ArrayList


      If Not OpenFileDialog1.FileName = "*.xml" Then
         JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
         Dim tekst As String = ""
         Try
            ' The third StreamReader argument lets a byte order mark in the file override the
            ' encoding named in the registry; an unknown encoding name throws and ends in the
            ' outermost catch.
            Dim StreamKodowanie As System.Text.Encoding = Encoding.GetEncoding(JK_Rejestry.Rejestr_Odczytaj("Kodowanie znaków <Windows-1250/UTF-8>"))
            Dim sr As StreamReader = New StreamReader(OpenFileDialog1.FileName, StreamKodowanie, True)
            tekst = sr.ReadToEnd
            sr.Close()
            Try
               ' DomyslnyKodWaluty> is tested first because it also contains KodWaluty>. The text
               ' between the tag and the next < becomes the currency, e.g. DomyslnyKodWaluty>EUR<
               ' gives EUR; with no < after it, Mid gets length -1 and throws into the version
               ' recognition catch.
               Dim pos As Integer = InStr(tekst, "DomyslnyKodWaluty>")
               If pos > 0 Then
                  wal = Mid(tekst, pos + Len("DomyslnyKodWaluty>")).Trim
                  wal = Mid(wal, 1, InStr(wal, "<") - 1)
               ElseIf InStr(tekst, "KodWaluty>") > 0 Then
                  ' A file with no currency tag at all keeps the default.
                  pos = InStr(tekst, "KodWaluty>")
                  wal = Mid(tekst, pos + "KodWaluty>".Length).Trim
                  wal = Mid(wal, 1, InStr(wal, "<") - 1)
               End If
               ' The value between the quotes after wersjaSchemy= is taken, e.g.
               ' wersjaSchemy="1-0" gives 1-0. If the attribute is absent InStr returns 0 and Mid
               ' with start 0 throws, which ends in the version recognition catch.
               wersja_XML = Mid(tekst, (InStr(tekst, "wersjaSchemy=""")))
               wersja_XML = Mid(wersja_XML, (InStr(wersja_XML, """") + 1))
               wersja_XML = Mid(wersja_XML, 1, InStr(wersja_XML, """") - 1)
               ' Any value other than 1 selects LF. CR or LF characters left around a line after
               ' splitting are removed by the Trim calls on each line.
               separator = IIf(JK_Rejestry.Rejestr_Odczytaj("Separator <1 - CRLF / 2 - LF>").ToString.Trim = "1", vbCrLf, vbLf)

               ' Stripping the known prefixes in both letter cases makes tag names plain, so one
               ' set of lookups works for files written with or without them.
               If kasuj_przedrostki Then
                  tekst = tekst.Replace("<tns:", "<").Replace("</tns:", "</").Replace("<TNS:", "<").Replace("</TNS:", "</")
                  tekst = tekst.Replace("<etd:", "<").Replace("</etd:", "</").Replace("<ETD:", "<").Replace("</ETD:", "</")
                  tekst = tekst.Replace("<nsvat:", "<").Replace("</nsvat:", "</").Replace("<NSVAT:", "<").Replace("</NSVAT:", "</")
                  tekst = tekst.Replace("<q1:", "<").Replace("</q1:", "</").Replace("<Q1:", "<").Replace("</Q1:", "</")
                  tekst = tekst.Replace("<ns:", "<").Replace("</ns:", "</").Replace("<NS:", "<").Replace("</NS:", "</")


                  ' The configured prefix pair is stripped last and only then reset to the bare <
                  ' and </, so every later tag search matches the stripped text; resetting first
                  ' would turn these Replace calls into no-ops.
                  tekst = tekst.Replace(przedrostek, "<").Replace(przyrostek, "</")
                  przedrostek = "<"
                  przyrostek = "</"

               End If

               ' The two namespace declarations are removed only when they appear exactly as this
               ' single string; other spacing or order leaves them in place.
               tekst = tekst.Replace(" xmlns:tns=""http://jpk.mf.gov.pl/wzor/2016/03/09/03095/"" xmlns:etd=""http://crd.gov.pl/xml/schematy/dziedzinowe/mf/2016/01/25/eD/DefinicjeTypy/""", "")

               Try
                  ' Only schema version 1-0 is accepted. The other branch hides the progress
                  ' window itself, because Exit Sub skips the hide call at the end of the method.
                  Select Case wersja_XML
                     Case "1-0"
                        wersja_XML = "1-0"
                     Case Else
                        JK_Progres_Ukryj(JK_Progres)
                        JK_Komunikat(_Tlo.Tlo3, _Ikona.Error_Blad, "Błąd!", "|To nie jest plik JPK_FA!||Przerywam wczytywanie!")
                        Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
                        Exit Sub
                  End Select
                  Try
                     ' The version is always 1-0 here, so each IIf picks the Faktura tags. The
                     ' block runs from the first <Faktura to just before the first FakturaCtrl
                     ' tag, which keeps everything from that tag on, including FakturaWiersz rows
                     ' placed after it, out of the record loop even though their names also start
                     ' with Faktura.
                     Dim dane_fa As String = Mid(tekst, InStr(tekst, IIf(wersja_XML = "1-0", przedrostek & "Faktura", przedrostek & "SprzedazWiersz"))).Trim
                     dane_fa = Mid(dane_fa, 1, InStr(dane_fa, IIf(wersja_XML = "1-0", przedrostek & "FakturaCtrl", przedrostek & "SprzedazCtrl")) - 1).Trim   ' wycinam same dane bez nagłówka i stopki
                     Dim licznik As Integer = 0
                     Dim pozycja As Integer
                     ' Each pass parses one record: move dane_fa to the next <Faktura, slice up to
                     ' the closing tag, fill an array, then advance dane_fa to that closing tag.
                     ' Because </Faktura> does not contain <Faktura, the next search finds the
                     ' following record.
                     Do
                        pozycja = InStr(dane_fa, IIf(wersja_XML = "1-0", przedrostek & "Faktura", przedrostek & "SprzedazWiersz"))
                        If pozycja > 0 Then
                           dane_fa = Mid(dane_fa, pozycja)
                           ' The Mid length equals the position of </Faktura>, so the slice ends
                           ' with the < of the closing tag and the closing line never matches a
                           ' case below.
                           Dim dane As String = Mid(dane_fa, 1, InStr(dane_fa, IIf(wersja_XML = "1-0", przyrostek & "Faktura>", przyrostek & "SprzedazWiersz")))

                           ' CDATA wrappers are removed for the whole record here; the name and
                           ' address cases still strip any that remain on their own line.
                           If InStr(dane, "><![CDATA[") > 0 Then   ' usuwam pole CDATA
                              dane = dane.Replace("]]></", "</")
                              dane = dane.Replace("><![CDATA[", ">")
                           End If
                           ' A record written on one line gets a CRLF between adjacent tags so the
                           ' split yields one element per tag. The check looks only for CRLF, so
                           ' LF-only files also get CRLFs added.
                           If InStr(dane, ">" & vbCrLf & "<") = 0 Then dane = dane.Replace("><", ">" & vbCrLf & "<")
                           Dim wiersze() As String = dane.Split(separator)   ' dzielę na poszczególne pola
                           ' Slot 23 gets the currency and slot 26 the FakturaWiersz text after
                           ' this loop; a slot whose tag is absent stays an empty string.
                           Dim pola(32) As String


                           For i = 0 To 32
                              pola(i) = "" ' wyzeruj pole
                           Next


                           licznik += 1
                           JK_Progres.Label.Text = "Wczytywanie faktur: " & licznik
                           ' Read once per record. The values 0, 1 and -1 select the address
                           ' schemes below; any other value leaves slots 3, 4, 5 and 24 empty.
                           Dim naClient As String = JK_Rejestry.Rejestr_Odczytaj("Typ kodowania adresu").ToString.Trim
                           For Each w In wiersze
                              Dim wiersz As Object = w
                              Try
                                 My.Application.DoEvents()
                                 If InStr(w, ">") > 0 Then
                                    ' The opening tag is everything up to the first >, trimmed,
                                    ' e.g. <P_2A>FV/1</P_2A> gives <P_2A>. Lines without > store
                                    ' nothing.
                                    Dim przedrostek_nazwa_pola_bez_przyrostka As String = Mid(w, 1, InStr(w, ">")).Trim ' uzyskuję przedrostek pola 
                                    Dim przedrostek_nazwa_pola As String = Mid(w, 1, InStr(w, ">")).Trim ' uzyskuję przedrostek pola                              
                                    ' Matching is by exact opening tag, so an element with
                                    ' attributes or an unstripped prefix falls through to Case
                                    ' Else and stores nothing. Each value is the line with its
                                    ' opening and closing tags removed.
                                    Select Case przedrostek_nazwa_pola
                                       Case przedrostek & "Faktura>"
                                       ' wal is not reset per record, so a currency tag inside one
                                       ' record also applies to every later record that has no
                                       ' currency tag of its own.
                                       Case przedrostek & "KodWaluty>"
                                          wal = w.Replace(przedrostek & "KodWaluty>", "").Replace(przyrostek & "KodWaluty>", "").Trim()
                                       Case przedrostek & "P_1>"
                                          pola(0) = w.Replace(przedrostek & "P_1>", "").Replace(przyrostek & "P_1>", "").Trim()
                                       ' Slot 1 holds the invoice number that the FakturaWiersz
                                       ' pass later compares with P_2B.
                                       Case przedrostek & "P_2A>"
                                          pola(1) = w.Replace(przedrostek & "P_2A>", "").Replace(przyrostek & "P_2A>", "").Trim()
                                       ' Slot 2 is the counterparty name: P_3A, except for the
                                       ' purchase register (Zakupu), which uses P_3C.
                                       Case przedrostek & "P_3A>"
                                          If Not ComboBox_ImportDoRejestru.Text = "Zakupu" Then pola(2) = w.Replace(przedrostek & "P_3A>", "").Replace(przyrostek & "P_3A>", "").Replace("<![CDATA[", "").Replace("]]>", "").Trim()
                                       Case przedrostek & "P_3C>"
                                          If ComboBox_ImportDoRejestru.Text = "Zakupu" Then pola(2) = w.Replace(przedrostek & "P_3C>", "").Replace(przyrostek & "P_3C>", "").Replace("<![CDATA[", "").Replace("]]>", "").Trim()
                                       Case If(ComboBox_ImportDoRejestru.Text = "Zakupu", przedrostek & "P_3D>", przedrostek & "P_3B>")
                                          ' The buyer's address for sales, the seller's (P_3D) for
                                          ' the purchase register.
                                          Dim adres As String
                                          If Not ComboBox_ImportDoRejestru.Text = "Zakupu" Then
                                             adres = w.Replace(przedrostek & "P_3B>", "").Replace(przyrostek & "P_3B>", "").Trim()
                                          Else
                                             adres = w.Replace(przedrostek & "P_3D>", "").Replace(przyrostek & "P_3D>", "").Trim()
                                          End If

                                          ' The country is the last comma-separated part, read
                                          ' before CDATA is stripped. A part of up to three
                                          ' characters is passed to JK_NIP.JK_Oddaj_Kraj_ISO, and
                                          ' a longer one is stored as it is, e.g. 00-950 Warszawa,
                                          ' PL passes PL. An address without commas yields its
                                          ' whole text as that part.
                                          Dim split() As String = adres.Split(",")
                                          Dim kraj_iso As String
                                          If Not Len(split(split.Length - 1).Trim) > 3 Then
                                             kraj_iso = JK_NIP.JK_Oddaj_Kraj_ISO(split(split.Length - 1).Trim)
                                          Else
                                             kraj_iso = split(split.Length - 1).Trim
                                          End If
                                          pola(30) = kraj_iso


                                          If InStr(adres, "<![CDATA[") > 0 Then
                                             adres = adres.Replace("<![CDATA[", "").Replace("]]>", "")
                                             adres = adres.Trim
                                          End If


                                          Try
                                             If naClient = "0" Then
                                                ' Scheme 0 without a comma expects a six-character
                                                ' postal code first: 00-950 Warszawa ul. Prosta 1
                                                ' gives slot 3 = 00-950, slot 4 = Warszawa (the
                                                ' first word after it) and slot 5 = ul. Prosta 1
                                                ' (the text after that word's first occurrence).
                                                If InStr(adres, ",") = 0 Then    ' całość adresu w jednym ciągu znaków bez rozdzielenia przecinkiem
                                                   Dim kod As String = Mid(adres, 1, 6).Trim
                                                   pola(3) = kod
                                                   kod = Mid(adres.Trim, 7).Trim
                                                   kod = Mid(kod, 1, InStr(kod.Trim, " ")).Trim
                                                   pola(4) = kod
                                                   Dim fraza_usun As String = kod
                                                   kod = Mid(adres, InStr(adres, fraza_usun) + fraza_usun.Length).Trim
                                                   pola(5) = kod
                                                Else
                                                   ' With a comma, the street is before the first comma
                                                   ' and the code and city after it: ul. Prosta 1,
                                                   ' 00-950 Warszawa gives 5 = ul. Prosta 1, 3 = 00-950
                                                   ' and 4 = Warszawa. Any later part, such as a
                                                   ' country, stays in slot 4.
                                                   Dim kod As String = Mid(adres, InStr(adres, ",") + 1).Trim
                                                   kod = Mid(kod, 1, InStr(kod, " ")).Trim
                                                   pola(3) = kod
                                                   kod = Mid(adres, InStr(adres, ",") + 1).Trim
                                                   kod = Mid(kod, (InStr(kod, " ")) + 0).Trim
                                                   pola(4) = kod
                                                   kod = Mid(adres, 1, InStr(adres, ",") - 1).Trim
                                                   pola(5) = kod
                                                End If
                                             Else
                                                If naClient = "1" Then
                                                   ' Scheme 1 without ^ splits a comma-free address as
                                                   ' scheme 0 does. With a comma it puts the first part
                                                   ' in slot 4 and the rest in slot 5 and leaves slot 3
                                                   ' empty, e.g. Warszawa, ul. Prosta 1.
                                                   If InStr(adres, "^") = 0 Then
                                                      If InStr(adres, ",") = 0 Then
                                                         Dim kod As String = Mid(adres, 1, 6).Trim
                                                         pola(3) = kod
                                                         kod = Mid(adres.Trim, 7).Trim
                                                         kod = Mid(kod, 1, InStr(kod.Trim, " ")).Trim
                                                         pola(4) = kod
                                                         Dim fraza_usun As String = kod
                                                         kod = Mid(adres, InStr(adres, fraza_usun) + fraza_usun.Length).Trim
                                                         pola(5) = kod
                                                      Else
                                                         Dim kod As String = Mid(adres, 1, InStr(adres, ",") - 1).Trim
                                                         pola(4) = kod
                                                         kod = Mid(adres, InStr(adres, ",") + 1).Trim
                                                         pola(5) = kod
                                                         pola(3) = ""
                                                      End If
                                                   Else
                                                      ' adresy rozdzielone znakiem ^
                                                      Dim kod As String = Mid(adres, 1, InStr(adres, "^") - 1).Trim
                                                      ' ul. Prosta 1^00-950^Warszawa gives 5 = ul. Prosta
                                                      ' 1, 3 = 00-950 and 4 = the text after the last ^.
                                                      ' With a single ^, the second search finds none, Mid
                                                      ' gets length -1 and throws, and the catch below
                                                      ' stores the whole address in slot 24.
                                                      pola(5) = kod
                                                      kod = Mid(adres, InStr(adres.Trim, "^") + 1).Trim
                                                      kod = Mid(kod, 1, InStr(kod.Trim, "^") - 1).Trim
                                                      pola(3) = kod
                                                      kod = Mid(adres, InStrRev(adres, "^") + 1).Trim
                                                      pola(4) = kod
                                                   End If
                                                Else
                                                   ' Scheme -1 keeps the address unsplit in slot 24.
                                                   If naClient = "-1" Then
                                                      pola(3) = ""
                                                      pola(4) = ""
                                                      pola(5) = ""
                                                      pola(24) = adres
                                                   End If
                                                End If
                                             End If
                                          Catch ex As Exception
                                             ' Any split failure, such as a negative Mid length,
                                             ' falls back to the unsplit address in slot 24 with
                                             ' the parts cleared, so the load continues.
                                             pola(3) = ""
                                             pola(4) = ""
                                             pola(5) = ""
                                             pola(24) = adres
                                          End Try

                                       Case przedrostek & "P_4B>"
                                          ' Slot 6 is the tax number: P_4B for the purchase
                                          ' register; otherwise P_5A and P_5B are appended in file
                                          ' order, so AB and 123 give AB123.
                                          If ComboBox_ImportDoRejestru.Text = "Zakupu" Then pola(6) = w.Replace(przedrostek & "P_4B>", "").Replace(przyrostek & "P_4B>", "").Trim()
                                       Case przedrostek & "P_5A>"
                                          If Not ComboBox_ImportDoRejestru.Text = "Zakupu" Then
                                             pola(6) &= w.Replace(przedrostek & "P_5A>", "").Replace(przyrostek & "P_5A>", "").Trim()
                                          End If
                                       Case przedrostek & "P_5B>"
                                          If Not ComboBox_ImportDoRejestru.Text = "Zakupu" Then
                                             pola(6) &= w.Replace(przedrostek & "P_5B>", "").Replace(przyrostek & "P_5B>", "").Trim()
                                          End If
                                       Case przedrostek & "P_6>"
                                          pola(25) = w.Replace(przedrostek & "P_6>", "").Replace(przyrostek & "P_6>", "").Trim()
                                       Case przedrostek & "P_15>"
                                          ' When the registry flag is off, P_15 stores nothing.
                                          If p_15_vat_marza = True Then ' Pole P_15 zawiera kwotę sprzedaży VAT Marża
                                             pola(29) = w.Replace(przedrostek & "P_15>", "").Replace(przyrostek & "P_15>", "").Trim.Replace("false", "")

                                          End If
                                       Case przedrostek & "P_13_1>"
                                          ' Slots 7 to 18 take the P_13_n and P_14_n amounts in
                                          ' pairs (P_13_1 in 7, P_14_1 in 8, up to P_13_5 and
                                          ' P_14_5 in 15 and 16), then P_13_6 and P_13_7 in 17 and
                                          ' 18. Each occurrence of the text false is deleted, so a
                                          ' value of false becomes empty.
                                          pola(7) = w.Replace(przedrostek & "P_13_1>", "").Replace(przyrostek & "P_13_1>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_14_1>"
                                          pola(8) = w.Replace(przedrostek & "P_14_1>", "").Replace(przyrostek & "P_14_1>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_13_2>"
                                          pola(9) = w.Replace(przedrostek & "P_13_2>", "").Replace(przyrostek & "P_13_2>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_14_2>"
                                          pola(10) = w.Replace(przedrostek & "P_14_2>", "").Replace(przyrostek & "P_14_2>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_13_3>"
                                          pola(11) = w.Replace(przedrostek & "P_13_3>", "").Replace(przyrostek & "P_13_3>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_14_3>"
                                          pola(12) = w.Replace(przedrostek & "P_14_3>", "").Replace(przyrostek & "P_14_3>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_13_4>"
                                          pola(13) = w.Replace(przedrostek & "P_13_4>", "").Replace(przyrostek & "P_13_4>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_14_4>"
                                          pola(14) = w.Replace(przedrostek & "P_14_4>", "").Replace(przyrostek & "P_14_4>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_13_5>"
                                          pola(15) = w.Replace(przedrostek & "P_13_5>", "").Replace(przyrostek & "P_13_5>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_14_5>"
                                          pola(16) = w.Replace(przedrostek & "P_14_5>", "").Replace(przyrostek & "P_14_5>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_13_6>"
                                          pola(17) = w.Replace(przedrostek & "P_13_6>", "").Replace(przyrostek & "P_13_6>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_13_7>"
                                          pola(18) = w.Replace(przedrostek & "P_13_7>", "").Replace(przyrostek & "P_13_7>", "").Trim.Replace("false", "")
                                       Case przedrostek & "P_11>"
                                          pola(19) = w.Replace(przedrostek & "P_11>", "").Replace(przyrostek & "P_11>", "").Trim.Replace("false", "")
                                       ' These tags share an empty branch: they are matched and
                                       ' stored nowhere.
                                       Case przedrostek & "P_16>",
                                       przedrostek & "P_17>",
                                       przedrostek & "P_18>",
                                       przedrostek & "P_19>",
                                       przedrostek & "P_20>",
                                       przedrostek & "P_21>",
                                       przedrostek & "P_23>",
                                       przedrostek & "P_106E_2>",
                                       przedrostek & "P_106E_3>"
                                       Case przedrostek & "RodzajFaktury>"
                                          pola(20) = w.Replace(przedrostek & "RodzajFaktury>", "").Replace(przyrostek & "RodzajFaktury>", "").Trim()
                                       ' PrzyczynaKorekty and OkresFaKorygowanej are matched and
                                       ' stored nowhere; only NrFaKorygowanej reaches slot 21.
                                       Case przedrostek & "PrzyczynaKorekty>"
                                       Case przedrostek & "NrFaKorygowanej>"
                                          pola(21) = w.Replace(przedrostek & "NrFaKorygowanej>", "").Replace(przyrostek & "NrFaKorygowanej>", "").Trim()
                                       Case przedrostek & "OkresFaKorygowanej>"
                                       ' Slots 27, 28, 31 and 32 take the ZSI and KSEF tags.
                                       Case przedrostek & "ZSI_TerminPlatnosci>"
                                          pola(27) = w.Replace(przedrostek & "ZSI_TerminPlatnosci>", "").Replace(przyrostek & "ZSI_TerminPlatnosci>", "").Trim()
                                          oo()
                                       Case przedrostek & "ZSI_IdKlient>"
                                          pola(28) = w.Replace(przedrostek & "ZSI_IdKlient>", "").Replace(przyrostek & "ZSI_IdKlient>", "").Trim()
                                          oo()

                                       Case przedrostek & "KodDokumentuKSEF>"
                                          pola(31) = w.Replace(przedrostek & "KodDokumentuKSEF>", "").Replace(przyrostek & "KodDokumentuKSEF>", "").Trim()
                                          oo()
                                       Case przedrostek & "DataWyslaniaKSEF>"
                                          pola(32) = w.Replace(przedrostek & "DataWyslaniaKSEF>", "").Replace(przyrostek & "DataWyslaniaKSEF>", "").Trim()
                                          oo()

                                       ' Unrecognised tags store nothing in pola.
                                       Case Else  ' reszta pól ignorowana
                                          przedrostek_nazwa_pola_bez_przyrostka = Mid(w, 1, InStr(w, ">")).Trim ' uzyskuję przedrostek pola 
                                          oo()
                                          oo()

                                    End Select
                                 End If
                              Catch ex As Exception
                                 ' problem z dekodowaniem danych XML
                                 JK_Progres_Ukryj(JK_Progres)
                                 ' The message names the failing tag when the line has one.
                                 ' przerwano then stops the line loop, the record loop and finally
                                 ' the method, so Button_Zapisz stays disabled.
                                 If Not InStr(w, ">") = 0 Then
                                    JK_Komunikat(_Tlo.Tlo3, _Ikona.Error_Blad, "Błąd dekodowania danych pliku XML", "|Pole: " & Mid(w, 1, InStr(w, ">")).Trim & "||" & ex.Message)
                                 Else
                                    JK_Komunikat(_Tlo.Tlo3, _Ikona.Error_Blad, "Błąd dekodowania danych pliku XML", "|" & ex.Message)
                                 End If
                                 Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
                                 przerwano = True
                              End Try
                              If przerwano Then Exit For

                           Next

                           If przerwano Then Exit Do
                           ' Set after all lines, so it is the last currency seen up to and
                           ' including this record, or the file default.
                           pola(23) = wal
                           ' The array reference is stored, so the FakturaWiersz pass below can
                           ' fill slot 26 of the same array.
                           tbl_Faktury_FA.Add(pola)
                           ' No further closing tag means the last record has been read.
                           If InStr(dane_fa, przyrostek & "Faktura>") > 0 Then
                              dane_fa = Mid(dane_fa, InStr(dane_fa, przyrostek & "Faktura>"))
                           Else
                              Exit Do
                           End If
                        Else
                           Exit Do
                        End If
                     Loop
                     Application.DoEvents()
                     ' Records added before an abort stay in tbl_Faktury_FA, but save remains
                     ' disabled.
                     If przerwano Then
                        JK_Progres_Ukryj(JK_Progres)
                        Exit Sub
                     End If

                     ' Pole 26 = Info o wygenerowaniu faktury 2
                     Dim czytaj_liczba_faktur As String = Mid(tekst, InStr(tekst, przedrostek & "LiczbaFaktur>") + Len(przedrostek & "LiczbaFaktur>"))
                     ' The declared count from the LiczbaFaktur tags is shown beside the parsed
                     ' count in the button caption, so a mismatch is visible to the user.
                     czytaj_liczba_faktur = Mid(czytaj_liczba_faktur, 1, InStr(czytaj_liczba_faktur, przyrostek & "LiczbaFaktur>") - 1).Trim
                     liczba_faktur = czytaj_liczba_faktur

                     ' The row section runs from after the first opening FakturaWiersz tag to just
                     ' before the closing FakturaWierszCtrl tag. The remaining opening tags are
                     ' deleted and JK_Split gets the closing FakturaWiersz tag as separator,
                     ' giving one piece per row; the control section ends up in a piece without
                     ' P_2B.
                     Dim czytaj_FaktuWiersz As String = Mid(tekst, InStr(tekst, przedrostek & "FakturaWiersz>") + Len(przedrostek & "FakturaWiersz>"))
                     czytaj_FaktuWiersz = Mid(czytaj_FaktuWiersz, 1, InStr(czytaj_FaktuWiersz, przyrostek & "FakturaWierszCtrl>") - 1).Trim
                     czytaj_FaktuWiersz = czytaj_FaktuWiersz.Replace(przedrostek & "FakturaWiersz>", "")
                     Dim FakturaWiersz_tab() As String = JK_Split(czytaj_FaktuWiersz, przyrostek & "FakturaWiersz>", StringSplitOptions.None)

                     ' A row without P_2B is skipped.
                     For Each w In FakturaWiersz_tab   ' przelatuję przez linie P_2B - informacja o wygenerowaniu faktury
                        Dim pozycja_p2b = InStr(w, przedrostek & "P_2B>")
                        If pozycja_p2b > 0 Then
                           Dim szukana_faktura As String = Mid(w, InStr(w, przedrostek & "P_2B>") + Len(przedrostek & "P_2B>"))
                           szukana_faktura = Mid(szukana_faktura, 1, InStr(szukana_faktura, przyrostek & "P_2B>") - 1)
                           ' The search stops at the first invoice whose slot 1 equals the P_2B
                           ' number exactly. A row with no match is dropped, and with duplicate
                           ' numbers only the first invoice collects rows.
                           For Each t As String() In tbl_Faktury_FA
                              If t(1) = szukana_faktura Then
                                 ' Everything after </P_2B> is appended with a trailing ^, so an
                                 ' invoice with two rows holds row1^row2^ in slot 26.
                                 t(26) &= Mid(w, InStr(w, przyrostek & "P_2B>") + Len(przyrostek & "P_2B>")).Trim & "^"
                                 Exit For
                              End If
                           Next
                        End If
                     Next

                     ' Reached only when no record aborted, this is the only place Button_Zapisz
                     ' is enabled.
                     Button_Wczytaj.Text = "Otwórz plik JPK FA XML, liczba faktur: " & liczba_faktur & " (" & tbl_Faktury_FA.Count & ")"
                     Button_Zapisz.Refresh()
                     Button_Zapisz.Enabled = True
                  Catch ex As Exception
                     ' problem z dekodowaniem danych XML
                     JK_Progres_Ukryj(JK_Progres)
                     ' Each catch names the stage that failed: record parsing here, then the
                     ' version check, reading the currency, version and prefixes, and reading the
                     ' file in the outer ones.
                     JK_Komunikat(_Tlo.Tlo3, _Ikona.Error_Blad, "", "Błąd dekodowania danych pliku XML||" & ex.Message)
                     Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
                  End Try
               Catch ex As Exception
                  ' problem z wczytaniem pliku dla tego kodowania
                  JK_Progres_Ukryj(JK_Progres)
                  JK_Komunikat(_Tlo.Tlo3, _Ikona.Error_Blad, "", "Błąd importu stawek VAT||" & ex.Message)
                  Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
               End Try
            Catch ex As Exception
               ' błąd rozpoznania wersji pliku
               JK_Progres_Ukryj(JK_Progres)
               JK_Komunikat(_Tlo.Tlo3, _Ikona.Error_Blad, "", "Błąd rozpoznania wersji pliku||" & ex.Message)
               Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
            End Try
         Catch ex As Exception
            ' błąd odczytu danych z pliku jako są
            JK_Progres_Ukryj(JK_Progres)
            ' Covers the registry encoding name and the file read itself, e.g. an unknown encoding
            ' name or a file that cannot be opened.
            JK_Komunikat(_Tlo.Tlo3, _Ikona.Error_Blad, "", "Błąd odczytu pliku XML||" & ex.Message)
            Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
         End Try

         ' Runs after every path without Exit Sub, including the handled errors, which have
         ' already hidden the window themselves.
         JK_Progres_Ukryj(JK_Progres)
      End If

   End Sub


End Class
