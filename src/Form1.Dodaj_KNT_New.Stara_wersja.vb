Imports System.Security.Cryptography

Imports System.Net.Mail

Imports JK_Bibliotekax_4.JK_Funkcje_do_Faktur

Imports JK_Bibliotekax_4.JK_Funkcje_Filtrow
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Funkcje_Liczb
Imports JK_Bibliotekax_4.JK_Funkcje_Siatek
Imports JK_Bibliotekax_4.JK_MsgBox
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci
Imports JK_Bibliotekax_4.JK_Funkcje_Lokalne
Imports JK_Bibliotekax_4.JK_Sprawdzacz
Imports JK_Bibliotekax_4.JK_TreeView

Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_Form_StatusTree
Imports JK_Bibliotekax_4.JK_Progres_Bar_Status_Strona

Imports JK_Bibliotekax_4.JK_Struktury


Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

#Region "Selekcja Podmiotu"

    ''' <summary>
    ''' Builds a counterparty from pPodmiot and returns it. If the unspecified option is selected,
    ''' or creation fails at any step, the unspecified counterparty is returned instead.
    ''' </summary>
    Function Dodaj_KNT_New(
                        ByVal pPodmiot As Podmiot _
                        , ByVal _AutoNumer_KNT As Boolean _
                        , ByVal Waluta As String
                        ) As CDNHeal.Kontrahent

        ' KNT starts as Nothing, so whichever branch runs decides the returned record: the generic
        ' counterparty, a newly saved one or the fallback.
        Dim KNT As New CDNHeal.Kontrahent
        KNT = Nothing

        If RadioButton_Nieokreslony.Checked = True Then
            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)

            ' The status pane and the tree view each get their own entry for the same event, and
            ' every message below is written in this pair.
            Form_StatusTree_Opis_AddNew(_TN_Status._TS_Informacja, "Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom._TP_Poziom_4, -1, _TN_Image._TI_Informacja, False, _Tlo._Przezroczyste, _TN_Poziom._TP_Poziom_0)

            ' No record is added in this branch, so nothing is saved here, and the counterparty
            ' comes entirely from Uzyj_KNT_Nieokreslony.
            KNT = Uzyj_KNT_Nieokreslony(KNT, pPodmiot)

        Else

            ' Strips "BRAK", spaces and dashes, so "PL 123-456-78-90" becomes "PL1234567890".
            Dim NIP As String = pPodmiot.Nip_Pelny.Replace("BRAK", "").Replace(" ", "").Replace("-", "").Trim()
            Dim Akronim_Bledny_NIP As String = Nothing
            ' Three characters or fewer count as no tax number at all.
            If NIP.Length > 3 = False Then
                NIP = ""
            End If

            'dla commerce

            sesja_KNT = JK_OPT_Login.CreateSession
            Try
                ' The session is created again inside the Try, so a failure here lands in the
                ' Catch and leads to the generic counterparty. sesja_KNT is a shared field, and
                ' the fallback replaces it with a fresh session.
                sesja_KNT = JK_OPT_Login.CreateSession

                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")

                KNT = Podmioty.addNew

                'słownik prefiksów NIP krajów UE
                Dim Słownik_Znaki() = {"AT", "BE", "CY",
                           "CZ", "DK", "EE",
                           "FI", "FR", "EL",
                           "ES", "NL", "IE",
                           "LT", "LU", "LV", "MT", "DE", "PL", "PT", "SK", "SI", "SE", "HU", "GB", "IT"}

                ' A number starting with "_" is not a tax number. The rest after the underscore
                ' becomes the acronym, and the counterparty is marked final.
                If Mid(NIP, 1, 1) <> "_" Then

                    ' After the length check above, only a four-character value gets here. It is
                    ' used as both the acronym and the GLN, with Export = 1.
                    If NIP.Length > 0 And NIP.Length < 5 Then
                        KNT.Export = 1
                        KNT.Akronim = NIP
                        KNT.GLN = NIP
                        KNT.Finalny = 0
                    Else

                        If NIP <> "" Then

                            KNT.Finalny = 0

                            ' A leading two-letter EU prefix (PL included) sets Export = 3 and
                            ' moves the prefix into NIPKraj. For example, "DE123456789" gives
                            ' NIPKraj "DE" and NIP "123456789".
                            If Array.IndexOf(Słownik_Znaki, Mid(NIP, 1, 2)) >= 0 Then

                                KNT.Export = 3
                                KNT.NumerNIP.NIPKraj = Mid(NIP, 1, 2)
                                NIP = Mid(NIP, 3).Trim

                            Else

                                Try
                                    ' CLng throws on any non-digit, and the catch then sets Export
                                    ' = 1 and keeps the number as it is. A numeric number that
                                    ' fails SprawdzNIP is cleared, so NipE stays empty and the
                                    ' announced tick count is the acronym.
                                    Dim testcode As Long = CLng(NIP)
                                    ' An empty country argument checks the number as a domestic
                                    ' one. Only prefixless, all-digit values reach this call.
                                    If KNT.NumerNIP.SprawdzNIP("", NIP) = 0 Then
                                        Akronim_Bledny_NIP = Now.Ticks.ToString

                                        Form_Status_Dodaj_Opis("#PBłędny NIP: " & NIP & " !|Akronimem kontrahenta będzie: " & Akronim_Bledny_NIP, False, "", False, False)

                                        Form_StatusTree_Opis_AddNew(_TN_Status._TS_Informacja, "Błędny NIP: " & NIP & " !|Akronimem kontrahenta będzie: " & Akronim_Bledny_NIP, _TN_Poziom._TP_Poziom_4, -1, _TN_Image._TI_Informacja, False, _Tlo._Przezroczyste, _TN_Poziom._TP_Poziom_0)

                                        NIP = ""

                                    End If
                                Catch ex As Exception
                                    KNT.Export = 1
                                End Try

                            End If

                            ' A non-blank Kod wins over the tax number as the acronym, prefixed
                            ' with Przedrostek_dla_kontrahentow_ZSI.
                            If IsNothing(pPodmiot.Kod) = False AndAlso
                            pPodmiot.Kod.ToString.ToUpper.Trim <> "" Then

                                ' For example, with Kod "K17" the acronym is the configured prefix
                                ' followed by "K17", even when a valid tax number is present.
                                KNT.Akronim = Przedrostek_dla_kontrahentow_ZSI & pPodmiot.Kod
                            Else
                                ' Akronim_Bledny_NIP is set only after a rejected check, because
                                ' NIP was cleared then. Otherwise the processed NIP becomes the
                                ' acronym.
                                KNT.Akronim = If(Akronim_Bledny_NIP, NIP)
                            End If

                            ' NipE gets NIP as the branches above left it. That is without its EU
                            ' prefix, empty after a rejected check, or unchanged when CLng failed
                            ' and Export was set to 1.
                            KNT.NipE = NIP

                        Else

                            If IsNothing(pPodmiot.Kod) = False AndAlso
                            pPodmiot.Kod.ToString.ToUpper.Trim <> "" Then

                                ' The same Kod rule applies when there is no tax number, so such a
                                ' counterparty can still get a stable acronym.
                                KNT.Akronim = Przedrostek_dla_kontrahentow_ZSI & pPodmiot.Kod
                            Else
                                ' With auto-numbering on, the acronym is left unset here.
                                ' Otherwise the tick count serves as the acronym.
                                If _AutoNumer_KNT = False Then
                                    ' The tick count changes on every call, so two counterparties
                                    ' created this way get different acronyms.
                                    KNT.Akronim = Now.Ticks
                                End If
                            End If

                            ' No tax number means a final (non-business) counterparty.
                            KNT.Finalny = 1

                        End If
                    End If
                Else

                    ' The length check above cleared anything of three characters or fewer, so an
                    ' underscore value has at least four. For example, "_ABC" gives acronym "ABC".
                    KNT.Akronim = Mid(NIP, 2)
                    KNT.Finalny = 1

                End If

                ' Currency is set only for a non-blank code other than PLN. Quotes are doubled so
                ' the code cannot break the filter string.
                If Waluta.Trim <> "" And Waluta.Trim.ToUpper <> "PLN" Then
                    Dim _Waluta As CDNHeal.Waluta

                    ' Doubling quotes keeps the code inside the filter literal. A Nothing Waluta
                    ' throws at Trim and a failed lookup throws here; either way the outer Catch
                    ' uses the generic counterparty.
                    _Waluta = sesja_KNT.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & Waluta.Trim.Replace("'", "''") & "'")
                    KNT.Waluta = _Waluta

                End If

                ' Names are copied as pPodmiot already split them, without the 50-character
                ' cutting that Dodaj_KNT applies.
                KNT.Nazwa1 = pPodmiot.Nazwa1
                KNT.Nazwa2 = pPodmiot.Nazwa2
                KNT.Nazwa3 = pPodmiot.Nazwa3

                ' A non-blank extra address line replaces the street, postcode, city and country
                ' fields; the two are never both set.
                If If(pPodmiot.Adres.AdresDodatkowy, "").Trim <> "" Then
                    KNT.Adres.Dodatkowe = If(pPodmiot.Adres.AdresDodatkowy, "")
                Else

                    KNT.Adres.Ulica = pPodmiot.Adres.Ulica
                    KNT.Adres.KodPocztowyZKreska = pPodmiot.Adres.KodPocztowy
                    KNT.Adres.Miasto = pPodmiot.Adres.Miasto
                    KNT.Adres.Kraj = pPodmiot.Adres.Kraj

                End If

                ' A failure to set the default accounts is only logged, and the counterparty is
                ' still saved.
                Try
                    ' An empty default leaves the account the new record already has.
                    If Domyslne_Konto_Przychodowe.Trim <> "" Then
                        KNT.KontoOdb = Domyslne_Konto_Przychodowe
                    End If
                    If Domyslne_Konto_Rozchodowe.Trim <> "" Then
                        KNT.KontoDost = Domyslne_Konto_Rozchodowe
                    End If
                Catch ex As Exception
                    ' The message uses NIP as processed above, so it may be empty or lack its EU
                    ' prefix.
                    Form_Status_Dodaj_Opis("#PBłąd dodawania konta księgowego dla kontrahenta: " & pPodmiot.Nazwa & " , NIP: " & NIP, False, "", False, False)

                    Form_StatusTree_Opis_AddNew(_TN_Status._TS_Informacja, "PBłąd dodawania konta księgowego dla kontrahenta: " & pPodmiot.Nazwa & " , NIP: " & NIP, _TN_Poziom._TP_Poziom_4, -1, _TN_Image._TI_Informacja, False, _Tlo._Przezroczyste, _TN_Poziom._TP_Poziom_0)

                End Try

                ' Save writes every field set above in one step, and any exception from it goes to
                ' the outer Catch.
                sesja_KNT.Save()
                JK_Redukuj_Pamiec()

                ' The status line shows the number as supplied, while the tree entry below shows
                ' NIP after prefix removal or clearing.
                Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & pPodmiot.Nazwa & " , NIP: " & pPodmiot.Nip_Pelny, False, "", False, False)

                Form_StatusTree_Opis_AddNew(_TN_Status._TS_Informacja, "Dodano kontrahenta: " & pPodmiot.Nazwa & " , NIP: " & NIP, _TN_Poziom._TP_Poziom_4, -1, _TN_Image._TI_Poprawne_Dzialanie, False, _Tlo._Przezroczyste, _TN_Poziom._TP_Poziom_0)

                ' KNT.ID is read only after Save. The record is fetched again by that ID, and the
                ' caller gets this fetched object.
                KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_KntID =" & KNT.ID & " ")

            Catch ex As Exception

                ' KNT may be a partly filled, unsaved record here. It is only passed on; the
                ' fallback replaces it with the generic counterparty.
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & pPodmiot.Nazwa & " , NIP: " & NIP & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)

                Form_StatusTree_Opis_AddNew(_TN_Status._TS_Informacja, "Błąd dodawania kontrahenta (new): " & pPodmiot.Nazwa & " , NIP: " & NIP & "|Użyję kontrahenta: !NIEOKREŚLONY!", _TN_Poziom._TP_Poziom_4, -1, _TN_Image._TI_Informacja, False, _Tlo._Przezroczyste, _TN_Poziom._TP_Poziom_0)

                ' Any failure above, including Save, ends here. The partly filled KNT is handed to
                ' the fallback.
                KNT = Uzyj_KNT_Nieokreslony_New(KNT, pPodmiot)

            End Try

        End If

        ' The result is the reloaded new record, the generic counterparty with copied details, or
        ' the fallback after an error.
        Return KNT

    End Function


#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base form is disposed even if releasing the components
        ' throws.
        Try
            ' components is Nothing when the designer created no components, so it is disposed
            ' only when present and only on an explicit dispose.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Button_Wczytaj = New System.Windows.Forms.Button()
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton_Nieokreslony = New System.Windows.Forms.RadioButton()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ComboBox_ImportDoRejestru = New System.Windows.Forms.ComboBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button_Plik_XLS_Platnosci = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        '_Form_Opcje
        '
        Me._Form_Opcje.Location = New System.Drawing.Point(132, 132)
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "*.xls"
        Me.OpenFileDialog1.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        '
        'Button_Wczytaj
        '
        Me.Button_Wczytaj.AccessibleName = "IMPORTUJ"
        Me.Button_Wczytaj.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Wczytaj.BackgroundImage = CType(resources.GetObject("Button_Wczytaj.BackgroundImage"), System.Drawing.Image)
        Me.Button_Wczytaj.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Wczytaj.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Wczytaj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Wczytaj.Image = CType(resources.GetObject("Button_Wczytaj.Image"), System.Drawing.Image)
        Me.Button_Wczytaj.Location = New System.Drawing.Point(12, 78)
        Me.Button_Wczytaj.Name = "Button_Wczytaj"
        Me.Button_Wczytaj.Size = New System.Drawing.Size(481, 58)
        Me.Button_Wczytaj.TabIndex = 79
        Me.Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
        Me.Button_Wczytaj.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Wczytaj.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Wczytaj.UseVisualStyleBackColor = True
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.AccessibleName = "PIORUN"
        Me.Button_Zapisz.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Zapisz.BackgroundImage = CType(resources.GetObject("Button_Zapisz.BackgroundImage"), System.Drawing.Image)
        Me.Button_Zapisz.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Zapisz.Enabled = False
        Me.Button_Zapisz.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Zapisz.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Zapisz.Image = CType(resources.GetObject("Button_Zapisz.Image"), System.Drawing.Image)
        Me.Button_Zapisz.Location = New System.Drawing.Point(12, 382)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(481, 58)
        Me.Button_Zapisz.TabIndex = 78
        Me.Button_Zapisz.Text = "Rozpocznij import"
        Me.Button_Zapisz.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Zapisz.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Zapisz.UseVisualStyleBackColor = True
        '
        'RadioButton1
        '
        Me.RadioButton1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.BackColor = System.Drawing.Color.Transparent
        Me.RadioButton1.Checked = True
        Me.RadioButton1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RadioButton1.Location = New System.Drawing.Point(37, 301)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(196, 17)
        Me.RadioButton1.TabIndex = 86
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "Zakładaj brakujących kontrahentów"
        Me.RadioButton1.UseVisualStyleBackColor = False
        '
        'RadioButton_Nieokreslony
        '
        Me.RadioButton_Nieokreslony.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.RadioButton_Nieokreslony.AutoSize = True
        Me.RadioButton_Nieokreslony.BackColor = System.Drawing.Color.Transparent
        Me.RadioButton_Nieokreslony.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RadioButton_Nieokreslony.Location = New System.Drawing.Point(37, 324)
        Me.RadioButton_Nieokreslony.Name = "RadioButton_Nieokreslony"
        Me.RadioButton_Nieokreslony.Size = New System.Drawing.Size(343, 17)
        Me.RadioButton_Nieokreslony.TabIndex = 87
        Me.RadioButton_Nieokreslony.Text = "Dla brakujących kontrahentów użyj kontrahenta !NIEOKREŚLONY!"
        Me.RadioButton_Nieokreslony.UseVisualStyleBackColor = False
        '
        'CheckBox1
        '
        Me.CheckBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox1.Location = New System.Drawing.Point(37, 269)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(182, 17)
        Me.CheckBox1.TabIndex = 88
        Me.CheckBox1.Text = "Odszukuj kontrahentów po NIP-ie"
        Me.CheckBox1.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(5, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(96, 13)
        Me.Label2.TabIndex = 91
        Me.Label2.Text = "Importuj do rejestru"
        '
        'ComboBox_ImportDoRejestru
        '
        Me.ComboBox_ImportDoRejestru.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBox_ImportDoRejestru.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_ImportDoRejestru.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ComboBox_ImportDoRejestru.FormattingEnabled = True
        Me.ComboBox_ImportDoRejestru.Items.AddRange(New Object() {"Sprzedaży", "Zakupu"})
        Me.ComboBox_ImportDoRejestru.Location = New System.Drawing.Point(107, 39)
        Me.ComboBox_ImportDoRejestru.Name = "ComboBox_ImportDoRejestru"
        Me.ComboBox_ImportDoRejestru.Size = New System.Drawing.Size(386, 21)
        Me.ComboBox_ImportDoRejestru.TabIndex = 92
        '
        'Button1
        '
        Me.Button1.AccessibleName = "IMPORTUJ"
        Me.Button1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.BackgroundImage = CType(resources.GetObject("Button1.BackgroundImage"), System.Drawing.Image)
        Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button1.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
        Me.Button1.Location = New System.Drawing.Point(12, 142)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(481, 58)
        Me.Button1.TabIndex = 93
        Me.Button1.Text = "Otwórz plik JPK V7 XML  (opcjonalnie)"
        Me.Button1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button_Plik_XLS_Platnosci
        '
        Me.Button_Plik_XLS_Platnosci.AccessibleName = "IMPORTUJ"
        Me.Button_Plik_XLS_Platnosci.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Plik_XLS_Platnosci.BackgroundImage = CType(resources.GetObject("Button_Plik_XLS_Platnosci.BackgroundImage"), System.Drawing.Image)
        Me.Button_Plik_XLS_Platnosci.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Plik_XLS_Platnosci.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Plik_XLS_Platnosci.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Plik_XLS_Platnosci.Image = CType(resources.GetObject("Button_Plik_XLS_Platnosci.Image"), System.Drawing.Image)
        Me.Button_Plik_XLS_Platnosci.Location = New System.Drawing.Point(12, 206)
        Me.Button_Plik_XLS_Platnosci.Name = "Button_Plik_XLS_Platnosci"
        Me.Button_Plik_XLS_Platnosci.Size = New System.Drawing.Size(481, 58)
        Me.Button_Plik_XLS_Platnosci.TabIndex = 94
        Me.Button_Plik_XLS_Platnosci.Text = "Otwórz plik XLS z płatnościami (opcjonalnie)"
        Me.Button_Plik_XLS_Platnosci.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Plik_XLS_Platnosci.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Plik_XLS_Platnosci.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(505, 489)
        Me.Controls.Add(Me.Button_Plik_XLS_Platnosci)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ComboBox_ImportDoRejestru)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.RadioButton_Nieokreslony)
        Me.Controls.Add(Me.Button_Wczytaj)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(519, 503)
        Me.MinimumSize = New System.Drawing.Size(519, 503)
        Me.Name = "Form1"
        Me.Text = "Import VAT z JPK"
        Me.Controls.SetChildIndex(Me.Button_Zapisz, 0)
        Me.Controls.SetChildIndex(Me.RadioButton1, 0)
        Me.Controls.SetChildIndex(Me.Button_Wczytaj, 0)
        Me.Controls.SetChildIndex(Me.RadioButton_Nieokreslony, 0)
        Me.Controls.SetChildIndex(Me.CheckBox1, 0)
        Me.Controls.SetChildIndex(Me.Label2, 0)
        Me.Controls.SetChildIndex(Me.ComboBox_ImportDoRejestru, 0)
        Me.Controls.SetChildIndex(Me.Button1, 0)
        Me.Controls.SetChildIndex(Me.Button_Plik_XLS_Platnosci, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
