' Creates or picks the contractor record for an imported document row through the CDN object
' model. Dodaj_KNT either falls back to the shared undefined contractor or adds a new one. For a
' new one it sorts the contractor by the row's tax number, fills in currency, name, address and
' default accounts, saves the session and reads the saved record back by its acronym.
' Uzyj_KNT_Nieokreslony loads the undefined contractor, per currency where one is found, and
' writes the row's valid tax number, name and address onto it; any exception inside Dodaj_KNT's
' Try also ends there. Uzyj_KNT_Nieokreslony_New does the same from a Podmiot structure, and each
' of these methods replaces the form-level sesja_KNT with a fresh session.
Imports JK_Bibliotekax_4
Imports CDNBase

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    ''' <summary>
    ''' Row columns are read by position: 2 name, 3 postcode, 4 city, 5 street, 6 tax number, 23
    ''' currency symbol, 24 extra address, 28 identifier, 30 country. When _AutoNumer_KNT is True
    ''' and neither the tax number nor the identifier gives an acronym, no acronym is assigned here.
    ''' </summary>
    Public Function Dodaj_KNT(ByVal pom_tab_TraNag_row As Object, ByVal _AutoNumer_KNT As Boolean) As CDNHeal.Kontrahent
        Dim _NIP_NUMERYCZNIE As Long
        Dim pom_NIP As String
        Dim pom_Akronim As String = Nothing
        Dim Pom_Waluta As CDNHeal.Waluta
        Dim tablica_UE As String()


        Dim rKontrahent_KNT As CDNHeal.Kontrahent = Nothing

        If RadioButton_Nieokreslony.Checked = True Then 'Uzyj KNT nieokreslonego

            Call Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
            Call Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Użyję kontrahenta: !NIEOKREŚLONY!", JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)

            rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)

        Else

            ' Strips "BRAK", spaces and dashes, so "BRAK" alone becomes empty and "123-456-78-90"
            ' becomes "1234567890"; a result of three characters or fewer is then treated as no
            ' number at all.
            pom_NIP = (pom_tab_TraNag_row(6) & "").ToString().Replace("BRAK", "").Replace(" ", "").Replace("-", "").Trim()

            If pom_NIP.Length <= 3 Then
                pom_NIP = ""
            End If

            sesja_KNT = JK_OPT_Login.CreateSession()

            Try

                sesja_KNT = JK_OPT_Login.CreateSession()

                ' Podmioty and sesja_KNT are form-level; the record from addNew stays only in this
                ' session until Save.
                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")
                rKontrahent_KNT = Podmioty.addNew()

                'PODMIOT - KNT
                tablica_UE = {"AT", "BE", "CY", "CZ", "DK", "EE", "FI", "FR", "EL", "ES", "NL", "IE", "LT", "LU", "LV", "MT", "DE", "PL", "PT", "SK", "SI", "SE", "HU", "GB", "IT"}

                ' A leading underscore marks a literal acronym, handled in the final Else. An
                ' empty value passes this test because Mid on an empty string returns an empty
                ' string.
                If Mid(pom_NIP, 1, 1) <> "_" Then
                    ' Since values of three characters or fewer were cleared above, only
                    ' four-character values get here; for example "AB12" becomes both acronym and
                    ' GLN with Export 1.
                    If pom_NIP.Length > 0 And pom_NIP.Length < 5 Then
                        rKontrahent_KNT.Export = 1
                        rKontrahent_KNT.Akronim = pom_NIP
                        rKontrahent_KNT.GLN = pom_NIP
                        rKontrahent_KNT.Finalny = 0

                    Else
                        If pom_NIP <> "" Then

                            rKontrahent_KNT.Finalny = 0

                            ' Two-letter EU prefix: "PL1234567890" gives Export 3, NIPKraj "PL"
                            ' and keeps "1234567890" as acronym and NipE, without calling
                            ' SprawdzNIP. PL is in the list, so prefixed Polish numbers take this
                            ' path too.
                            If Array.IndexOf(tablica_UE, Mid(pom_NIP, 1, 2)) >= 0 Then
                                rKontrahent_KNT.Export = 3
                                rKontrahent_KNT.NumerNIP.NIPKraj = Mid(pom_NIP, 1, 2)
                                pom_NIP = Mid(pom_NIP, 3).Trim
                            Else

                                Try


                                    ' The implicit conversion to Long works as a digits-only
                                    ' check. A value such as "X1234567" throws, and the Catch sets
                                    ' Export 1 while the raw text stays as acronym and NipE.
                                    _NIP_NUMERYCZNIE = pom_NIP

                                    ' SprawdzNIP returning 0 means the number was rejected. NipE is
                                    ' then left empty and the announced tick count is the acronym.
                                    If rKontrahent_KNT.NumerNIP.SprawdzNIP("", pom_NIP) = 0 Then
                                        pom_Akronim = Now.Ticks

                                        Call Form_Status_Dodaj_Opis("#PBłędny NIP: " & pom_NIP & " !|Akronimem kontrahenta będzie: " & pom_Akronim, False, "", False, False)
                                        Call Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Błędny NIP: " & pom_NIP & " !|Akronimem kontrahenta będzie: " & pom_Akronim, JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)

                                        pom_NIP = ""
                                    End If

                                Catch ex As Exception
                                    rKontrahent_KNT.Export = 1
                                End Try

                            End If


                            ' pom_Akronim stays Nothing unless the number was rejected, so a valid
                            ' number becomes its own acronym.
                            rKontrahent_KNT.Akronim = If(pom_Akronim, pom_NIP)
                            rKontrahent_KNT.NipE = pom_NIP

                        Else

                            ' With no usable tax number, the acronym comes from the identifier
                            ' column behind the configured prefix, or otherwise from the clock
                            ' tick count. The contractor is then marked Finalny 1.
                            If IsNothing(pom_tab_TraNag_row(28)) = False AndAlso pom_tab_TraNag_row(28).ToString.ToUpper.Trim <> "" Then 'pole Identyfikator 
                                rKontrahent_KNT.Akronim = Przedrostek_dla_kontrahentow_ZSI & pom_tab_TraNag_row(28)
                            Else

                                If _AutoNumer_KNT = False Then
                                    rKontrahent_KNT.Akronim = Now.Ticks
                                End If

                            End If


                            rKontrahent_KNT.Finalny = 1

                        End If

                    End If

                Else


                    ' For example "_KOWAL" gives the acronym "KOWAL"; no tax number is stored on
                    ' this path.
                    rKontrahent_KNT.Akronim = Mid(pom_NIP, 2)
                    rKontrahent_KNT.Finalny = 1

                End If

                'WALUTA
                Pom_Waluta = sesja_KNT.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & pom_tab_TraNag_row(23).Trim().Replace("'", "''") & "'")
                ' The currency is looked up by the symbol in column 23, with quotes doubled. If
                ' that lookup throws, the Catch below switches to the undefined contractor.
                rKontrahent_KNT.Waluta = Pom_Waluta

                'Adres
                rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(2) & "").ToString(), 1, 50) 'Nazwa
                ' The name is split into 50-character chunks. A 120-character name puts characters
                ' 1–50 in Nazwa1, 51–100 here and 101–120 in Nazwa3; Mid returns empty when the
                ' start is past the end, and text beyond 150 characters is dropped.
                rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(2) & "").ToString(), 51, 50) 'Nazwa
                rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(2) & "").ToString(), 101, 50) 'Nazwa

                ' A non-blank extra-address column replaces the structured fields completely;
                ' otherwise street, postcode, city and country come from their separate columns.
                If pom_tab_TraNag_row(24).ToString.Trim <> "" Then
                    rKontrahent_KNT.Adres.Dodatkowe = If((pom_tab_TraNag_row(24) & "").ToString(), "")    'Adres
                Else
                    rKontrahent_KNT.Adres.Ulica = If((pom_tab_TraNag_row(5) & "").ToString(), "")    'Adres
                    rKontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row(3) & "").ToString() 'Kod_pocztowy
                    rKontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row(4) & "").ToString()    'Miasto
                    rKontrahent_KNT.Adres.Kraj = (pom_tab_TraNag_row(30) & "").ToString()    'kraj
                End If

                ' The default income and expense accounts are applied only when they are
                ' configured.
                If Domyslne_Konto_Przychodowe.Trim <> "" Then
                    rKontrahent_KNT.KontoOdb = Domyslne_Konto_Przychodowe
                End If

                If Domyslne_Konto_Rozchodowe.Trim <> "" Then
                    rKontrahent_KNT.KontoDost = Domyslne_Konto_Rozchodowe
                End If

                ' Save commits the new contractor, and any exception it raises is handled by the
                ' Catch below.
                sesja_KNT.Save()

                Call Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & (pom_tab_TraNag_row(2) & "").ToString() & " , NIP: " & pom_NIP, False, "", False, False)
                Call Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Dodano kontrahenta: " & (pom_tab_TraNag_row(2) & "").ToString() & " , NIP: " & pom_NIP, JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Ok, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)

                ' Reads the saved record back by its code, so the caller gets the stored object
                ' and not the one returned by addNew.
                rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & rKontrahent_KNT.Akronim.Replace("'", "''") & "'")

            Catch ex As Exception

                ' Any exception in the Try, including from the lookups or from Save, is logged and
                ' then replaced by the undefined contractor.
                Call Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row(2) & "").ToString() & " , NIP: " & pom_NIP & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                Call Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Błąd dodawania kontrahenta: " & (pom_tab_TraNag_row(2) & "").ToString() & " , NIP: " & pom_NIP & "|Użyję kontrahenta: !NIEOKREŚLONY!", JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)

                rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)

            End Try

        End If


        Return rKontrahent_KNT

    End Function

    ''' <summary>
    ''' The incoming rKontrahent_KNT is ignored and overwritten by the lookup. The tax number, name
    ''' and address are written onto the fetched record, and this method does not call Save.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony(ByVal rKontrahent_KNT As CDNHeal.Kontrahent, ByVal pom_tab_TraNag_row As Object) As CDNHeal.Kontrahent
        Dim _NIP_NUMERYCZNIE As Long
        Dim Pom_NIP_Zrodlo As String

        sesja_KNT = JK_OPT_Login.CreateSession()

        Dim pom_nazwa_KNT As String = "!NIEOKREŚLONY!"

        ' Documents not in PLN look for a currency-specific record; for example EUR gives the code
        ' "!NIEOKREŚLONY!_EUR". If that lookup throws, the base record is used instead.
        If pom_tab_TraNag_row(23).Trim() <> "PLN" Then
            pom_nazwa_KNT = pom_nazwa_KNT & "_" & pom_tab_TraNag_row(23).Trim()
        End If

        Try
            rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & pom_nazwa_KNT.Replace("'", "''") & "'")
        Catch ex As Exception
            rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
        End Try

        ' Unlike Dodaj_KNT, "BRAK" is not stripped here, so it fails the numeric conversion and is
        ' logged as an invalid number.
        Pom_NIP_Zrodlo = pom_tab_TraNag_row(6).ToString.Replace(" ", "").Replace("-", "").Trim()

        If Pom_NIP_Zrodlo.Trim <> "" Then

            If Mid(Pom_NIP_Zrodlo, 1, 1) <> "_" Then

                Try

                    ' The conversion to Long again serves as a digits-only check. A throw is
                    ' logged the same way as a rejected number, and NipE keeps whatever the record
                    ' loaded.
                    _NIP_NUMERYCZNIE = Pom_NIP_Zrodlo
                    'sprawdzam poprawność nipu
                    If rKontrahent_KNT.NumerNIP.SprawdzNIP("", Pom_NIP_Zrodlo) = 0 Then

                        Call Form_Status_Dodaj_Opis("#PBłędny NIP: " & Pom_NIP_Zrodlo & " !||Pomijam NIP w dokumencie!", False, "", False, False)
                        Call Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Błędny NIP: " & Pom_NIP_Zrodlo & " !||Pomijam NIP w dokumencie!", JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)

                    Else

                        rKontrahent_KNT.NipE = Pom_NIP_Zrodlo

                    End If

                Catch ex As Exception
                    Call Form_Status_Dodaj_Opis("#PBłędny NIP: " & Pom_NIP_Zrodlo & " !||Pomijam NIP w dokumencie!", False, "", False, False)
                    Call Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Błędny NIP: " & Pom_NIP_Zrodlo & " !||Pomijam NIP w dokumencie!", JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)
                End Try

            End If


        End If

        rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(2) & "").ToString(), 1, 50) 'Nazwa
        rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(2) & "").ToString(), 51, 50) 'Nazwa
        rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(2) & "").ToString(), 101, 50) 'Nazwa

        If pom_tab_TraNag_row(24).ToString.Trim <> "" Then
            rKontrahent_KNT.Adres.Dodatkowe = If((pom_tab_TraNag_row(24) & "").ToString(), "")    'Adres
        Else

            rKontrahent_KNT.Adres.Ulica = If((pom_tab_TraNag_row(5) & "").ToString(), "")    'Adres
            rKontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row(3) & "").ToString() 'Kod_pocztowy
            rKontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row(4) & "").ToString()    'Miasto
            rKontrahent_KNT.Adres.Kraj = (pom_tab_TraNag_row(30) & "").ToString()    'kraj

        End If

        Return rKontrahent_KNT


    End Function


    ''' <summary>
    ''' Always uses the base undefined record with no currency suffix. The tax number is checked as
    ''' country plus number and stored in its full form, with no numeric conversion first.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony_New(ByVal rKontrahent_KNT As CDNHeal.Kontrahent, ByVal pPodmiot As JK_Bibliotekax_4.JK_Struktury.Podmiot) As CDNHeal.Kontrahent

        sesja_KNT = JK_OPT_Login.CreateSession()

        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")

        If pPodmiot.Nip_Pelny.Trim <> "" Then


            Try

                'Kraj 
                'sprawdzam poprawność nipu
                If rKontrahent_KNT.NumerNIP.SprawdzNIP(pPodmiot.Nip_Kraj, pPodmiot.Nip) = 0 Then

                    Call Form_Status_Dodaj_Opis("#PBłędny NIP: " & pPodmiot.Nip_Pelny & " !||Pomijam NIP w dokumencie!", False, "", False, False)
                    Call Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Błędny NIP: " & pPodmiot.Nip_Pelny & " !||Pomijam NIP w dokumencie!", JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)

                Else
                    rKontrahent_KNT.NipE = pPodmiot.Nip_Pelny
                End If

            Catch ex As Exception
                Call Form_Status_Dodaj_Opis("#PBłędny NIP: " & pPodmiot.Nip_Pelny & " !||Pomijam NIP w dokumencie!", False, "", False, False)
                Call Form_StatusTree_Opis_AddNew(JK_TreeView._TN_Status._Tns_Opis, "Błędny NIP: " & pPodmiot.Nip_Pelny & " !||Pomijam NIP w dokumencie!", JK_TreeView._TN_Poziom._Tnp_Podrzedny, -1, JK_Funkcje_Graficzne._TN_Image._Tni_Brak, False, JK_Funkcje_Graficzne._Tlo._Tlo_Brak, JK_TreeView._TN_Poziom._Tnp_Brak)
            End Try


        End If

        rKontrahent_KNT.Nazwa1 = pPodmiot.Nazwa1 'Nazwa
        rKontrahent_KNT.Nazwa2 = pPodmiot.Nazwa2 'Nazwa
        rKontrahent_KNT.Nazwa3 = pPodmiot.Nazwa3 'Nazwa

        ' AdresDodatkowy may be Nothing, so it is replaced by an empty string before Trim and
        ' before assignment.
        If If(pPodmiot.Adres.AdresDodatkowy, "").Trim <> "" Then
            rKontrahent_KNT.Adres.Dodatkowe = If(pPodmiot.Adres.AdresDodatkowy, "")    'Adres
        Else

            rKontrahent_KNT.Adres.Ulica = pPodmiot.Adres.Ulica    'Adres
            rKontrahent_KNT.Adres.KodPocztowyZKreska = pPodmiot.Adres.KodPocztowy 'Kod_pocztowy
            rKontrahent_KNT.Adres.Miasto = pPodmiot.Adres.Miasto    'Miasto
            rKontrahent_KNT.Adres.Kraj = pPodmiot.Adres.Kraj 'kraj

        End If


        Return rKontrahent_KNT


    End Function

End Class
