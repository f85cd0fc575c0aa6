' Creates counterparties in the accounting library through a session object, and manages the
' document header grid and its positions pane on the form. Dodaj_KNT_New either hands off to the
' undefined-counterparty routine or builds a new record from a Podmiot. It normalises the tax
' number to choose the acronym, export type and Finalny flag, then saves and reloads the record,
' and any failure falls back to the undefined counterparty. Selecting a header row loads that
' document's positions into the lower grid. One routine shows or hides the positions pane, keeps
' the splitter distance and visibility in the container's Tag, and stores the choice in
' configuration.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_TreeView

Imports CDNBase
Imports CDNHeal
Imports CDNKH

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    'Required by the Windows Form Designer

    Public Function Dodaj_KNT_New(pPodmiot As JK_Bibliotekax_4.JK_Struktury.Podmiot, _AutoNumer_KNT As Boolean, Waluta As String) As CDNHeal.Kontrahent

        ' Stays Nothing until one branch assigns it, so the undefined-counterparty routine
        ' receives Nothing on the radio-button path.
        Dim nKontrahent As CDNHeal.Kontrahent = Nothing

        If Me.RadioButton_Nieokreslony.Checked = True Then
            'Użyję kontrahenta: !NIEOKREŚLONY!

            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)

            Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Użyję kontrahenta: !NIEOKREŚLONY!", JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)

            nKontrahent = Uzyj_KNT_Nieokreslony_New(nKontrahent, pPodmiot)

        Else

            ' Użyję kontrahenta IMPORTOWEGO

            ' Dodam pierwszy Kontrahent
            Dim pNIP = pPodmiot.Nip_Pelny.ToUpper.Replace("BRAK", "").Replace(" ", "").Replace("-", "").Trim
            Dim pAkronim As String = Nothing

            ' NIPs of three characters or fewer are emptied, so "BRAK" or "PL" alone ends up as
            ' "". For example, "PL 123-456-78-90" becomes "PL1234567890" and is kept.
            If pNIP.Length <= 3 Then
                pNIP = ""
            End If


            sesja_KNT = JK_OPT_Login.CreateSession

            Try

                sesja_KNT = JK_OPT_Login.CreateSession

                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")

                nKontrahent = Podmioty.addNew

                ' Two-letter prefixes recognised as a country marker at the start of the NIP. Only
                ' these switch the record to Export 3 with NIPKraj set.
                Dim Kraje() As String = {"AT", "BE", "CY", "CZ", "DK", "EE", "FI", "FR", "EL", "ES", "NL", "IE", "LT", "LU", "LV", "MT", "DE", "PL", "PT", "SK", "SI", "SE", "HU", "GB", "IT"}

                ' A leading underscore marks the value as an explicit acronym rather than a tax
                ' number. An emptied NIP gives Mid = "", so it never takes this path.
                If Not Mid(pNIP, 1, 1) = "_" Then

                    ' After the earlier emptying, the length here is 0 or at least 4, so this
                    ' branch catches exactly four-character values. For example, "ABCD" becomes
                    ' the acronym and GLN with Export 1.
                    If pNIP.Length > 0 And pNIP.Length < 5 Then

                        nKontrahent.Export = 1

                        nKontrahent.Akronim = pNIP
                        nKontrahent.GLN = pNIP
                        nKontrahent.Finalny = 0


                    Else

                        If Not pNIP = "" Then

                            nKontrahent.Finalny = 0

                            ' With a prefix, for example "PL1234567890", the record gets Export 3,
                            ' NIPKraj "PL" and pNIP "1234567890". pAkronim stays Nothing on this
                            ' path, so a missing Kod makes the stripped number the acronym.
                            If Not Array.IndexOf(Kraje, Mid(pNIP, 1, 2)) < 0 Then 'Sprawdzam czy na początku nie ma oznaczenia kraju

                                nKontrahent.Export = 3

                                nKontrahent.NumerNIP.NIPKraj = Mid(pNIP, 1, 2)

                                pNIP = Mid(pNIP, 3).Trim

                            Else

                                Try

                                    Dim pNIP_Numerycznie As Long
                                    ' A value that is not a whole number, or is too large for
                                    ' Long, throws here. The catch then sets Export 1 and keeps
                                    ' pNIP unchanged for the acronym and NipE.
                                    pNIP_Numerycznie = CLng(pNIP)

                                    ' Clearing pNIP leaves NipE blank. The acronym then comes
                                    ' from the code prefix, or else is the announced tick count.
                                    If nKontrahent.NumerNIP.SprawdzNIP("", pNIP) = 0 Then 'NIP jest inny niż PL
                                        ' The tick count is converted to its decimal digits as a
                                        ' string. The same value is shown in both status messages
                                        ' so the user can find the record.
                                        pAkronim = Now.Ticks
                                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłędny NIP: " + pNIP + " !|Akronimem kontrahenta będzie: " & pAkronim, False, "", False, False)

                                        Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Błędny NIP: " + pNIP + " !|Akronimem kontrahenta będzie: " & pAkronim, JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)
                                        pNIP = ""
                                    End If

                                Catch ex As Exception

                                    nKontrahent.Export = 1

                                End Try

                            End If

                            ' A non-blank Kod wins over the NIP and is prefixed with
                            ' Przedrostek_dla_kontrahentow_ZSI. A null or blank Kod falls back to
                            ' the tick acronym when one was set, else to the cleaned NIP.
                            If Not IsNothing(pPodmiot.Kod) Then
                                If Not pPodmiot.Kod.ToString.ToUpper.Trim = "" Then
                                    nKontrahent.Akronim = Me.Przedrostek_dla_kontrahentow_ZSI + pPodmiot.Kod
                                Else
                                    nKontrahent.Akronim = If(pAkronim, pNIP)
                                End If
                            Else
                                nKontrahent.Akronim = If(pAkronim, pNIP)
                            End If

                            nKontrahent.NipE = pNIP

                        Else

                            ' With no NIP, the acronym comes from the prefixed Kod. Otherwise it
                            ' comes from the tick count, unless _AutoNumer_KNT is True, in which
                            ' case no acronym is assigned here. Finalny is then set to 1.
                            If Not IsNothing(pPodmiot.Kod) Then
                                If Not pPodmiot.Kod.ToString.ToUpper.Trim = "" Then
                                    nKontrahent.Akronim = Me.Przedrostek_dla_kontrahentow_ZSI + pPodmiot.Kod
                                Else
                                    If _AutoNumer_KNT = False Then
                                        nKontrahent.Akronim = Now.Ticks
                                    End If
                                End If
                            Else
                                If _AutoNumer_KNT = False Then
                                    nKontrahent.Akronim = Now.Ticks
                                End If
                            End If

                            nKontrahent.Finalny = 1
                        End If

                    End If

                Else

                    ' For example, "_ABC1" gives the acronym "ABC1" with Finalny 1. Export is not
                    ' set on this path.
                    nKontrahent.Akronim = Mid(pNIP, 2)
                    nKontrahent.Finalny = 1
                End If

                ' A blank currency or PLN leaves the counterparty's currency untouched. Quotes are
                ' doubled for the filter, so "US'D" is looked up as 'US''D'. The currency comes from
                ' the session that saves the counterparty.
                If Waluta.Trim <> "" And Waluta.Trim.ToUpper <> "PLN" Then
                    Dim _Waluta As CDNHeal.Waluta = sesja_KNT.CreateObject("CDN.Waluty").Item("WNa_Symbol='" + Waluta.Trim.Replace("'", "''") + "'")
                    nKontrahent.Waluta = _Waluta
                End If

                nKontrahent.Nazwa1 = pPodmiot.Nazwa1
                nKontrahent.Nazwa2 = pPodmiot.Nazwa2
                nKontrahent.Nazwa3 = pPodmiot.Nazwa3

                ' A non-blank additional address replaces the structured one: street, postcode,
                ' city and country are then not copied.
                If If(pPodmiot.Adres.AdresDodatkowy, "").Trim <> "" Then

                    nKontrahent.Adres.Dodatkowe = If(pPodmiot.Adres.AdresDodatkowy, "")

                Else

                    nKontrahent.Adres.Ulica = pPodmiot.Adres.Ulica
                    nKontrahent.Adres.KodPocztowyZKreska = pPodmiot.Adres.KodPocztowy
                    nKontrahent.Adres.Miasto = pPodmiot.Adres.Miasto
                    nKontrahent.Adres.Kraj = pPodmiot.Adres.Kraj

                End If

                ' The accounts have their own Try so that a failure only logs a status message and
                ' the counterparty is still saved. Blank settings leave both account fields
                ' unassigned.
                Try

                    If Not Domyslne_Konto_Przychodowe.Trim = "" Then
                        nKontrahent.KontoOdb = Domyslne_Konto_Przychodowe
                    End If

                    If Not Domyslne_Konto_Rozchodowe.Trim = "" Then
                        nKontrahent.KontoDost = Domyslne_Konto_Rozchodowe
                    End If

                Catch ex As Exception
                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłąd dodawania konta księgowego dla kontrahenta: " + pPodmiot.Nazwa + " , NIP: " + pNIP, False, "", False, False)
                    Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "PBłąd dodawania konta księgowego dla kontrahenta: " + pPodmiot.Nazwa + " , NIP: " + pNIP, JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)
                End Try


                ' Save runs only after every field is set. An exception from Save lands in the
                ' outer catch and switches to the undefined counterparty.
                sesja_KNT.Save()
                Call JK_Bibliotekax_4.JK_Redukuj_Pamiec()

                ' The list message shows the original Nip_Pelny, while the tree message shows the
                ' cleaned pNIP.
                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PDodano kontrahenta: " + pPodmiot.Nazwa + " , NIP: " + pPodmiot.Nip_Pelny, False, "", False, False)
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Dodano kontrahenta: " + pPodmiot.Nazwa + " , NIP: " + pNIP, JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Ok, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)
                ' The returned object is looked up again through the session by its ID after the
                ' save, instead of returning the object built above.
                nKontrahent = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_KntID =" & nKontrahent.ID & " ")

            Catch ex As Exception

                ' Any failure in the block, from session creation to the reload, ends here. The
                ' routine then receives whatever nKontrahent holds at that point: Nothing or the
                ' unsaved new object.
                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " + pPodmiot.Nazwa + " , NIP: " + pNIP + "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Błąd dodawania kontrahenta (new): " + pPodmiot.Nazwa + " , NIP: " + pNIP + "|Użyję kontrahenta: !NIEOKREŚLONY!", JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)
                nKontrahent = Uzyj_KNT_Nieokreslony_New(nKontrahent, pPodmiot)


            End Try

        End If

        Return nKontrahent

    End Function

    Private Sub DGV_Nag_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_Nag.CellContentClick

    End Sub

    ''' <summary>
    ''' Rebuilds the lower positions grid for the header row that holds the first selected cell.
    ''' </summary>
    Private Sub DGV_Nag_SelectionChanged(sender As Object, e As EventArgs) Handles DGV_Nag.SelectionChanged


        ' Starts from an empty array, so with no selection the positions grid is refreshed empty.
        ReDim _DokumentyVAT_Pozycje(-1)

        If Me.DGV_Nag.SelectedCells.Count > 0 Then

            Dim _NrDokumentu As String

            ' Concatenating with "" turns a Nothing cell value into an empty string before Trim.
            _NrDokumentu = (Me.DGV_Nag.Rows(Me.DGV_Nag.SelectedCells(0).RowIndex).Cells("NrDokumentu").Value & "").ToString.Trim

            ' Looks up the document's index by its full number, then takes that document's
            ' positions.
            Dim _Dokument_VAT = Me._DokumentyVAT.Dokumenty_VAT(Me._DokumentyVAT.Oddaj_DokumentID_By_NrPelny(_NrDokumentu))

            Me._DokumentyVAT_Pozycje = _Dokument_VAT.Pozycje

        End If

        Me.JKDGV_Poz.Odswiez_DGV(True, Me._DokumentyVAT_Pozycje, False)

    End Sub

    Private Sub TSSL_Szczegoly_Dokumentu_Elem_Click(sender As Object, e As System.EventArgs) Handles TSSL_Szczegoly_Dokumentu_Elem.Click

        Call Szczegoly_Dokumentu_Elem_pokaz_ukryj(Me.SplitContainer1)

    End Sub

    ''' <summary>
    ''' Shows or hides the positions pane. pokaz True or False forces a state, and Nothing toggles
    ''' based on Tag(1). Tag holds {saved splitter distance, visible flag}, where -1 means no
    ''' distance has been saved yet.
    ''' </summary>
    Private Sub Szczegoly_Dokumentu_Elem_pokaz_ukryj(ByRef _SplitContainer As SplitContainer, Optional pokaz As Boolean? = Nothing)

        ' Does nothing while the form is loading, so no layout or configuration write happens
        ' then.
        If Me._load = True Then
            Exit Sub
        End If

        ' The Tag is created on first use with the pane counted as visible, so the first toggle
        ' hides it.
        If IsNothing(_SplitContainer.Tag) Then
            _SplitContainer.Tag = {-1, True}
        End If

        If Not IsNothing(pokaz) Then

            Select Case pokaz

                Case True ' pokazuję podgląd

                    Me.DGV_Poz.Visible = True

                    Me.TSSL_Szczegoly_Dokumentu_Elem.Image = My.Resources.Resources.Oko_Zamkniete_16x16
                    Me.TSSL_Szczegoly_Dokumentu_Elem.ToolTipText = "Ukryj podgląd pozycji dokumentu"
                    Me.TSSL_Szczegoly_Dokumentu_Elem.Text = "Ukryj pozycje dokumentu"
                    Me.SplitContainer1.Visible = False

                    _SplitContainer.IsSplitterFixed = False

                    ' With nothing saved, the splitter is placed at two thirds of the height: a
                    ' height of 600 gives CInt(600 / 3) * 2 = 400.
                    If _SplitContainer.Tag(0) = -1 Then
                        _SplitContainer.SplitterDistance = CInt(_SplitContainer.Height / 3) * 2
                    Else
                        _SplitContainer.SplitterDistance = _SplitContainer.Tag(0)
                    End If
                    _SplitContainer.Visible = True

                    ' Stores "Tak" under this key for the current database, so the shown state is
                    ' written to configuration.
                    Call JK_CFG.JK_CFG_Zapisz("Pokaż Szczegóły Dokumentu Elem", "Tak", Module_JK_Tabele.__OPT_Aktualna_Baza, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, JK_Struktury.MyApp_CFG_Parametry_Class.MyApp_CFG_Parametry_Enum_Typ._String, Nothing, Nothing)

                    _SplitContainer.Tag(1) = True

                Case False 'Ukrywam

                    Me.DGV_Poz.Visible = False

                    Me.TSSL_Szczegoly_Dokumentu_Elem.Image = My.Resources.Resources.Oko_Otwarte_16x16
                    Me.TSSL_Szczegoly_Dokumentu_Elem.ToolTipText = "Pokaż podgląd pozycji dokumentu"
                    Me.TSSL_Szczegoly_Dokumentu_Elem.Text = "Pokaż pozycje dokumentu"
                    _SplitContainer.Visible = False

                    ' Ensures a two-thirds distance exists before it is saved, so a later show has
                    ' a real value to restore.
                    If _SplitContainer.Tag(0) = -1 Then
                        _SplitContainer.SplitterDistance = CInt(_SplitContainer.Height / 3) * 2
                    End If

                    ' The current distance is saved before collapsing, because the collapse
                    ' overwrites SplitterDistance.
                    _SplitContainer.Tag(0) = _SplitContainer.SplitterDistance

                    _SplitContainer.IsSplitterFixed = True
                    ' Collapses the pane to just above the status strip: a height of 600 with a
                    ' 22-pixel strip gives 600 - 22 - 10 = 568. The splitter is fixed so the user
                    ' cannot drag it open.
                    _SplitContainer.SplitterDistance = _SplitContainer.Height - Me.StatusStrip3.Height - 10
                    _SplitContainer.Visible = True

                    Call JK_CFG.JK_CFG_Zapisz("Pokaż Szczegóły Dokumentu Elem", "Nie", Module_JK_Tabele.__OPT_Aktualna_Baza, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, JK_Struktury.MyApp_CFG_Parametry_Class.MyApp_CFG_Parametry_Enum_Typ._String, Nothing, Nothing)

                    _SplitContainer.Tag(1) = False

            End Select

        Else

            ' Toggle mode repeats the forced hide or show depending on the stored flag. The
            ' container is made invisible while it is resized and shown again afterwards.
            If _SplitContainer.Tag(1) = True Then

                Me.DGV_Poz.Visible = False

                Me.TSSL_Szczegoly_Dokumentu_Elem.Image = My.Resources.Resources.Oko_Otwarte_16x16
                Me.TSSL_Szczegoly_Dokumentu_Elem.ToolTipText = "Pokaż podgląd pozycji dokumentu"
                Me.TSSL_Szczegoly_Dokumentu_Elem.Text = "Pokaż pozycje dokumentu"
                _SplitContainer.Visible = False

                ' Unlike the forced hide, this saves the current distance as it is, without first
                ' checking for -1.
                _SplitContainer.Tag(0) = _SplitContainer.SplitterDistance

                _SplitContainer.IsSplitterFixed = True
                _SplitContainer.SplitterDistance = _SplitContainer.Height - Me.StatusStrip3.Height - 10
                _SplitContainer.Visible = True

                Call JK_CFG.JK_CFG_Zapisz("Pokaż Szczegóły Dokumentu Elem", "Nie", Module_JK_Tabele.__OPT_Aktualna_Baza, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, JK_Struktury.MyApp_CFG_Parametry_Class.MyApp_CFG_Parametry_Enum_Typ._String, Nothing, Nothing)

                _SplitContainer.Tag(1) = False

            Else

                Me.DGV_Poz.Visible = True

                Me.TSSL_Szczegoly_Dokumentu_Elem.Image = My.Resources.Resources.Oko_Zamkniete_16x16
                Me.TSSL_Szczegoly_Dokumentu_Elem.ToolTipText = "Ukryj podgląd pozycji dokumentu"
                Me.TSSL_Szczegoly_Dokumentu_Elem.Text = "Ukryj pozycje dokumentu"
                _SplitContainer.Visible = False
                _SplitContainer.IsSplitterFixed = False

                If _SplitContainer.Tag(0) = -1 Then
                    _SplitContainer.SplitterDistance = CInt(_SplitContainer.Height / 3) * 2
                End If
                _SplitContainer.SplitterDistance = _SplitContainer.Tag(0)
                _SplitContainer.Visible = True

                Call JK_CFG.JK_CFG_Zapisz("Pokaż Szczegóły Dokumentu Elem", "Tak", Module_JK_Tabele.__OPT_Aktualna_Baza, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, JK_Struktury.MyApp_CFG_Parametry_Class.MyApp_CFG_Parametry_Enum_Typ._String, Nothing, Nothing)

                _SplitContainer.Tag(1) = True

            End If

        End If


    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The base Dispose sits in Finally, so it runs even if disposing the component container
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
