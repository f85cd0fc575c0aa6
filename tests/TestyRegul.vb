Imports System.IO
Imports System.Text.RegularExpressions
Imports JK_Bibliotekax_4
Imports NUnit.Framework

''' <summary>The rules and error paths the jobs rest on.</summary>
<TestFixture>
Public Class TestyRegul
    Inherits Test_Form1

    ' A copy of the test JPK_FA changed by pZmiana, in the temporary folder.
    Private Function Zmieniony_JPK_FA(ByVal pZmiana As Func(Of String, String)) As String
        ' The copy is named after the test method, so each test writes its own file and a later
        ' run of the same test overwrites it.
        Dim plik As String = Path.Combine(Path.GetTempPath, "JPK_FA_" & TestContext.CurrentContext.Test.MethodName & ".xml")
        File.WriteAllText(plik, pZmiana(File.ReadAllText(Dane("JPK_FA.xml"))))
        Return plik
    End Function

    <Test>
    Public Sub NIP_dzieli_sie_na_kraj_UE_i_numer()
        Dim podmiot As JK_Struktury.Podmiot = Nothing
        ' "DE 123-456-789" should give the country DE and the digits 123456789; the full NIP joins
        ' them with no space or hyphen.
        podmiot.NIP_rozbij_na_NIP_i_kraj("DE 123-456-789")
        Assert.That({podmiot.Nip_Kraj, podmiot.Nip, podmiot.Nip_Pelny}, [Is].EqualTo({"DE", "123456789", "DE123456789"}))

        ' A fresh value is used, so the empty country checked next can only come from this second
        ' call.
        podmiot = Nothing
        podmiot.NIP_rozbij_na_NIP_i_kraj("526-104-08-28")
        Assert.That({podmiot.Nip_Kraj, podmiot.Nip, podmiot.Nip_Pelny}, [Is].EqualTo({"", "5261040828", "5261040828"}))
    End Sub

    <TestCase("Nie"), TestCase("Tak")>
    Public Sub Bledny_NIP_jest_zglaszany_a_akronimem_jest_zapowiedziany_numer(ByVal pNowy_Format As String)
        Ustaw("Czy używać nowego formatu importu", pNowy_Format)
        ' Only the NIP is changed, and this is checked in both the old and the new reader.
        Dim plik As String = Zmieniony_JPK_FA(Function(t) t.Replace("5270000001", "5270000002"))
        F = Otworz_Form1()
        Klik(F, "Button_Wczytaj", plik)

        Klik(F, "Button_Zapisz")

        Assert.That(Log, Does.Contain("Błędny NIP: 5270000002 !"))
        ' The digits announced in the log must be exactly the acronym saved on the entry of
        ' FV/2/11/2026.
        Dim akronim As String = Regex.Match(Log, "Akronimem kontrahenta będzie: (\d+)").Groups(1).Value
        Assert.That(akronim, [Is].Not.Empty)
        Assert.That(Zapytanie("SELECT van_kntkod FROM cdn.vatnag WHERE van_dokument = 'FV/2/11/2026'").Rows(0)(0), [Is].EqualTo(akronim))
    End Sub

    <TestCase("0", "00-950", "Warszawa", "ul. Długa 5", "")>
    <TestCase("1", "", "ul. Długa 5", "00-950 Warszawa", "")>
    <TestCase("-1", "", "", "", "ul. Długa 5, 00-950 Warszawa")>
    Public Sub Typ_kodowania_adresu_dzieli_adres_w_starym_formacie(ByVal pTyp As String, ByVal pPole3 As String, ByVal pPole4 As String, ByVal pPole5 As String, ByVal pPole24 As String)
        Ustaw("Czy używać nowego formatu importu", "Nie")
        ' These settings outlive the test, since the set-up resets only the database and the
        ' format setting.
        Ustaw("Typ kodowania adresu", pTyp)
        F = Otworz_Form1()

        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))

        ' Reset once the file is read, so later tests start from type 0.
        Ustaw("Typ kodowania adresu", "0")
        Dim faktura As String() = CType(Pole(F, "tbl_Faktury_FA"), ArrayList)(0)
        ' Fields 3, 4, 5 and 24 of the first invoice are compared. Type 0 fills postcode, city and
        ' street. Type 1 puts the street in field 4 and "postcode city" in field 5. Type -1 leaves
        ' all three empty and keeps the whole address in field 24.
        Assert.That({faktura(3), faktura(4), faktura(5), faktura(24)}, [Is].EqualTo({pPole3, pPole4, pPole5, pPole24}))
    End Sub

    <Test>
    Public Sub Rejestr_zakupu_bierze_nazwe_i_adres_sprzedawcy()
        Ustaw("Czy używać nowego formatu importu", "Nie")
        F = Otworz_Form1()
        ' With the purchase register chosen, fields 2 to 6 are expected to hold the seller's name,
        ' postcode, city, street and NIP.
        CType(Pole(F, "ComboBox_ImportDoRejestru"), ComboBox).Text = "Zakupu"

        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))

        Dim faktura As String() = CType(Pole(F, "tbl_Faktury_FA"), ArrayList)(0)
        Assert.That({faktura(2), faktura(3), faktura(4), faktura(5), faktura(6)},
                    [Is].EqualTo({"Sprzedawca Testowy Sp. z o.o.", "61-001", "Poznań", "ul. Polna 1", "9990000000"}))
    End Sub

    <Test>
    Public Sub Stary_format_bez_kasowania_przedrostkow_daje_pozycje_faktur()
        Ustaw("Czy używać nowego formatu importu", "Nie")
        Ustaw("Kasuj przedrostki <Tak/Nie>", "Nie")
        Ustaw("Przedrostek TNS lub NSVAT", "tns")
        F = Otworz_Form1()

        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))

        ' The prefix settings are put back after the read, so later tests see the defaults.
        Ustaw("Kasuj przedrostki <Tak/Nie>", "Tak")
        Ustaw("Przedrostek TNS lub NSVAT", "NSVAT")
        Dim faktura As String() = CType(Pole(F, "tbl_Faktury_FA"), ArrayList)(0)
        ' Field 26 holds the text of the invoice's positions.
        Assert.That(faktura(26), Does.Contain("Usługa wdrożenia"))
    End Sub

    <Test>
    Public Sub Pozycje_trafiaja_tylko_do_faktury_o_ich_numerze()
        Dim slowa As String = "Dodatkowy tekst w numerze dokumentu aktywujący wyszukanie pozycji po fragmencie numeru. Opcja wymaga szegółowego sprawdzenia pozycji dokumentów zawierających ten tekst! (słowa rozdzielone znakiem ^)"
        ' With no search words, positions should be matched only by their full document number.
        Ustaw(slowa, "")
        ' 1/11/2026 stands inside 11/11/2026; the correction's number is in lower case.
        Dim plik As String = Zmieniony_JPK_FA(Function(t) t.Replace("FV/1/11/2026", "1/11/2026").Replace("FV/2/11/2026", "11/11/2026").Replace("KOR/1/11/2026", "kor/1/11/2026"))
        F = Otworz_Form1()

        Klik(F, "Button_Wczytaj", plik)

        Ustaw(slowa, "Korekta")
        Dim dokumenty As JK_Struktury.Dokument_VAT_Class() = CType(Pole(F, "_DokumentyVAT"), JK_Struktury.Dokumenty_VAT_Class).Dokumenty_VAT
        ' 1/11/2026 must get only its own 1000, although its number lies inside 11/11/2026. The
        ' lower-case correction must still get its -100.
        Assert.That(dokumenty.Select(Function(d) d.NrDokumentu & ":" & d.Pozycje.Sum(Function(p) p.Netto_Wal.Value)),
                    [Is].EqualTo({"1/11/2026:1000", "11/11/2026:100", "FV/3/11/2026:500", "FV/4/11/2026:200", "kor/1/11/2026:-100"}))
    End Sub

    <Test>
    Public Sub Faktura_bez_numeru_przerywa_wczytywanie()
        ' This removes the number of FV/3/11/2026 only.
        Dim plik As String = Zmieniony_JPK_FA(Function(t) t.Replace("<tns:P_2A>FV/3/11/2026</tns:P_2A>", ""))
        F = Otworz_Form1()

        Klik(F, "Button_Wczytaj", plik)

        ' A single message is expected, and saving stays disabled.
        Assert.That(Komunikaty.Count, [Is].EqualTo(1))
        Assert.That(F.Button_Zapisz.Enabled, [Is].False)
    End Sub

    <TestCase("Nie"), TestCase("Tak")>
    Public Sub Blad_kwoty_wstrzymuje_zapis_faktury(ByVal pNowy_Format As String)
        Ustaw("Czy używać nowego formatu importu", pNowy_Format)
        ' FV/2 loses its VAT amount (old format) and the net amount of its position (new format).
        Dim plik As String = Zmieniony_JPK_FA(Function(t) t.Replace("<tns:P_14_2>8.00</tns:P_14_2>", "").Replace("<tns:P_11>100.00</tns:P_11>" & vbLf & "<tns:P_11A>108.00", "<tns:P_11A>108.00"))
        F = Otworz_Form1()
        Klik(F, "Button_Wczytaj", plik)

        Klik(F, "Button_Zapisz")

        Assert.That(Log, Does.Contain("Błąd generowania zapisu VAT!"))
        ' FV/2/11/2026 is missing while the other four entries are saved, so one bad amount holds
        ' back only its own invoice.
        Assert.That(Zapytanie("SELECT van_dokument FROM cdn.vatnag ORDER BY van_dokument").Rows.Cast(Of DataRow).Select(Function(w) w(0)),
                    [Is].EqualTo({"FV/1/11/2026", "FV/3/11/2026", "FV/4/11/2026", "KOR/1/11/2026"}))
    End Sub

    <Test>
    Public Sub Plik_w_innej_wersji_niz_1_0_jest_odrzucany()
        Ustaw("Czy używać nowego formatu importu", "Nie")
        F = Otworz_Form1()

        Klik(F, "Button_Wczytaj", Dane("JPK_V7.xml"))

        ' A JPK_V7 file fed to the old reader gives one message and leaves saving disabled.
        Assert.That(Komunikaty.Single, Does.Contain("To nie jest plik JPK_FA!"))
        Assert.That(F.Button_Zapisz.Enabled, [Is].False)
    End Sub

    ' An unmapped payment form; a mapping without its separator, which fails the read.
    <TestCase("bez_mapowania.xlsx", "P^przelew;G^gotówka", "Nie znalazłem mapowania formy płatności")>
    <TestCase("platnosci.xlsx", "P^przelew;G", "")>
    Public Sub Blad_arkusza_platnosci_wstrzymuje_import(ByVal pArkusz As String, ByVal pMapowania As String, ByVal pKomunikat As String)
        Dim mapowania As String = "Mapowania form płatności (arkusz do Optimy)"
        F = Otworz_Form1()
        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))
        ' The mapping is set after the file is read but before the sheet is loaded, and it is
        ' restored straight after the click.
        Ustaw(mapowania, pMapowania)

        Klik(F, "Button_Plik_XLS_Platnosci", Dane(pArkusz))

        Ustaw(mapowania, "P^przelew;G^gotówka")
        ' An empty expected text always matches, so the second case checks only that one message
        ' appears and saving is disabled.
        Assert.That(Komunikaty.Single, Does.Contain(pKomunikat))
        Assert.That(F.Button_Zapisz.Enabled, [Is].False)
    End Sub

    <Test>
    Public Sub Wiersz_arkusza_bez_numeru_nie_psuje_importu()
        ' Names the sheet column that holds the category.
        Ustaw("Nazwa pola z kategorią", "Kategoria")
        F = Otworz_Form1()
        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))
        Klik(F, "Button_Plik_XLS_Platnosci", Dane("bez_numeru.xlsx"))

        Klik(F, "Button_Zapisz")

        Ustaw("Nazwa pola z kategorią", "")
        ' All five entries are saved even though one sheet row has no number.
        Assert.That(Zapytanie("SELECT count(*) FROM cdn.vatnag").Rows(0)(0), [Is].EqualTo(5))
        ' The element of FV/2/11/2026 must carry the category USŁUGI taken from the sheet.
        Assert.That(Zapytanie("SELECT k.kat_kodszczegol FROM cdn.vattab JOIN cdn.vatnag ON van_vanid = vat_vanid JOIN cdn.kategorie k ON k.kat_katid = vat_katid WHERE van_dokument = 'FV/2/11/2026'").Rows(0)(0),
                    [Is].EqualTo("USŁUGI"))
    End Sub

    <Test>
    Public Sub Ponowny_import_jest_odrzucany_jako_duplikat()
        F = Otworz_Form1()
        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))
        Klik(F, "Button_Zapisz")

        ' The same file is read and saved a second time.
        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))
        Klik(F, "Button_Zapisz")

        ' The second save adds nothing. The log names the already saved FV/1/11/2026 as the clash.
        Assert.That(Zapytanie("SELECT count(*) FROM cdn.vatnag").Rows(0)(0), [Is].EqualTo(5))
        Assert.That(Log, Does.Contain("duplikacja z dokumentem(ami): FV/1/11/2026"))
    End Sub

    <TestCase("Nie"), TestCase("Tak")>
    Public Sub Wersja_demo_importuje_najwyzej_10_dokumentow(ByVal pNowy_Format As String)
        Ustaw("Czy używać nowego formatu importu", pNowy_Format)
        ' Twelve invoices: FV/1's invoice and position repeated under twelve numbers.
        Dim plik As String = Zmieniony_JPK_FA(
            Function(t)
                ' The lazy match takes only the PLN invoice dated 2026-11-05, which is
                ' FV/1/11/2026, together with the whitespace after it.
                Dim faktura As String = Regex.Match(t, "<tns:Faktura>\s*<tns:KodWaluty>PLN</tns:KodWaluty>\s*<tns:P_1>2026-11-05</tns:P_1>.*?</tns:Faktura>\s*", RegexOptions.Singleline).Value
                Dim wiersz As String = Regex.Match(t, "<tns:FakturaWiersz>\s*<tns:P_2B>FV/1/11/2026</tns:P_2B>.*?</tns:FakturaWiersz>\s*", RegexOptions.Singleline).Value
                Dim faktury As String = "", wiersze As String = ""
                For i As Integer = 1 To 12
                    faktury &= faktura.Replace("FV/1/11/2026", "FV/" & i & "/12/2026")
                    wiersze &= wiersz.Replace("FV/1/11/2026", "FV/" & i & "/12/2026")
                Next
                ' The greedy match spans from the first invoice to the last, so all five are
                ' replaced by the twelve copies. The invoice count is raised to match.
                t = Regex.Replace(t, "<tns:Faktura>.*</tns:Faktura>\s*", faktury, RegexOptions.Singleline).Replace("<tns:LiczbaFaktur>5<", "<tns:LiczbaFaktur>12<")
                ' Positions are replaced in the same way, one copy per new number.
                Return Regex.Replace(t, "<tns:FakturaWiersz>.*</tns:FakturaWiersz>\s*", wiersze, RegexOptions.Singleline)
            End Function)
        F = Otworz_Form1()
        Klik(F, "Button_Wczytaj", plik)

        Klik(F, "Button_Zapisz")

        ' Only 10 of the 12 invoices reach the register.
        Assert.That(Zapytanie("SELECT count(*) FROM cdn.vatnag").Rows(0)(0), [Is].EqualTo(10))
        Assert.That(Log, Does.Contain("Wersja DEMO przenosi max 10 dokumentów"))
    End Sub

End Class
