' Loads a JPK_FA invoice file that the user picks into tbl_Faktury_FA, one 33-slot string array
' per invoice, by searching and slicing the raw text rather than parsing it as XML. It works in
' stages. First it cuts the header currency and schema version out of the text and strips optional
' namespace prefixes. Then it splits each Faktura element into one tag per line and copies its
' values into fixed slots, and finally attaches the FakturaWiersz rows to invoices by number.
' Registry settings choose the file encoding, line separator, address layout and whether P_15 is
' kept. Button_Zapisz is enabled only when every stage completes; each failure shows a message,
' hides the progress window and leaves saving disabled.
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text
Imports System.Windows
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Xml
Imports ICDNBase.CDNBaseClass
Imports ICDNHeal.CDNHealClass
Imports ICDNHeal.CDNHealClass.TRODZAKI
Imports ICDNHeal.CDNHealClass.TRODZAKI.ZAKI.PASEK
Imports ICDNHeal.CDNHealClass.TRODZAKI.ZAKI.ROZRACHUNKI
Imports ICDNRVAT.CDNRVATClass
Imports ICDNRVAT.CDNRVATClass.TRDEKLVAT
Imports ICDNRVAT.CDNRVATClass.TRDEKLVAT.DEKL
Imports ICDNRVAT.CDNRVATClass.TRDEKLVAT.DEKL.EWIDENCJA
Imports IOP_KASBOLib.IOP_SAXML
Imports IOP_KASBOLib.IOP_SAXML.TRPLIKXML
Imports JK_Bibliotekax_4

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta
    ''' <summary>
    ''' Runs entirely on the UI thread, since it touches controls and opens a modal dialog; the
    ''' progress window and DoEvents calls keep the form repainting while a large file is read. When
    ''' it returns, the form fields it writes (tbl_Faktury_FA, wersja_XML, liczba_faktur,
    ''' przedrostek, przyrostek) hold this file's results.
    ''' </summary>
    Private Sub Wczytaj_PLIK()
        Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
        ' The result holders are replaced before the dialog opens, so a cancelled or failed load
        ' never leaves the previous file's invoices in place, and saving stays disabled until the
        ' whole file has been read.
        _DataTable_FA = New DataTable
        Button_Zapisz.Enabled = False
        OpenFileDialog1.Filter = "Plik XML|*.xml"
        ' The dialog leaves FileName unchanged on Cancel, so this placeholder also serves as the
        ' cancel marker tested below.
        OpenFileDialog1.FileName = "*.xml"
        OpenFileDialog1.ShowDialog()
        Refresh()

        ' PLN is used only when the file names no currency; a value found later in the header or
        ' inside an invoice replaces it.
        Dim KodWaluty As String = "PLN"
        tbl_Faktury_FA = New ArrayList

        Dim blad As Boolean = False

        ' The setting is trimmed and upper-cased before the comparison, so tak, Tak or TAK all
        ' enable storing P_15; any other text leaves slot 29 empty.
        Dim P_15_tak As Boolean = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Pole P_15 zawiera kwotę sprzedaży VAT Marża", False).ToString.Trim.ToUpper = "TAK"


        ' Only a real file selection goes on; on Cancel the method ends having just cleared the
        ' previous results.
        If OpenFileDialog1.FileName <> "*.xml" Then

            ' Progress is shown before reading starts, so each catch below and the final call can
            ' hide it again.
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            Dim k As System.Text.Encoding
            Dim Plik_tekst As StreamReader

            Dim Zawartosc_pliku As String = ""

            Try
                ' The encoding name comes from the registry, and an unknown name makes GetEncoding
                ' throw, which is reported by the outermost catch as a file read error. The reader
                ' is created with byte order mark detection on, so a file that starts with a BOM
                ' is decoded by that mark instead of the configured encoding.
                k = System.Text.Encoding.GetEncoding(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kodowanie znaków <Windows-1250/UTF-8>", False))
                Plik_tekst = New StreamReader(OpenFileDialog1.FileName, k, True)
                Zawartosc_pliku = Plik_tekst.ReadToEnd
                Plik_tekst.Close()

                Try

                    ' The search text leaves out the opening angle bracket, so a prefixed header
                    ' tag such as tns:DomyslnyKodWaluty still matches; prefixes are stripped only
                    ' later. Example: from DomyslnyKodWaluty>EUR</..., the Mid after the tag
                    ' yields EUR</..., and cutting before the first < leaves EUR.
                    Dim pp As Integer = InStr(Zawartosc_pliku, "DomyslnyKodWaluty>")
                    If pp > 0 Then
                        KodWaluty = Mid(Zawartosc_pliku, pp + Len("DomyslnyKodWaluty>")).Trim
                        ' If no < follows the currency text, InStr returns 0, Mid receives a
                        ' length of -1 and throws, and the file is reported as a version
                        ' recognition error.
                        KodWaluty = Mid(KodWaluty, 1, InStr(KodWaluty, "<") - 1)
                    ElseIf InStr(Zawartosc_pliku, "KodWaluty>") > 0 Then
                        ' "KodWaluty>" also matches the end of "DomyslnyKodWaluty>", so this
                        ' branch is reached only when the header tag is absent. A file with no
                        ' currency tag at all keeps PLN.
                        pp = InStr(Zawartosc_pliku, "KodWaluty>")
                        KodWaluty = Mid(Zawartosc_pliku, pp + "KodWaluty>".Length).Trim
                        KodWaluty = Mid(KodWaluty, 1, InStr(KodWaluty, "<") - 1)
                    End If

                    ' The schema version is read from the first wersjaSchemy attribute in the
                    ' text. For wersjaSchemy="1-0" the three steps cut to the attribute, skip past
                    ' its first quote and stop before the next one, giving 1-0. If the attribute
                    ' is missing, InStr returns 0 and Mid throws on a start of 0, so the version
                    ' recognition catch reports the file.
                    wersja_XML = Mid(Zawartosc_pliku, InStr(Zawartosc_pliku, "wersjaSchemy="""))
                    wersja_XML = Mid(wersja_XML, InStr(wersja_XML, """") + 1)
                    wersja_XML = Mid(wersja_XML, 1, InStr(wersja_XML, """") - 1)

                    Dim Separator As String
                    ' A setting value of 1 picks CRLF and anything else picks LF; the chosen
                    ' string is what each invoice's text is split on below.
                    Separator = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Separator <1 - CRLF / 2 - LF>", False).ToString.Trim = "1", vbCrLf, vbLf)

                    'kasuj przedrostki jesli istnieja
                    If kasuj_przedrostki = True Then
                        ' The listed namespace prefixes are removed in lower and upper case from
                        ' opening and closing tags, and then so is the prefix currently held in
                        ' przedrostek and przyrostek. Afterwards both are reset to a bare < and
                        ' </, so every later tag match in this method compares plain names. When
                        ' the flag is off, both keep their current values and all tags below are
                        ' matched with them.
                        Zawartosc_pliku = Zawartosc_pliku.Replace("<tns:", "<").Replace("</tns:", "</").Replace("<TNS:", "<").Replace("</TNS:", "</")

                        Zawartosc_pliku = Zawartosc_pliku.Replace("<etd:", "<").Replace("</etd:", "</").Replace("<ETD:", "<").Replace("</ETD:", "</")

                        Zawartosc_pliku = Zawartosc_pliku.Replace("<nsvat:", "<").Replace("</nsvat:", "</").Replace("<NSVAT:", "<").Replace("</NSVAT:", "</")

                        Zawartosc_pliku = Zawartosc_pliku.Replace("<q1:", "<").Replace("</q1:", "</").Replace("<Q1:", "<").Replace("</Q1:", "</")

                        Zawartosc_pliku = Zawartosc_pliku.Replace("<ns:", "<").Replace("</ns:", "</").Replace("<NS:", "<").Replace("</NS:", "</")

                        Zawartosc_pliku = Zawartosc_pliku.Replace(przedrostek, "<").Replace(przyrostek, "</")
                        przedrostek = "<"
                        przyrostek = "</"

                    End If

                    ' Deletes this exact pair of tns and etd namespace declarations from the root
                    ' element text; declarations written any other way are left in place, which
                    ' does not affect the text searches that follow.
                    Zawartosc_pliku = Zawartosc_pliku.Replace(" xmlns:tns=""http://jpk.mf.gov.pl/wzor/2016/03/09/03095/"" xmlns:etd=""http://crd.gov.pl/xml/schematy/dziedzinowe/mf/2016/01/25/eD/DefinicjeTypy/""", "")

                    Try
                        ' Only schema version 1-0 is accepted. For any other value the progress
                        ' window is hidden here, because Exit Sub skips the hide call at the end
                        ' of the method; the invoice list stays empty and saving stays disabled.
                        Select Case wersja_XML
                            Case "1-0"
                                wersja_XML = "1-0"
                            Case Else
                                'powinien mieć wersję 1-0
                                JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                                JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Funkcje_Graficzne._Ikona._error, "Błąd!", "|To nie jest plik JPK_FA!||Przerywam wczytywanie!", "", JK_Funkcje_Graficzne._Button_Ikona._Button_OK, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, Nothing)
                                Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
                                Exit Sub
                        End Select

                        Try
                            ' The invoice section runs from the first Faktura tag up to the
                            ' FakturaCtrl tag, so FakturaWiersz rows placed after FakturaCtrl are
                            ' not part of the invoice loop; they are handled separately after it.
                            Dim Zawartosc_ostatniej As String = Mid(Zawartosc_pliku, InStr(Zawartosc_pliku, IIf(wersja_XML = "1-0", przedrostek & "Faktura", przedrostek & "SprzedazWiersz"))).Trim
                            Zawartosc_ostatniej = Mid(Zawartosc_ostatniej, 1, InStr(Zawartosc_ostatniej, IIf(wersja_XML = "1-0", przedrostek & "FakturaCtrl", przedrostek & "SprzedazCtrl")) - 1).Trim


                            ' Used only for the progress label.
                            Dim Faktura_licznik As Integer = 0

                            ' Each pass handles one invoice. After parsing, the remaining text is
                            ' cut so that it starts at that invoice's closing tag. The next search
                            ' for the opening tag cannot match there, because the closing tag has
                            ' a slash after the <, so it finds the following invoice. Example: in
                            ' </Faktura><Faktura>..., the search returns the position of the
                            ' second tag.
                            Do
                                Dim pocz0 As Integer = InStr(Zawartosc_ostatniej, IIf(wersja_XML = "1-0", przedrostek & "Faktura", przedrostek & "SprzedazWiersz"))
                                If pocz0 > 0 Then
                                    Zawartosc_ostatniej = Mid(Zawartosc_ostatniej, pocz0)
                                    ' The invoice text ends where its closing Faktura tag begins,
                                    ' so it holds the opening tag and all the child elements.
                                    Dim Zawartosc_aktualnej As String = Mid(Zawartosc_ostatniej, 1, InStr(Zawartosc_ostatniej, IIf(wersja_XML = "1-0", przyrostek & "Faktura>", przyrostek & "SprzedazWiersz")))

                                    ' CDATA wrappers are unwrapped so that values look like plain
                                    ' element text: the sequence ><![CDATA[ becomes > and ]]></
                                    ' becomes </.
                                    If InStr(Zawartosc_aktualnej, "><![CDATA[") > 0 Then
                                        Zawartosc_aktualnej = Zawartosc_aktualnej.Replace("]]></", "</")
                                        Zawartosc_aktualnej = Zawartosc_aktualnej.Replace("><![CDATA[", ">")
                                    End If


                                    ' A file written without line breaks gets a CRLF between each
                                    ' pair of adjacent tags, e.g. <P_1>x</P_1><P_2A> becomes two
                                    ' lines, so the split yields one element per tag. Text that
                                    ' already contains CRLF between tags is left as it is. Trim on
                                    ' each tag and value later removes any CR or LF that the
                                    ' chosen separator leaves behind.
                                    If InStr(Zawartosc_aktualnej, ">" & vbCrLf & "<") = 0 Then
                                        Zawartosc_aktualnej = Zawartosc_aktualnej.Replace("><", ">" & vbCrLf & "<")
                                    End If

                                    Dim Zawartosc_aktualnej_() As String = Zawartosc_aktualnej.Split(Separator)
                                    ' Each invoice is a fresh 33-slot array indexed by position.
                                    ' Slot 0 holds P_1 and slot 1 P_2A, the invoice number later
                                    ' matched against rows. Slot 2 holds P_3A or P_3C, slots 3 to
                                    ' 5 address parts, slot 6 P_4B or P_5A plus P_5B, and slots 7
                                    ' to 19 amounts. Then come 20 RodzajFaktury, 21
                                    ' NrFaKorygowanej, 23 currency, 24 the unsplit address, 25
                                    ' P_6, 26 the joined rows, and 27 to 32 the remaining optional
                                    ' fields. Slots are preset to empty strings, so unfilled
                                    ' fields are never Nothing.
                                    Dim Faktura(32) As String
                                    For i As Integer = 0 To 32
                                        Faktura(i) = ""
                                    Next

                                    Faktura_licznik += 1
                                    ' Counts an invoice when it starts, so the label shows the one
                                    ' being read.
                                    JK_Progres.Label.Text = "Wczytywanie faktur: " & Faktura_licznik

                                    ' Read once per invoice; it decides how the P_3B or P_3D
                                    ' address is divided into slots 3 to 5.
                                    Dim Typ_kodowania As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Typ kodowania adresu", False).ToString.Trim

                                    For Each pojedyncza In Zawartosc_aktualnej_
                                        Try
                                            ' Lets the progress label and the form repaint between
                                            ' the lines of a long file.
                                            My.Application.DoEvents()

                                            If InStr(pojedyncza, ">") > 0 Then
                                                ' The tag is everything up to the first >, e.g.
                                                ' <P_1> from <P_1>value</P_1>; the value is what
                                                ' remains of the line after its opening and closing
                                                ' tags are removed.
                                                Dim Tag_ost As String = Mid(pojedyncza, 1, InStr(pojedyncza, ">")).Trim
                                                Select Case Tag_ost
                                                    ' The invoice's own opening tag needs no action;
                                                    ' giving it a case keeps it out of Case Else.
                                                    Case przedrostek & "Faktura>"

                                                    Case przedrostek & "KodWaluty>"
                                                        ' A currency inside an invoice overwrites the shared
                                                        ' variable. It therefore stays in force for later
                                                        ' invoices that have no KodWaluty of their own, not
                                                        ' only for this one.
                                                        KodWaluty = pojedyncza.Replace(przedrostek & "KodWaluty>", "").Replace(przyrostek & "KodWaluty>", "").Trim
                                                    Case przedrostek & "P_1>"
                                                        Faktura(0) = pojedyncza.Replace(przedrostek & "P_1>", "").Replace(przyrostek & "P_1>", "").Trim
                                                    Case przedrostek & "P_2A>"
                                                        Faktura(1) = pojedyncza.Replace(przedrostek & "P_2A>", "").Replace(przyrostek & "P_2A>", "").Trim
                                                    Case przedrostek & "P_3A>"
                                                        ' For sales the name comes from P_3A and for
                                                        ' purchases from P_3C; either one lands in slot 2
                                                        ' with any CDATA markers removed.
                                                        If ComboBox_ImportDoRejestru.Text <> "Zakupu" Then
                                                            Faktura(2) = pojedyncza.Replace(przedrostek & "P_3A>", "").Replace(przyrostek & "P_3A>", "").Replace("<![CDATA[", "").Replace("]]>", "").Trim
                                                        End If
                                                    Case przedrostek & "P_3C>"
                                                        If ComboBox_ImportDoRejestru.Text = "Zakupu" Then
                                                            Faktura(2) = pojedyncza.Replace(przedrostek & "P_3C>", "").Replace(przyrostek & "P_3C>", "").Replace("<![CDATA[", "").Replace("]]>", "").Trim
                                                        End If
                                                    ' The case value is evaluated when the Select
                                                    ' reaches it, so only the address tag for the chosen
                                                    ' register enters this branch, and the other address
                                                    ' tag falls to Case Else.
                                                    Case If(ComboBox_ImportDoRejestru.Text <> "Zakupu", przedrostek & "P_3B>", przedrostek & "P_3D>")
                                                        ' The buyer's address for sales, the seller's (P_3D)
                                                        ' for the purchase register.
                                                        Dim Adres_tmp As String
                                                        If ComboBox_ImportDoRejestru.Text <> "Zakupu" Then
                                                            Adres_tmp = pojedyncza.Replace(przedrostek & "P_3B>", "").Replace(przyrostek & "P_3B>", "").Trim
                                                        Else
                                                            Adres_tmp = pojedyncza.Replace(przedrostek & "P_3D>", "").Replace(przyrostek & "P_3D>", "").Trim
                                                        End If

                                                        ' The text after the last comma is taken as the
                                                        ' country. If it has at most 3 characters it is
                                                        ' treated as a code and passed to JK_Oddaj_Kraj_ISO;
                                                        ' otherwise it is kept as written. Example: for
                                                        ' STREET, 00-000 CITY, XX the final part XX has 2
                                                        ' characters and goes through the lookup. An address
                                                        ' without commas uses its whole text here.
                                                        Dim Adres() As String = Adres_tmp.Split(",")

                                                        'uzupelnienie kraju - ISO
                                                        Dim xKraj As String
                                                        If Not Len(Adres(Adres.Length - 1).Trim) > 3 Then
                                                            xKraj = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_ISO(Adres(Adres.Length - 1).Trim)
                                                        Else
                                                            xKraj = Adres(Adres.Length - 1).Trim
                                                        End If
                                                        Faktura(30) = xKraj

                                                        '-------------------------------------------------------------------------------------------

                                                        If InStr(Adres_tmp, "<![CDATA[") > 0 Then
                                                            ' CDATA markers are stripped only now, after the
                                                            ' country was taken, so they do not reach the
                                                            ' address slots.
                                                            Adres_tmp = Adres_tmp.Replace("<![CDATA[", "").Replace("]]>", "")
                                                            Adres_tmp = Adres_tmp.Trim
                                                        End If

                                                        Try
                                                            ' A setting value that is not 0, 1 or -1 matches no
                                                            ' case and leaves slots 3 to 5 and 24 empty.
                                                            Select Case Typ_kodowania
                                                                Case "0"
                                                                    ' Without a comma, layout 0 puts the first 6
                                                                    ' characters in slot 3, the next word in slot 4 and
                                                                    ' the text after that word in slot 5. Example:
                                                                    ' 00-000 CITY STREET 1 gives 00-000, CITY and STREET
                                                                    ' 1. Slot 5 is found by searching for the first
                                                                    ' occurrence of the city text anywhere in the
                                                                    ' address.
                                                                    If InStr(Adres_tmp, ",") = 0 Then
                                                                        Dim czesc_adresu As String = Mid(Adres_tmp, 1, 6).Trim
                                                                        Faktura(3) = czesc_adresu
                                                                        czesc_adresu = Mid(Adres_tmp.Trim, 7).Trim
                                                                        czesc_adresu = Mid(czesc_adresu, 1, InStr(czesc_adresu.Trim, " ")).Trim
                                                                        Faktura(4) = czesc_adresu
                                                                        Dim miasto As String = czesc_adresu
                                                                        czesc_adresu = Mid(Adres_tmp, InStr(Adres_tmp, miasto) + miasto.Length).Trim
                                                                        Faktura(5) = czesc_adresu
                                                                    Else
                                                                        ' With a comma, the text before the first comma goes
                                                                        ' to slot 5; after the comma, the first word goes to
                                                                        ' slot 3 and the rest to slot 4. Example: STREET 1,
                                                                        ' 00-000 CITY gives 00-000, CITY and STREET 1.
                                                                        Dim czesc_adresu As String = Mid(Adres_tmp, InStr(Adres_tmp, ",") + 1).Trim
                                                                        czesc_adresu = Mid(czesc_adresu, 1, InStr(czesc_adresu, " ")).Trim
                                                                        Faktura(3) = czesc_adresu
                                                                        czesc_adresu = Mid(Adres_tmp, InStr(Adres_tmp, ",") + 1).Trim
                                                                        czesc_adresu = Mid(czesc_adresu, InStr(czesc_adresu, " ")).Trim
                                                                        Faktura(4) = czesc_adresu
                                                                        czesc_adresu = Mid(Adres_tmp, 1, InStr(Adres_tmp, ",") - 1).Trim
                                                                        Faktura(5) = czesc_adresu
                                                                    End If
                                                                ' Without ^ or a comma, layout 1 splits the same way
                                                                ' as layout 0. With a comma but no ^, the part
                                                                ' before the comma goes to slot 4, the part after it
                                                                ' to slot 5, and slot 3 is left empty.
                                                                Case "1"
                                                                    If InStr(Adres_tmp, "^") = 0 Then
                                                                        If InStr(Adres_tmp, ",") = 0 Then
                                                                            Dim czesc_adresu As String = Mid(Adres_tmp, 1, 6).Trim
                                                                            Faktura(3) = czesc_adresu
                                                                            czesc_adresu = Mid(Adres_tmp.Trim, 7).Trim
                                                                            czesc_adresu = Mid(czesc_adresu, 1, InStr(czesc_adresu.Trim, " ")).Trim
                                                                            Faktura(4) = czesc_adresu
                                                                            Dim miasto As String = czesc_adresu
                                                                            czesc_adresu = Mid(Adres_tmp, InStr(Adres_tmp, miasto) + miasto.Length).Trim
                                                                            Faktura(5) = czesc_adresu
                                                                        Else
                                                                            Dim czesc_adresu As String = Mid(Adres_tmp, 1, InStr(Adres_tmp, ",") - 1).Trim
                                                                            Faktura(4) = czesc_adresu
                                                                            czesc_adresu = Mid(Adres_tmp, InStr(Adres_tmp, ",") + 1).Trim
                                                                            Faktura(5) = czesc_adresu
                                                                            Faktura(3) = ""
                                                                        End If
                                                                    Else
                                                                        'kraj^nr^kod^miejscowosc <-- pojedynczy adres
                                                                        Dim czesc_adresu As String = Mid(Adres_tmp, 1, InStr(Adres_tmp, "^") - 1).Trim
                                                                        ' The code puts the text before the first ^ in slot
                                                                        ' 5, the text between the first and second ^ in slot
                                                                        ' 3 and the text after the last ^ in slot 4.
                                                                        ' Example: A^B^C^D gives slot 5 A, slot 3 B and slot
                                                                        ' 4 D, and C is not stored. With a single ^ the
                                                                        ' second search returns 0, Mid gets a length of -1
                                                                        ' and throws, and the catch below stores the whole
                                                                        ' text in slot 24.
                                                                        Faktura(5) = czesc_adresu
                                                                        czesc_adresu = Mid(Adres_tmp, InStr(Adres_tmp.Trim, "^") + 1).Trim
                                                                        czesc_adresu = Mid(czesc_adresu, 1, InStr(czesc_adresu.Trim, "^") - 1).Trim
                                                                        Faktura(3) = czesc_adresu
                                                                        czesc_adresu = Mid(Adres_tmp, InStrRev(Adres_tmp, "^") + 1).Trim
                                                                        Faktura(4) = czesc_adresu
                                                                    End If
                                                                ' Layout -1 keeps the whole address unsplit in slot
                                                                ' 24.
                                                                Case "-1"
                                                                    'wszystko do ul w P_3B ?
                                                                    Faktura(3) = ""
                                                                    Faktura(4) = ""
                                                                    Faktura(5) = ""
                                                                    Faktura(24) = Adres_tmp
                                                            End Select

                                                        Catch ex As Exception
                                                            ' Any slicing error falls back to the -1 layout, so
                                                            ' a malformed address does not abort the invoice.
                                                            Faktura(3) = ""
                                                            Faktura(4) = ""
                                                            Faktura(5) = ""
                                                            Faktura(24) = Adres_tmp
                                                        End Try
                                                    Case przedrostek & "P_4B>"
                                                        ' P_4B fills slot 6 only for the purchase register.
                                                        ' For sales, slot 6 is built by appending P_5A and
                                                        ' then P_5B in file order, e.g. XX and 1234567890
                                                        ' give XX1234567890.
                                                        If ComboBox_ImportDoRejestru.Text = "Zakupu" Then
                                                            Faktura(6) = pojedyncza.Replace(przedrostek & "P_4B>", "").Replace(przyrostek & "P_4B>", "").Trim
                                                        End If
                                                    Case przedrostek & "P_5A>"
                                                        If ComboBox_ImportDoRejestru.Text <> "Zakupu" Then
                                                            'jesli nie jest zakupem to dodaj
                                                            Faktura(6) &= pojedyncza.Replace(przedrostek & "P_5A>", "").Replace(przyrostek & "P_5A>", "").Trim
                                                        End If
                                                    Case przedrostek & "P_5B>"
                                                        If ComboBox_ImportDoRejestru.Text <> "Zakupu" Then
                                                            'jesli nie jest zakupem to dodaj
                                                            Faktura(6) &= pojedyncza.Replace(przedrostek & "P_5B>", "").Replace(przyrostek & "P_5B>", "").Trim
                                                        End If
                                                    Case przedrostek & "P_6>" 'Faktura(25) = data sprzedaży
                                                        Faktura(25) = pojedyncza.Replace(przedrostek & "P_6>", "").Replace(przyrostek & "P_6>", "").Trim
                                                    Case przedrostek & "P_15>"
                                                        ' Slot 29 receives P_15 only when the registry
                                                        ' setting read at the start is TAK.
                                                        If P_15_tak = True Then
                                                            Faktura(29) = pojedyncza.Replace(przedrostek & "P_15>", "").Replace(przyrostek & "P_15>", "").Trim.Replace("false", "") 'sprzedaży brutto
                                                        End If
                                                    Case przedrostek & "P_13_1>"
                                                        ' The literal text false is removed from amount
                                                        ' fields, so such a value becomes an empty string.
                                                        ' P_13_1 to P_13_5 and P_14_1 to P_14_5 alternate in
                                                        ' slots 7 to 16, P_13_6 and P_13_7 take slots 17 and
                                                        ' 18, and P_11 takes slot 19.
                                                        Faktura(7) = pojedyncza.Replace(przedrostek & "P_13_1>", "").Replace(przyrostek & "P_13_1>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_14_1>"
                                                        Faktura(8) = pojedyncza.Replace(przedrostek & "P_14_1>", "").Replace(przyrostek & "P_14_1>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_13_2>"
                                                        Faktura(9) = pojedyncza.Replace(przedrostek & "P_13_2>", "").Replace(przyrostek & "P_13_2>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_14_2>"
                                                        Faktura(10) = pojedyncza.Replace(przedrostek & "P_14_2>", "").Replace(przyrostek & "P_14_2>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_13_3>"
                                                        Faktura(11) = pojedyncza.Replace(przedrostek & "P_13_3>", "").Replace(przyrostek & "P_13_3>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_14_3>"
                                                        Faktura(12) = pojedyncza.Replace(przedrostek & "P_14_3>", "").Replace(przyrostek & "P_14_3>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_13_4>"
                                                        Faktura(13) = pojedyncza.Replace(przedrostek & "P_13_4>", "").Replace(przyrostek & "P_13_4>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_14_4>"
                                                        Faktura(14) = pojedyncza.Replace(przedrostek & "P_14_4>", "").Replace(przyrostek & "P_14_4>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_13_5>"
                                                        Faktura(15) = pojedyncza.Replace(przedrostek & "P_13_5>", "").Replace(przyrostek & "P_13_5>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_14_5>"
                                                        Faktura(16) = pojedyncza.Replace(przedrostek & "P_14_5>", "").Replace(przyrostek & "P_14_5>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_13_6>"
                                                        Faktura(17) = pojedyncza.Replace(przedrostek & "P_13_6>", "").Replace(przyrostek & "P_13_6>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_13_7>"
                                                        Faktura(18) = pojedyncza.Replace(przedrostek & "P_13_7>", "").Replace(przyrostek & "P_13_7>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_11>"
                                                        Faktura(19) = pojedyncza.Replace(przedrostek & "P_11>", "").Replace(przyrostek & "P_11>", "").Trim.Replace("false", "")
                                                    Case przedrostek & "P_16>", przedrostek & "P_17>", przedrostek & "P_18>", przedrostek & "P_19>", przedrostek & "P_20>", przedrostek & "P_21>", przedrostek & "P_23>", przedrostek & "P_106E_2>", przedrostek & "P_106E_3>"
                                                        'nie rob z tym nic, wejsciowka
                                                    Case przedrostek & "RodzajFaktury>"
                                                        Faktura(20) = pojedyncza.Replace(przedrostek & "RodzajFaktury>", "").Replace(przyrostek & "RodzajFaktury>", "").Trim
                                                    Case przedrostek & "PrzyczynaKorekty>"
                                                    'nic nie robie
                                                    Case przedrostek & "NrFaKorygowanej>"
                                                        Faktura(21) = pojedyncza.Replace(przedrostek & "NrFaKorygowanej>", "").Replace(przyrostek & "NrFaKorygowanej>", "").Trim
                                                    Case przedrostek & "OkresFaKorygowanej>"

                                                    Case przedrostek & "ZSI_TerminPlatnosci>"
                                                        ' Slots 27 and 28 hold ZSI_TerminPlatnosci and
                                                        ' ZSI_IdKlient as plain text, and slots 31 and 32
                                                        ' take the KodDokumentuKSEF and DataWyslaniaKSEF
                                                        ' values the same way.
                                                        Faktura(27) = pojedyncza.Replace(przedrostek & "ZSI_TerminPlatnosci>", "").Replace(przyrostek & "ZSI_TerminPlatnosci>", "").Trim
                                                        Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                                    Case przedrostek & "ZSI_IdKlient>"
                                                        Faktura(28) = pojedyncza.Replace(przedrostek & "ZSI_IdKlient>", "").Replace(przyrostek & "ZSI_IdKlient>", "").Trim
                                                        Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                                    Case przedrostek & "KodDokumentuKSEF>"
                                                        Faktura(31) = pojedyncza.Replace(przedrostek & "KodDokumentuKSEF>", "").Replace(przyrostek & "KodDokumentuKSEF>", "").Trim
                                                        JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                                    Case przedrostek & "DataWyslaniaKSEF>"
                                                        Faktura(32) = pojedyncza.Replace(przedrostek & "DataWyslaniaKSEF>", "").Replace(przyrostek & "DataWyslaniaKSEF>", "").Trim
                                                        JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                                    Case Else
                                                        Call JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                                End Select

                                            End If
                                        Catch ex As Exception
                                            ' A failure on any line hides progress, names the
                                            ' failing tag when the line has one, and sets blad.
                                            ' Both loops then stop and the method exits without
                                            ' enabling saving, so tbl_Faktury_FA holds only the
                                            ' invoices finished before the failing one.
                                            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                                            If InStr(pojedyncza, ">") > 0 Then
                                                JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Funkcje_Graficzne._Ikona._error, "Błąd dekodowania danych pliku XML", "|Pole: " & Mid(pojedyncza, 1, InStr(pojedyncza, ">")).Trim & "||" & ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona._Button_OK, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, Nothing)
                                            Else
                                                JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Funkcje_Graficzne._Ikona._error, "Błąd dekodowania danych pliku XML", "|" & ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona._Button_OK, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, Nothing)
                                            End If
                                            Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
                                            blad = True
                                        End Try
                                        If blad = True Then Exit For

                                    Next

                                    ' The current invoice is not added when one of its lines
                                    ' failed.
                                    If blad = True Then Exit Do
                                    ' The currency is stamped after all lines are read, so a
                                    ' KodWaluty inside the invoice counts wherever it appears
                                    ' within it.
                                    Faktura(23) = KodWaluty
                                    ' The list holds this array itself, so the row step can later
                                    ' extend slot 26 through the same reference.
                                    tbl_Faktury_FA.Add(Faktura)
                                    ' If no closing tag follows, the loop ends after this invoice.
                                    If InStr(Zawartosc_ostatniej, przyrostek & "Faktura>") > 0 Then
                                        Zawartosc_ostatniej = Mid(Zawartosc_ostatniej, InStr(Zawartosc_ostatniej, przyrostek & "Faktura>"))
                                    Else
                                        Exit Do
                                    End If
                                Else
                                    Exit Do
                                End If
                            Loop

                            Application.DoEvents()

                            ' This error path hides progress itself, because Exit Sub skips the
                            ' final hide.
                            If blad = True Then
                                JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                                Exit Sub
                            End If


                            Dim Liczba_faktur_tmp As String
                            ' The declared invoice count sits between the LiczbaFaktur tags. When
                            ' the tag is missing or its text is not an integer, the slicing or
                            ' CInt throws and the catch below reports a decoding error, so saving
                            ' stays disabled.
                            Liczba_faktur_tmp = Mid(Zawartosc_pliku, InStr(Zawartosc_pliku, przedrostek & "LiczbaFaktur>") + Len(przedrostek & "LiczbaFaktur>"))
                            Liczba_faktur_tmp = Mid(Liczba_faktur_tmp, 1, InStr(Liczba_faktur_tmp, przyrostek & "LiczbaFaktur>") - 1).Trim
                            liczba_faktur = CInt(Liczba_faktur_tmp)

                            ' The row text runs from just after the first FakturaWiersz opening
                            ' tag to the FakturaWierszCtrl closing tag. The remaining opening tags
                            ' are deleted and the text is split on the closing tag, so each piece
                            ' holds one row's child elements. The last piece, with the control
                            ' totals, has no P_2B and is skipped.
                            Dim Faktura_Wiersz As String = Mid(Zawartosc_pliku, InStr(Zawartosc_pliku, przedrostek & "FakturaWiersz>") + Len(przedrostek & "FakturaWiersz>"))
                            Faktura_Wiersz = Mid(Faktura_Wiersz, 1, InStr(Faktura_Wiersz, przyrostek & "FakturaWierszCtrl>") - 1).Trim

                            Faktura_Wiersz = Faktura_Wiersz.Replace(przedrostek & "FakturaWiersz>", "")

                            Dim Faktura_Wiersz_() As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_Split(Faktura_Wiersz, przyrostek & "FakturaWiersz>", StringSplitOptions.None)

                            Dim poz_P_2B As Integer
                            Dim nr_faktury As String
                            ' Each row is attached to the first invoice whose slot 1 equals the
                            ' row's P_2B text exactly. Rows with no matching invoice are dropped,
                            ' and when invoice numbers repeat, only the first such invoice gets
                            ' rows.
                            For Each Pojedyncza_Faktura_Wiersz In Faktura_Wiersz_
                                poz_P_2B = InStr(Pojedyncza_Faktura_Wiersz, przedrostek & "P_2B>")
                                If poz_P_2B > 0 Then
                                    nr_faktury = Mid(Pojedyncza_Faktura_Wiersz, InStr(Pojedyncza_Faktura_Wiersz, przedrostek & "P_2B>") + Len(przedrostek & "P_2B>"))
                                    nr_faktury = Mid(nr_faktury, 1, InStr(nr_faktury, przyrostek & "P_2B>") - 1)

                                    For Each Faktura In tbl_Faktury_FA
                                        Dim Fak() As String = Faktura
                                        If Fak(1) = nr_faktury Then
                                            ' Everything after the row's closing P_2B tag is
                                            ' trimmed and appended with a ^ terminator, e.g. two
                                            ' rows for one invoice give ROW1^ROW2^. Fak refers to
                                            ' the same array stored in the list, so the change
                                            ' shows there without re-adding it.
                                            Fak(26) &= Mid(Pojedyncza_Faktura_Wiersz, InStr(Pojedyncza_Faktura_Wiersz, przyrostek & "P_2B>") + Len(przyrostek & "P_2B>")).Trim & "^"
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next

                            ' Shows the declared count beside the number actually read, e.g.
                            ' liczba faktur: 12 (12); if the two differ, the file's declared count
                            ' and the parsed list disagree.
                            Button_Wczytaj.Text = "Otwórz plik JPK FA XML, liczba faktur: " & liczba_faktur & " (" & tbl_Faktury_FA.Count & ")"
                            Button_Zapisz.Refresh()

                            ' This is the only place saving is enabled, so every stage above must
                            ' have completed.
                            Button_Zapisz.Enabled = True
                        Catch ex As Exception
                            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                            JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Funkcje_Graficzne._Ikona._error, "", "Błąd dekodowania danych pliku XML||" & ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona._Button_OK, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, Nothing)
                            Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
                        End Try
                    Catch ex As Exception
                        ' Catches failures in the version check block that occur outside the inner
                        ' try.
                        JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                        JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Funkcje_Graficzne._Ikona._error, "", "Błąd importu stawek VAT||" & ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona._Button_OK, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, Nothing)
                        Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
                    End Try

                Catch ex As Exception
                    ' Catches errors from the header currency, version, separator and prefix
                    ' steps, such as a missing version attribute.
                    JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                    JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Funkcje_Graficzne._Ikona._error, "", "Błąd rozpoznania wersji pliku||" & ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona._Button_OK, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, Nothing)
                    Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
                End Try

            Catch ex As Exception
                ' Catches file read errors, including an unknown encoding name or a file that
                ' cannot be opened.
                JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Funkcje_Graficzne._Ikona._error, "", "Błąd odczytu pliku XML||" & ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona._Button_OK, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona._Button_Brak, Nothing)
                Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
            End Try

            ' Hides progress on the normal path and after each catch that only reports an error;
            ' the early exits hide it themselves.
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)

        End If
    End Sub

End Class
