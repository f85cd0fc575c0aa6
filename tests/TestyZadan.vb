Imports JK_Bibliotekax_4
Imports NUnit.Framework

''' <summary>One test for each job the window offers, through Form1 as the program runs it.</summary>
<TestFixture>
Public Class TestyZadan
    Inherits Test_Form1

    ''' <summary>
    ''' Checks the window as it opens with no setting changed: the caption prefix, a firm list
    ''' holding only "DEMO", a visible header grid, and an empty Komunikaty.
    ''' </summary>
    <Test>
    Public Sub Program_sie_uruchamia_z_lista_firm()
        F = Otworz_Form1()

        Assert.That(F.Text, Does.StartWith("Import VAT z JPK ["))
        Assert.That(F.TSCB_Wielofirmowosc.Items.Count, [Is].EqualTo(1))
        Assert.That(F.TSCB_Wielofirmowosc.Text, [Is].EqualTo("DEMO"))
        Assert.That(CType(Pole(F, "DGV_Nag"), DataGridView).Visible, [Is].True)
        Assert.That(Komunikaty, [Is].Empty)
    End Sub

    <Test>
    Public Sub Stary_format_wczytuje_faktury()
        ' The setting is written before Otworz_Form1 so the window starts with the old reader.
        ' Each entry of tbl_Faktury_FA is a String array whose index 1 holds the invoice number.
        Ustaw("Czy używać nowego formatu importu", "Nie")
        F = Otworz_Form1()

        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))

        Dim faktury As ArrayList = Pole(F, "tbl_Faktury_FA")
        Assert.That(faktury.Count, [Is].EqualTo(5))
        Assert.That(CType(faktury(0), String())(1), [Is].EqualTo("FV/1/11/2026"))
        Assert.That(F.Button_Zapisz.Enabled, [Is].True)
    End Sub

    ''' <summary>
    ''' Nothing is set here, yet the caption expected is the one the last test gets after switching
    ''' the setting to "Tak". So this test relies on the new reader being the default.
    ''' </summary>
    <Test>
    Public Sub Nowy_format_pokazuje_dokumenty_i_pozycje()
        F = Otworz_Form1()

        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))

        Assert.That(F.Button_Wczytaj.Text, Does.EndWith("liczba faktur: 5 (5)"))
        Dim nag As DataGridView = Pole(F, "DGV_Nag")
        Assert.That(nag.Rows.Count, [Is].GreaterThanOrEqualTo(5))
        ' Row index 4 is the fifth document, the correction. Moving CurrentCell there and calling
        ' Pompuj before reading _DokumentyVAT_Pozycje means the checks see the positions of that
        ' row: one position with a foreign-currency net of -100.
        nag.CurrentCell = nag.Rows(4).Cells("NrDokumentu")
        Pompuj()
        Assert.That(nag.CurrentRow.Cells("NrDokumentu").Value, [Is].EqualTo("KOR/1/11/2026"))
        Dim poz As DataGridView = Pole(F, "DGV_Poz")
        Dim pozycje As JK_Struktury.Dokument_VAT_Class.Pozycja() = Pole(F, "_DokumentyVAT_Pozycje")
        Assert.That(pozycje.Length, [Is].EqualTo(1))
        Assert.That(pozycje(0).Netto_Wal, [Is].EqualTo(-100.0))
        Assert.That(poz.Rows.Count, [Is].GreaterThanOrEqualTo(1))
    End Sub

    <Test>
    Public Sub Plik_JPK_V7_daje_kody_faktur()
        F = Otworz_Form1()

        ' Button1 reads the JPK_V7 file. The caption reports 2 invoices.
        Klik(F, "Button1", Dane("JPK_V7.xml"))

        ' The row without typ="G" is not read.
        Assert.That(F.Button1.Text, [Is].EqualTo("Otwórz plik JPK V7 XML, liczba faktur: 2"))
        ' Each entry of tbl_FakturyVAT7 is an ArrayList with the invoice number at index 5. Index
        ' 8 holds an ArrayList of Object arrays whose element 1 is a code; for the first invoice
        ' they come in the order GTU_12, TP.
        Dim kody As ArrayList = F.tbl_FakturyVAT7
        Assert.That(CType(kody(0), ArrayList)(5), [Is].EqualTo("FV/1/11/2026"))
        Dim rodzaje As ArrayList = CType(kody(0), ArrayList)(8)
        Assert.That(rodzaje.Cast(Of Object()).Select(Function(k) k(1)), [Is].EqualTo({"GTU_12", "TP"}))
    End Sub

    <Test>
    Public Sub Arkusz_platnosci_czyta_10_wierszy_w_wersji_demo()
        F = Otworz_Form1()

        ' The number in brackets at the end of the caption is the count of rows read, 10 by the
        ' test's name.
        Klik(F, "Button_Plik_XLS_Platnosci", Dane("platnosci.xlsx"))

        Assert.That(Komunikaty, [Is].Empty)
        Assert.That(F.Button_Plik_XLS_Platnosci.Text, [Is].EqualTo("Otwórz plik XLS z płatnościami (opcjonalnie) (10)"))
        ' A row of tbl_FakturyPlatnosci is six Objects: the number, the due date as text, the
        ' payment form, then three empty strings.
        Dim wiersz As Object() = F.tbl_FakturyPlatnosci.Cast(Of Object()).First(Function(w) w(0) = "FV/2/11/2026")
        Assert.That(wiersz, [Is].EqualTo(New Object() {"FV/2/11/2026", "2026-12-02", "gotówka", "", "", ""}))
    End Sub

    ''' <summary>
    ''' Runs once per reader. The two field-name settings are written before the window opens, and
    ''' the three files are loaded in the same order before Button_Zapisz.
    ''' </summary>
    <TestCase("Nie"), TestCase("Tak")>
    Public Sub Import_zapisuje_rejestr_VAT(ByVal pNowy_Format As String)
        Ustaw("Czy używać nowego formatu importu", pNowy_Format)
        Ustaw("Nazwa pola z kategorią", "Kategoria")
        Ustaw("Nazwa pola z numerem KSeF", "Nr KSeF")
        F = Otworz_Form1()
        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))
        Klik(F, "Button1", Dane("JPK_V7.xml"))
        Klik(F, "Button_Plik_XLS_Platnosci", Dane("platnosci.xlsx"))

        Klik(F, "Button_Zapisz")

        Assert.That(Komunikaty, [Is].Empty)
        ' The subqueries give one row per header, with net summed over vattab and the codes joined
        ' in alphabetical order. Sorting by van_dokument lets rows 0 to 4 be taken as FV/1 to FV/4
        ' and the correction.
        Dim zapisy As DataTable = Zapytanie("SELECT van_dokument, van_kntkod, van_waluta, van_kursm, f.fpl_nazwa, van_termin, van_korekta, van_korektado, van_kodkrajuoss, van_nrksef, " &
                                            "(SELECT sum(vat_netto) FROM cdn.vattab WHERE vat_vanid = van_vanid) AS netto, " &
                                            "(SELECT string_agg(vjp_kod, ',' ORDER BY vjp_kod) FROM cdn.vatjpk WHERE vjp_vanid = van_vanid) AS kody " &
                                            "FROM cdn.vatnag LEFT JOIN cdn.formyplatnosci f ON f.fpl_fplid = van_fplid ORDER BY van_dokument")
        Assert.That(zapisy.Rows.Cast(Of DataRow).Select(Function(w) w("van_dokument")),
                    [Is].EqualTo({"FV/1/11/2026", "FV/2/11/2026", "FV/3/11/2026", "FV/4/11/2026", "KOR/1/11/2026"}))
        Dim fv1 As DataRow = zapisy.Rows(0), fv2 As DataRow = zapisy.Rows(1), fv3 As DataRow = zapisy.Rows(2), fv4 As DataRow = zapisy.Rows(3), kor As DataRow = zapisy.Rows(4)
        ' The known counterparty, the one the import created, the foreign one by its full NIP.
        Assert.That(fv1("van_kntkod"), [Is].EqualTo("PRZYKŁADOWA"))
        ' FV/2's counterparty code is its NIP, and a kontrahenci row with that NIP now carries the
        ' buyer's name.
        Assert.That(fv2("van_kntkod"), [Is].EqualTo("5270000001"))
        Assert.That(Zapytanie("SELECT knt_nazwa1 FROM cdn.kontrahenci WHERE knt_nip = '5270000001'").Rows(0)(0), [Is].EqualTo("Nowy Klient S.A."))
        Assert.That(fv3("van_kntkod"), [Is].EqualTo("BEISPIEL"))
        ' The expected values are Decimal literals (1000D, 4.3D, -100D), matching the numeric type
        ' the database columns return.
        Assert.That(fv1("netto"), [Is].EqualTo(1000D))
        ' Currency and its rate.
        Assert.That(fv3("van_waluta"), [Is].EqualTo("EUR"))
        Assert.That(fv3("van_kursm"), [Is].EqualTo(4.3D))
        ' Payment data from the sheet and the JPK_V7 codes.
        Assert.That(fv1("fpl_nazwa"), [Is].EqualTo("przelew"))
        Assert.That(fv1("van_termin"), [Is].EqualTo(#12/1/2026#))
        Assert.That(fv1("kody"), [Is].EqualTo("GTU_12,TP"))
        ' Because string_agg sorts by vjp_kod, FP comes before GTU_05 whatever order the codes
        ' were stored in.
        Assert.That(fv2("fpl_nazwa"), [Is].EqualTo("gotówka"))
        ' The document type is added though it follows the GTU code.
        Assert.That(fv2("kody"), [Is].EqualTo("FP,GTU_05"))
        ' The category of FV/2 is reached through vat_katid to kategorie, using the "Kategoria"
        ' field name set above.
        Assert.That(Zapytanie("SELECT k.kat_kodszczegol FROM cdn.vattab JOIN cdn.vatnag ON van_vanid = vat_vanid JOIN cdn.kategorie k ON k.kat_katid = vat_katid WHERE van_dokument = 'FV/2/11/2026'").Rows(0)(0),
                    [Is].EqualTo("USŁUGI"))
        ' The buyer with no NIP abroad gets the OSS country of its address.
        Assert.That(fv4("van_kodkrajuoss"), [Is].EqualTo("AT"))
        ' The correction points at the invoice it corrects, with negative amounts.
        Assert.That(kor("van_korekta"), [Is].EqualTo(1))
        ' The correction's summed net is -100, the same figure its single position showed in the
        ' grid test.
        Assert.That(kor("netto"), [Is].EqualTo(-100D))
        ' The two readers differ, so each branch checks only what its reader keeps.
        If pNowy_Format = "Nie" Then
            ' Only the old reader keeps the number of the corrected invoice.
            Assert.That(kor("van_korektado"), [Is].EqualTo("FV/1/11/2026"))
        Else
            ' Only the new format reads the sheet's KSeF number; the file's own number stays.
            Assert.That(fv1("van_nrksef"), [Is].EqualTo("9990000000-20261105-0A1B2C3D4E5F-01"))
            Assert.That(fv3("van_nrksef"), [Is].EqualTo("KSEF-Z-ARKUSZA-3"))
        End If
    End Sub

    ''' <summary>
    ''' Clicking the status label toggles its text between "Ukryj" and "Pokaż" and hides DGV_Poz.
    ''' Pompuj after each click lets the change be handled before the checks.
    ''' </summary>
    <Test>
    Public Sub Panel_pozycji_chowa_sie_i_pamieta_to_po_restarcie()
        F = Otworz_Form1()
        Dim etykieta As ToolStripStatusLabel = Pole(F, "TSSL_Szczegoly_Dokumentu_Elem")
        Assert.That(etykieta.Text, [Is].EqualTo("Ukryj pozycje dokumentu"))

        etykieta.PerformClick()
        Pompuj()
        Assert.That(etykieta.Text, [Is].EqualTo("Pokaż pozycje dokumentu"))
        Assert.That(CType(Pole(F, "DGV_Poz"), DataGridView).Visible, [Is].False)

        ' After Close and a new Otworz_Form1, the hidden state is still in force: the label says
        ' "Pokaż" and the splitter stays fixed until the panel is shown again.
        F.Close()
        F = Otworz_Form1()
        etykieta = Pole(F, "TSSL_Szczegoly_Dokumentu_Elem")
        Assert.That(etykieta.Text, [Is].EqualTo("Pokaż pozycje dokumentu"))
        Assert.That(CType(Pole(F, "SplitContainer1"), SplitContainer).IsSplitterFixed, [Is].True)

        etykieta.PerformClick()
        Pompuj()
        Assert.That(etykieta.Text, [Is].EqualTo("Ukryj pozycje dokumentu"))
        Assert.That(CType(Pole(F, "SplitContainer1"), SplitContainer).IsSplitterFixed, [Is].False)
    End Sub

    <Test>
    Public Sub Ekran_parametrow_zmienia_czytnik_JPK_FA()
        Ustaw("Czy używać nowego formatu importu", "Nie")
        F = Otworz_Form1()
        ' Every 50 ms the handler looks for a visible Form_Parametry. On the first find it stops
        ' the timer, so the edit and save run once, then sets the editor to "Tak" and clicks that
        ' screen's Button_Zapisz.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim ekran As Form_Parametry = Application.OpenForms.OfType(Of Form_Parametry).FirstOrDefault
                               If ekran Is Nothing OrElse Not ekran.Visible Then Exit Sub
                               t.Stop()
                               ekran.Edytory("Czy używać nowego formatu importu").Text = "Tak"
                               ekran.Button_Zapisz.PerformClick()
                           End Sub
        t.Start()
        ' The timer must already run when _Form_Opcje is clicked. The registry check right after
        ' assumes the save has happened by the time PerformClick returns.
        F._Form_Opcje.PerformClick()
        t.Dispose()

        Assert.That(JK_Rejestry.Rejestr_Odczytaj("Czy używać nowego formatu importu"), [Is].EqualTo("Tak"))
        ' The file is loaded again to prove the saved "Tak" switched this window to the new reader
        ' without a restart.
        Klik(F, "Button_Wczytaj", Dane("JPK_FA.xml"))
        Assert.That(F.Button_Wczytaj.Text, Does.EndWith("liczba faktur: 5 (5)"))
    End Sub

End Class
