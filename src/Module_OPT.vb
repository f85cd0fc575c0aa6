''' <summary>
''' Builds the counterparty record for a document through sessions opened from the shared login
''' object. JK_OPT_Dodaj_KNT takes one of two paths. The first creates and saves a new counterparty
''' keyed by its normalized NIP. The second, JK_OPT_Uzyj_KNT_Nieokreslony, falls back to the
''' '!NIEOKREŚLONY!' record, filled with the same name and address values. The fallback is used when
''' the caller asks for it, when the NIP is empty or fails validation, or when creating the record
''' throws. Each status message goes to JK_Bibliotekax_4.Form_Status_Dodaj_Opis.
''' </summary>
Module Module_OPT

    Public JK_OPT_Sesja As Object

    ''' <summary>
    ''' Both functions call CreateSession on this object, so it must be assigned before either one
    ''' runs.
    ''' </summary>
    Public JK_OPT_Login As Object
    Public JK_OPT_Application As CDNBase.Application


    ''' <summary>
    ''' The unidentified counterparty last handed out. Each fallback row looks it up anew in a
    ''' session of its own, so no row overwrites the values another row wrote.
    ''' </summary>
    Public JK_OPT_Nieokreslony As Object = Nothing
    Public przedrostek As String = "<"
    Public przyrostek As String = "<"

    Public Function JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe As Boolean, _Dodatkowe As String, _NIP As String, _Nazwa As String, _KodPocztowy As String, _Miasto As String, _Ulica As String)

        Dim sesjax As Object = JK_OPT_Login.CreateSession()
        ' Every call opens a fresh session and replaces this shared field with the record fetched
        ' in it.
        JK_OPT_Nieokreslony = sesjax.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")

        Dim kontrahent As Object = JK_OPT_Nieokreslony

        ' Spaces and dashes are stripped, so "123-456 78 90" becomes "1234567890".
        kontrahent.NipE = _NIP.Replace(" ", "").Replace("-", "").Trim()
        ' A 120-character name splits into characters 1–50, 51–100 and 101–120; Nazwa3 gets ""
        ' when the name has 100 characters or fewer.
        kontrahent.Nazwa1 = Mid(_Nazwa.Trim(), 1, 50)
        kontrahent.Nazwa2 = Mid(_Nazwa.Trim(), 51, 50)
        kontrahent.Nazwa3 = Mid(_Nazwa.Trim(), 101, 50)
        ' Only one address form is written; the other fields keep what the record holds.
        If _czy_Dodatkowe = True Then
            kontrahent.Adres.Dodatkowe = _Dodatkowe.Trim
        Else
            kontrahent.Adres.Ulica = _Ulica.Trim
            kontrahent.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
            kontrahent.Adres.Miasto = _Miasto.Trim
        End If

        ' No Save is called here, so these values stay only on the object from this call's
        ' session.
        Return kontrahent

    End Function

    Public Function JK_OPT_Dodaj_KNT(_czy_Nieokreslony As Boolean, _czy_Dodatkowe As Boolean, _Dodatkowe As String, _NIP As String, _Nazwa As String, _KodPocztowy As String, _Miasto As String, _Ulica As String)

        Dim kontrahent As Object

        If _czy_Nieokreslony = True Then

            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
            kontrahent = Module_OPT.JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)

        Else

            ' The same normalization as in the fallback is applied; an empty result skips creation
            ' and uses the fallback.
            Dim _NIP_Final As String = _NIP.Replace(" ", "").Replace("-", "").Trim
            If _NIP_Final <> "" Then
                Try
                    Dim sesjax As Object = JK_OPT_Login.CreateSession()
                    Dim obiektx As Object = sesjax.CreateObject("CDN.Kontrahenci")
                    kontrahent = obiektx.addNew
                    ' A result of 0 counts as an invalid NIP. The fallback then gets the raw _NIP
                    ' and normalizes it again itself.
                    If kontrahent.NumerNIP.SprawdzNIP("", _NIP_Final) = 0 Then
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłędny NIP: " + _NIP_Final + " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!", False, "", False, False)
                        _NIP_Final = ""
                        kontrahent = Module_OPT.JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                    Else
                        ' The normalized NIP doubles as the acronym, which the reload after saving
                        ' uses as the lookup key.
                        kontrahent.Akronim = _NIP_Final
                        kontrahent.NipE = _NIP_Final
                        kontrahent.Finalny = 0
                        kontrahent.Nazwa1 = Mid(_Nazwa.Trim(), 1, 50)
                        kontrahent.Nazwa2 = Mid(_Nazwa.Trim(), 51, 50)
                        kontrahent.Nazwa3 = Mid(_Nazwa.Trim(), 101, 50)
                        If _czy_Dodatkowe = True Then
                            kontrahent.Adres.Dodatkowe = _Dodatkowe.Trim
                        Else
                            kontrahent.Adres.Ulica = _Ulica.Trim
                            kontrahent.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
                            kontrahent.Adres.Miasto = _Miasto.Trim
                        End If

                        ' The save must come before the reload, or the Knt_Kod lookup would not
                        ' find the new record.
                        sesjax.Save()
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PDodano kontrahenta: " + _Nazwa.Trim() + " , NIP: " + _NIP_Final, False, "", False, False)
                        ' The returned object is the saved record read back through the same
                        ' session, not the addNew object.
                        kontrahent = sesjax.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & kontrahent.Akronim & "'")
                    End If

                Catch ex As Exception
                    ' Any exception in the block above, including one from Save, lands here and
                    ' switches to the fallback.
                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " + _Nazwa.Trim() + " , NIP: " + _NIP_Final + "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                    kontrahent = Module_OPT.JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                End Try

            Else

                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " + _Nazwa.Trim() + "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                kontrahent = Module_OPT.JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)

            End If
        End If

        Return kontrahent

    End Function


End Module
