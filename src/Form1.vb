' Main window of a VAT import tool that reads JPK data and stores the documents. The constructor
' registers the user-editable settings with their defaults and opens the database connection.
' Form1_Load reads several of those settings back into fields, restores the window state and sets
' the title. Form1_Shown then wraps the header and position grids around _DokumentyVAT and
' _DokumentyVAT_Pozycje. The WinForms order of constructor, then Load, then Shown means the
' settings fields are filled before the grids are built.
Imports JK_Bibliotekax_4
Imports System.ComponentModel
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports CDNBase

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits Form_Pusta

    ''' <summary>
    ''' Flag for a failed document-generation run; it starts False and is public so other code can
    ''' read or set it.
    ''' </summary>
    Public GenerujDokumenty_BLAD As Boolean = False

    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    Public _DataTable_FA As New DataTable

    Public JKDGV_Nag As JKDGV_Class
    Public JKDGV_Poz As JKDGV_Class
    Private Lista_Kolumn_Nag As New JKDGV_Class.Kolumny_Class
    Private Lista_Kolumn_Poz As New JKDGV_Class.Kolumny_Class
    Private Podmioty As Object
    ''' <summary>
    ''' Starts True and is replaced in Form1_Load with the value of _Czy_Wersja_Demo.
    ''' </summary>
    Public demo As Boolean = True
    ''' <summary>
    ''' Stays True while the form is loading and is set to False near the end of Form1_Load, so
    ''' handlers can tell startup apart from user actions.
    ''' </summary>
    Public _load As Boolean = True
    Dim sesja_KNT As AdoSession
    Dim tbl_Faktury_FA As New ArrayList
    Public tbl_FakturyVAT7 As New ArrayList
    Public tbl_FakturyPlatnosci As New ArrayList
    Dim liczba_faktur As Integer = 0
    Dim wersja_XML As String = ""


    'Parametry 
    Dim Data_Wystawienie_z_Pola_P6 As Boolean = True
    Public kasuj_przedrostki As Boolean = True
    Public Przedrostek_dla_kontrahentow_ZSI As String
    Public Domyslne_Konto_Przychodowe As String = ""
    Public Domyslne_Konto_Rozchodowe As String = ""

    ''' <summary>
    ''' Document collection whose Dokumenty_VAT member is the data source of the header grid built
    ''' in Form1_Shown.
    ''' </summary>
    Private _DokumentyVAT As JK_Struktury.Dokumenty_VAT_Class = Nothing
    ''' <summary>
    ''' Array of document positions that is the data source of the positions grid built in
    ''' Form1_Shown.
    ''' </summary>
    Private _DokumentyVAT_Pozycje As JK_Struktury.Dokument_VAT_Class.Pozycja() = Nothing

    'Wymagane przez projektanta formularzy systemu Windows
    Private components As System.ComponentModel.IContainer


    Public Sub New()

        InitializeComponent()

        ' Each AddNew registers a setting with its label, default value and optional group.
        ' Form1_Load reads several of them back by the same label text, so a label changed here
        ' must be changed there too.
        MyApp_Par_Dodatkowe.AddNew(False, "Typ kodowania adresu", "0")
        MyApp_Par_Dodatkowe.AddNew(False, "Separator <1 - CRLF / 2 - LF>", "2", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"1", "2"})

        MyApp_Par_Dodatkowe.AddNew(False, "Przedrostek TNS lub NSVAT", "NSVAT")
        MyApp_Par_Dodatkowe.AddNew(False, "Kasuj przedrostki <Tak/Nie>", "Tak", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew(False, "Kodowanie znaków <Windows-1250/UTF-8>", "UTF-8", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"Windows-1250", "UTF-8"})

        MyApp_Par_Dodatkowe.AddNew(False, "Stawka VAT dla pola JPK_FA P_13_5 <1-zwolniona, 2-opodatkowana, 4-nie podlega>", "1", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"1", "2", "4"})

        MyApp_Par_Dodatkowe.AddNew(False, "Pole P_15 zawiera kwotę sprzedaży VAT Marża", "Nie", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew(False, "Jak liczyć VAT na pozycji?", "Netto x Stawka VAT", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"Netto x Stawka VAT", "Brutto - Netto"})

        MyApp_Par_Dodatkowe.AddNew(False, "Data Wystawienia pobierana z pola <P1/P6>", "P6", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"P1", "P6"})

        MyApp_Par_Dodatkowe.AddNew(False, "Dodatkowy tekst w numerze dokumentu aktywujący wyszukanie pozycji po fragmencie numeru. Opcja wymaga szegółowego sprawdzenia pozycji dokumentów zawierających ten tekst! (słowa rozdzielone znakiem ^)", "Korekta")

        MyApp_Par_Dodatkowe.AddNew(False, "Czy plik JPK_FA zawiera informacje o kwotach dodatkowych?", "Nie", "Parametry tylko dla systemu ZSI", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew(False, "Przedrostek dla kontrahentów ZSI", "ZSI_IdKlient_", "Parametry tylko dla systemu ZSI")

        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa arkusza do importu płatności", "Sheet", "Płatności XLS")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa pola z numerem dokumentu", "Nr opisowy", "Płatności XLS")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa pola z terminem płatności", "Termin płat.", "Płatności XLS")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa pola z kategorią", "", "Płatności XLS")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa pola z opisem kategorii", "", "Płatności XLS")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa pola z formą płatności", "Płatność", "Płatności XLS")
        ' The default value pairs a sheet code with a payment name using ^, and separates pairs
        ' with ;.
        MyApp_Par_Dodatkowe.AddNew(False, "Mapowania form płatności (arkusz do Optimy)", "P^przelew;G^gotówka", "Płatności XLS")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa pola z numerem KSeF", "", "Płatności XLS")

        MyApp_Par_Dodatkowe.AddNew(False, "Domyślne konto przychodowe dla nowych kontrahentów", "201", "Kontrahenci")
        MyApp_Par_Dodatkowe.AddNew(False, "Domyślne konto rozchodowe dla nowych kontrahentów", "202", "Kontrahenci")

        MyApp_Par_Dodatkowe.AddNew(False, "Czy używać nowego formatu importu", "Nie", "Format importu", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"Tak", "Nie"})

        ' Attaches the library's mouse enter and leave handlers to this form.
        JK_Bibliotekax_4.JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)


        Module_JK_Tabele._Wspolpraca_Z_Optima = True
        Module_JK_Tabele._Sprawdzac_Wersje = True


        AddHandler TSCB_Wielofirmowosc.SelectedIndexChanged, AddressOf TSCB_Wielofirmowosc_SelectedIndexChanged

        ' Sets up the database connection for this form. The Tag test below depends on it, because
        ' the process stops right away through End when Tag comes back False.
        Module_JK_Tabele.Ustal_Connection(Me, True, "KB;KP", True)
        If Me.Tag = False Then End

    End Sub

    ''' <summary>
    ''' Shadows hides any Load handler of the same name in Form_Pusta; this one runs on the form's
    ''' own Load event.
    ''' </summary>
    Private Shadows Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load

        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        ' Replaces the field's default of True with the value held in _Czy_Wersja_Demo.
        demo = _Czy_Wersja_Demo

        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)

        Me.Text = "Import VAT z JPK [" & _Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"


        JK_OPT_Wielofirmowosc(Me, True)

        ' Builds the opening and closing tag stems from the prefix setting. With "NSVAT" they
        ' become "<NSVAT:" and "</NSVAT:"; with a blank setting they become "<" and "</". The
        ' registry is read twice per line, once for the test and once for the value.
        przedrostek = "<" & IIf(JK_Rejestry.Rejestr_Odczytaj("Przedrostek TNS lub NSVAT", False).ToString.Trim <> "", JK_Rejestry.Rejestr_Odczytaj("Przedrostek TNS lub NSVAT", False).ToString & ":", "")
        przyrostek = "</" & IIf(JK_Rejestry.Rejestr_Odczytaj("Przedrostek TNS lub NSVAT", False).ToString.Trim <> "", JK_Rejestry.Rejestr_Odczytaj("Przedrostek TNS lub NSVAT", False).ToString & ":", "")

        ' Only the text "Tak", with any case and surrounding spaces, gives True; every other
        ' value, including an empty one, gives False.
        kasuj_przedrostki = If(JK_Rejestry.Rejestr_Odczytaj("Kasuj przedrostki <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK", True, False)

        ' "P6" gives True; "P1" or any other value gives False.
        Data_Wystawienie_z_Pola_P6 = IIf(JK_Rejestry.Rejestr_Odczytaj("Data Wystawienia pobierana z pola <P1/P6>", False).ToString.Trim.ToUpper = "P6", True, False)

        Przedrostek_dla_kontrahentow_ZSI = JK_Rejestry.Rejestr_Odczytaj("Przedrostek dla kontrahentów ZSI", False).ToString.Trim

        Domyslne_Konto_Przychodowe = JK_Rejestry.Rejestr_Odczytaj("Domyślne konto przychodowe dla nowych kontrahentów", False).ToString.Trim
        Domyslne_Konto_Rozchodowe = JK_Rejestry.Rejestr_Odczytaj("Domyślne konto rozchodowe dla nowych kontrahentów", False).ToString.Trim

        My.Application.DoEvents()

        ' Both grids stay hidden until Form1_Shown has built their wrappers.
        DGV_Nag.Visible = False
        DGV_Poz.Visible = False

        _load = False

        TSL_Status.Visible = True
        TSL_Status.Text = ""
        ' Preselects the sales register as the import target.
        ComboBox_ImportDoRejestru.Text = "Sprzedaży"


        ' Reads the "show element details" option with an exact match and a default of "Tak", then
        ' shows or collapses the details pane of SplitContainer1.
        If JK_Bibliotekax_4.JK_CFG.JK_CFG_Odczytaj_Wartosc("Pokaż Szczegóły Dokumentu Elem", JK_CFG.JK_CFG_Parametr_Odczytaj_Wartosci_Dopasowanie_Enum.Dokladne, "Tak", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, JK_Struktury.MyApp_CFG_Parametry_Class.MyApp_CFG_Parametry_Enum_Typ.Tak_Nie, Nothing, Nothing).ToString.Trim.ToUpper = "TAK" Then
            Szczegoly_Dokumentu_Elem_pokaz_ukryj(SplitContainer1, True)
        Else
            Szczegoly_Dokumentu_Elem_pokaz_ukryj(SplitContainer1, False)
        End If

    End Sub

    ''' <summary>
    ''' Builds the grids after the form is on screen. The status text and DoEvents let the "loading"
    ''' label paint before the grid wrappers are built.
    ''' </summary>
    Private Shadows Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Me.Refresh()

        DGV_Nag.Visible = False
        DGV_Poz.Visible = False

        TSL_Status.Text = "Wczytywanie danych..."
        My.Application.DoEvents()

        ' The header grid uses the Lista_Kolumn_Nag field as its column list. The calls after it
        ' hide the data-editing menu items and the totals row.
        JKDGV_Nag = New JKDGV_Class(DGV_Nag, Lista_Kolumn_Nag, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, Nothing, Nothing, Nothing, Nothing, Nothing, JKDGV_Class.DataSource_Type_Enum.Dokumenty_VAT, Nothing, Nothing, Nothing, Nothing, False, -1, Nothing, _DokumentyVAT.Dokumenty_VAT) : JKDGV_Nag.Ukryj_Menu_Tylko_Odczyt_Danych() : JKDGV_Nag.WierszSumowania_Ukryj()
        DGV_Nag.Visible = True

        My.Application.DoEvents()

        ' The positions grid receives a new, empty Kolumny_Class object on each call, bound to
        ' _DokumentyVAT_Pozycje, and gets the same menu and totals-row treatment as the header
        ' grid.
        JKDGV_Poz = New JKDGV_Class(DGV_Poz, New JKDGV_Class.Kolumny_Class, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, Nothing, Nothing, Nothing, Nothing, Nothing, JKDGV_Class.DataSource_Type_Enum.Dokumenty_VAT_Pozycje, Nothing, Nothing, Nothing, Nothing, False, -1, Nothing, _DokumentyVAT_Pozycje) : JKDGV_Poz.Ukryj_Menu_Tylko_Odczyt_Danych() : JKDGV_Poz.WierszSumowania_Ukryj()
        DGV_Poz.Visible = True


        TSL_Status.Text = ""
        My.Application.DoEvents()

        ' The form is enabled only after both grids exist and are visible.
        Me.Enabled = True

    End Sub

End Class
