' Stands in for Optima's COM library CDNRVAT: VAT register entries (CDN.RejestryVat), row of
' cdn.vatnag, with their elements (cdn.vattab), extra amounts (cdn.kwotydod) and JPK_V7 codes
' (cdn.vatjpk), all saved with the entry.
Imports Npgsql

Namespace CDNRVAT

    ''' <summary>
    ''' A VAT register entry.
    ''' </summary>
    Public Class VAT

        Friend ReadOnly Wiersz As Rekord
        Private ReadOnly Sesja As CDNBase.AdoSession
        Private _Podmiot As CDNHeal.Kontrahent
        Private _Waluta As CDNHeal.Waluta
        Private _WalutaDoVAT As CDNHeal.Waluta
        Private _FormaPlatnosci As CDNHeal.FormaPlatnosci
        Private ReadOnly _Elementy As CDNBase.ClientCollectionClass
        Private ReadOnly _KwotyDodatkowe As CDNBase.ClientCollectionClass
        Private ReadOnly Kody_JPKV7 As New List(Of String)

        Friend Sub New(Sesja As CDNBase.AdoSession, Wiersz As Rekord)
            Me.Sesja = Sesja
            Me.Wiersz = Wiersz
            _Elementy = New CDNBase.ClientCollectionClass(Function() New VATElement(Me))
            _KwotyDodatkowe = New CDNBase.ClientCollectionClass(Function() New KwotaDodatkowaClass())
            If Wiersz.Nowy Then
                KursL = 1
                KursM = 1
            End If
            Wiersz.Po_Wstawieniu = AddressOf Zapisz_Pozycje
        End Sub

        ''' <summary>
        ''' Register name, e.g. "SPRZEDAŻ".
        ''' </summary>
        Public Property Rejestr As String
            Get
                Return Wiersz.Tekst("van_rejestr")
            End Get
            Set(value As String)
                Wiersz.Ustaw("van_rejestr", value)
            End Set
        End Property

        ''' <summary>
        ''' 1 purchase, 2 sales.
        ''' </summary>
        Public Property Typ As Integer
            Get
                Return Wiersz.Liczba("van_typ")
            End Get
            Set(value As Integer)
                Wiersz.Ustaw("van_typ", value)
            End Set
        End Property

        ''' <summary>
        ''' Document number.
        ''' </summary>
        Public Property Dokument As String
            Get
                Return Wiersz.Tekst("van_dokument")
            End Get
            Set(value As String)
                Wiersz.Ustaw("van_dokument", value)
            End Set
        End Property

        Public Property DataZap As Date
            Get
                Return Wiersz.Data("van_datazap")
            End Get
            Set(value As Date)
                Wiersz.Ustaw("van_datazap", value)
            End Set
        End Property

        Public Property DataOpe As Date
            Get
                Return Wiersz.Data("van_dataope")
            End Get
            Set(value As Date)
                Wiersz.Ustaw("van_dataope", value)
            End Set
        End Property

        Public Property DataWys As Date
            Get
                Return Wiersz.Data("van_datawys")
            End Get
            Set(value As Date)
                Wiersz.Ustaw("van_datawys", value)
            End Set
        End Property

        ''' <summary>
        ''' The document's date: its issue date.
        ''' </summary>
        Public ReadOnly Property DataDok As Date
            Get
                Return DataWys
            End Get
        End Property

        Public Property DataObowiazkuPodatkowego As Date
            Get
                Return Wiersz.Data("van_dataobowiazkupodatkowego")
            End Get
            Set(value As Date)
                Wiersz.Ustaw("van_dataobowiazkupodatkowego", value)
            End Set
        End Property

        Public Property DataPrawaOdliczenia As Date
            Get
                Return Wiersz.Data("van_dataprawaodliczenia")
            End Get
            Set(value As Date)
                Wiersz.Ustaw("van_dataprawaodliczenia", value)
            End Set
        End Property

        ''' <summary>
        ''' Due date.
        ''' </summary>
        Public Property Termin As Date
            Get
                Return Wiersz.Data("van_termin")
            End Get
            Set(value As Date)
                Wiersz.Ustaw("van_termin", value)
            End Set
        End Property

        ''' <summary>
        ''' The counterparty: its ID, acronym, names, address, NIP country and export flag are
        ''' copied onto the entry.
        ''' </summary>
        Public Property Podmiot As CDNHeal.Kontrahent
            Get
                Return _Podmiot
            End Get
            Set(value As CDNHeal.Kontrahent)
                _Podmiot = value
                Wiersz.Ustaw("van_podmiotid", If(value.ID = 0, Nothing, CObj(value.ID)))
                Wiersz.Ustaw("van_kntkod", value.Akronim)
                Wiersz.Ustaw("van_kntnazwa1", value.Nazwa1)
                Wiersz.Ustaw("van_kntnazwa2", value.Nazwa2)
                Wiersz.Ustaw("van_kntnazwa3", value.Nazwa3)
                Wiersz.Ustaw("van_kntulica", value.Adres.Ulica)
                Wiersz.Ustaw("van_kntkodpocztowy", value.Adres.KodPocztowyZKreska)
                Wiersz.Ustaw("van_kntmiasto", value.Adres.Miasto)
                Wiersz.Ustaw("van_kntkraj", value.Adres.Kraj)
                Wiersz.Ustaw("van_kntadresdodatkowe", value.Adres.Dodatkowe)
                Wiersz.Ustaw("van_nipkraj", value.NumerNIP.NIPKraj)
                Wiersz.Ustaw("van_export", value.Export)
            End Set
        End Property

        ''' <summary>
        ''' The NIP printed on the entry.
        ''' </summary>
        Public Property NipE As String
            Get
                Return Wiersz.Tekst("van_nipe")
            End Get
            Set(value As String)
                Wiersz.Ustaw("van_nipe", value)
            End Set
        End Property

        ''' <summary>
        ''' The NIP country of the entry (NIPKraj).
        ''' </summary>
        Public ReadOnly Property KntNumerNIP As CDNHeal.NumerNIP
            Get
                Return New CDNHeal.NumerNIP(Wiersz, "van_nipkraj", Nothing)
            End Get
        End Property

        ''' <summary>
        ''' Country of consumption for OSS.
        ''' </summary>
        Public Property KodKrajuOSS As String
            Get
                Return Wiersz.Tekst("van_kodkrajuoss")
            End Get
            Set(value As String)
                Wiersz.Ustaw("van_kodkrajuoss", value)
            End Set
        End Property

        Public Property Export As Integer
            Get
                Return Wiersz.Liczba("van_export")
            End Get
            Set(value As Integer)
                Wiersz.Ustaw("van_export", value)
            End Set
        End Property

        ''' <summary>
        ''' 1 when the entry comes from a JPK_FA file.
        ''' </summary>
        Public Property JPK_FA As Integer
            Get
                Return Wiersz.Liczba("van_jpk_fa")
            End Get
            Set(value As Integer)
                Wiersz.Ustaw("van_jpk_fa", value)
            End Set
        End Property

        ''' <summary>
        ''' 1 for a correcting document.
        ''' </summary>
        Public Property Korekta As Integer
            Get
                Return Wiersz.Liczba("van_korekta")
            End Get
            Set(value As Integer)
                Wiersz.Ustaw("van_korekta", value)
            End Set
        End Property

        ''' <summary>
        ''' Number of the corrected document.
        ''' </summary>
        Public Property KorektaDo As String
            Get
                Return Wiersz.Tekst("van_korektado")
            End Get
            Set(value As String)
                Wiersz.Ustaw("van_korektado", value)
            End Set
        End Property

        ''' <summary>
        ''' KSeF number of the invoice.
        ''' </summary>
        Public Property NrKSeF As String
            Get
                Return Wiersz.Tekst("van_nrksef")
            End Get
            Set(value As String)
                Wiersz.Ustaw("van_nrksef", value)
            End Set
        End Property

        ''' <summary>
        ''' When KSeF accepted the invoice: a date, or a text holding one; empty text (a file
        ''' without the KSeF date) leaves it empty. Nothing when not set.
        ''' </summary>
        Public Property KSeFDataPrzyjecia As Object
            Get
                Return Wiersz.Wartosc("van_ksefdataprzyjecia")
            End Get
            Set(value As Object)
                Wiersz.Ustaw("van_ksefdataprzyjecia", If(value Is Nothing OrElse value.ToString.Trim = "", Nothing, CObj(CDate(value))))
            End Set
        End Property

        ''' <summary>
        ''' The entry's currency; its symbol is stored.
        ''' </summary>
        Public Property Waluta As CDNHeal.Waluta
            Get
                Return _Waluta
            End Get
            Set(value As CDNHeal.Waluta)
                _Waluta = value
                Wiersz.Ustaw("van_waluta", value.Symbol)
            End Set
        End Property

        ''' <summary>
        ''' The currency the VAT is counted in; its symbol is stored.
        ''' </summary>
        Public Property WalutaDoVAT As CDNHeal.Waluta
            Get
                Return _WalutaDoVAT
            End Get
            Set(value As CDNHeal.Waluta)
                _WalutaDoVAT = value
                Wiersz.Ustaw("van_walutadovat", value.Symbol)
            End Set
        End Property

        ''' <summary>
        ''' Units of currency the rate is given for (system amount = amount * KursM / KursL).
        ''' </summary>
        Public Property KursL As Decimal
            Get
                Return Wiersz.Kwota("van_kursl")
            End Get
            Set(value As Decimal)
                Wiersz.Ustaw("van_kursl", value)
            End Set
        End Property

        ''' <summary>
        ''' The rate: złoty for KursL units of the currency.
        ''' </summary>
        Public Property KursM As Decimal
            Get
                Return Wiersz.Kwota("van_kursm")
            End Get
            Set(value As Decimal)
                Wiersz.Ustaw("van_kursm", value)
            End Set
        End Property

        ''' <summary>
        ''' The payment form; its ID is stored.
        ''' </summary>
        Public Property FormaPlatnosci As CDNHeal.FormaPlatnosci
            Get
                Return _FormaPlatnosci
            End Get
            Set(value As CDNHeal.FormaPlatnosci)
                _FormaPlatnosci = value
                Wiersz.Ustaw("van_fplid", value.Wiersz.ID)
            End Set
        End Property

        ''' <summary>
        ''' The entry's elements (VATElement), one per rate.
        ''' </summary>
        Public ReadOnly Property Elementy As CDNBase.ClientCollectionClass
            Get
                Return _Elementy
            End Get
        End Property

        ''' <summary>
        ''' The entry's extra amounts (KwotaDodatkowaClass).
        ''' </summary>
        Public ReadOnly Property KwotyDodatkowe As CDNBase.ClientCollectionClass
            Get
                Return _KwotyDodatkowe
            End Get
        End Property

        ''' <summary>
        ''' Takes KursL and KursM from the entry's currency (PLN 1 / 1) after the currency was
        ''' changed. Pole names what else is recounted with it; nothing else is kept here.
        ''' </summary>
        Public Sub PrzeliczPoZmianieWaluty(Pole As String)
            If _Waluta Is Nothing Then
                KursL = 1
                KursM = 1
            Else
                KursL = _Waluta.KursL
                KursM = _Waluta.KursM
            End If
        End Sub

        ''' <summary>
        ''' Adds a JPK_V7 code (GTU_01, TP, MPP ...) to the entry, without checking whether it
        ''' applies. Each code is held once.
        ''' </summary>
        Public Sub DodajKodJPKV7Bezwarunkowo(Kod As String)
            If Not Kody_JPKV7.Contains(Kod) Then Kody_JPKV7.Add(Kod)
        End Sub

        ''' <summary>
        ''' The document numbers of the entries already in the register that clash with this one
        ''' (same document number, counterparty and register type), joined with ", "; "" when
        ''' none. The entry with ID Pomin_ID (0: none) is left out.
        ''' </summary>
        Public Function SprawdzDuplikatVATEx(Pomin_ID As Integer) As String
            Dim tbl As DataTable = Wybierz(Sesja.Polaczenie,
                "SELECT van_dokument FROM cdn.vatnag WHERE van_dokument = @p0 AND van_podmiotid IS NOT DISTINCT FROM @p1 " &
                "AND van_typ = @p2 AND van_vanid <> @p3 ORDER BY van_vanid",
                Dokument, Wiersz.Wartosc("van_podmiotid"), Typ, Pomin_ID)
            Return String.Join(", ", tbl.Rows.Cast(Of DataRow).Select(Function(r) r("van_dokument").ToString))
        End Function

        ''' <summary>
        ''' Writes the elements, extra amounts and codes of the entry just inserted.
        ''' </summary>
        Private Sub Zapisz_Pozycje(conn As NpgsqlConnection, tr As NpgsqlTransaction, Id As Integer)
            Dim lp As Integer = 0
            For Each e As VATElement In _Elementy.Elementy
                lp += 1
                Wykonaj(conn, tr, "INSERT INTO cdn.vattab (vat_vanid, vat_lp, vat_stawka, vat_flaga, vat_odliczenia, vat_netto, vat_vat, vat_brutto, " &
                        "vat_nettosys, vat_vatsys, vat_nettosysdovat, vat_vatsysdovat, vat_katid, vat_katopis) " &
                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)",
                        Id, lp, e.Stawka, e.Flaga, e.Odliczenia, e.Netto, e.VAT, e.Brutto,
                        e.NettoSys, e.VATSys, e.NettoSysDoVAT, e.VATSysDoVAT,
                        If(e.Kategoria Is Nothing, Nothing, CObj(e.Kategoria.Wiersz.ID)), e.KatOpis)
            Next
            lp = 0
            For Each k As KwotaDodatkowaClass In _KwotyDodatkowe.Elementy
                lp += 1
                Wykonaj(conn, tr, "INSERT INTO cdn.kwotydod (kdo_vanid, kdo_lp, kdo_kontomaid, kdo_kontoma, kdo_opis, kdo_kwota) " &
                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                        Id, lp, If(k.KontoMa Is Nothing, Nothing, CObj(k.KontoMa.Wiersz.ID)),
                        If(k.KontoMa Is Nothing, Nothing, k.KontoMa.Numer), k.Opis, k.Kwota)
            Next
            For Each kod As String In Kody_JPKV7
                Wykonaj(conn, tr, "INSERT INTO cdn.vatjpk (vjp_vanid, vjp_kod) VALUES (@p0, @p1)", Id, kod)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' One element (rate line) of a VAT entry. Setting Netto counts VAT at the rate (taxed
    ''' elements only) and Brutto; setting VAT counts Brutto; setting Brutto counts VAT and Netto
    ''' from it. The system amounts follow at the entry's rate unless set.
    ''' </summary>
    Public Class VATElement

        Private ReadOnly Naglowek As CDNRVAT.VAT
        Private _Netto, _VAT, _Brutto As Decimal

        Friend Sub New(Naglowek As CDNRVAT.VAT)
            Me.Naglowek = Naglowek
        End Sub

        ''' <summary>
        ''' VAT rate in per cent, e.g. 23.
        ''' </summary>
        Public Property Stawka As Decimal

        ''' <summary>
        ''' 1 exempt, 2 taxed, 4 not subject.
        ''' </summary>
        Public Property Flaga As Integer = 2

        Public Property Odliczenia As Integer

        Public Property NettoSys As Decimal
        Public Property NettoSysDoVAT As Decimal
        Public Property VATSys As Decimal
        Public Property VATSysDoVAT As Decimal

        ''' <summary>
        ''' The category; its ID is stored.
        ''' </summary>
        Public Property Kategoria As CDNHeal.Kategoria

        Public Property KatOpis As String

        Public Property Netto As Decimal
            Get
                Return _Netto
            End Get
            Set(value As Decimal)
                _Netto = value
                Ustaw_VAT(If(Flaga = 2, Math.Round(value * Stawka / 100, 2, MidpointRounding.AwayFromZero), 0D))
                NettoSys = Na_PLN(value)
                NettoSysDoVAT = NettoSys
            End Set
        End Property

        Public Property VAT As Decimal
            Get
                Return _VAT
            End Get
            Set(value As Decimal)
                Ustaw_VAT(value)
            End Set
        End Property

        Public Property Brutto As Decimal
            Get
                Return _Brutto
            End Get
            Set(value As Decimal)
                Dim podatek As Decimal = If(Flaga = 2, Math.Round(value * Stawka / (100 + Stawka), 2, MidpointRounding.AwayFromZero), 0D)
                Netto = value - podatek
                Ustaw_VAT(podatek)
            End Set
        End Property

        Private Sub Ustaw_VAT(Kwota As Decimal)
            _VAT = Kwota
            _Brutto = _Netto + Kwota
            VATSys = Na_PLN(Kwota)
            VATSysDoVAT = VATSys
        End Sub

        ''' <summary>
        ''' An amount in the entry's currency turned into złoty at its rate.
        ''' </summary>
        Private Function Na_PLN(Kwota As Decimal) As Decimal
            Dim kursL As Decimal = If(Naglowek.KursL = 0, 1D, Naglowek.KursL)
            Return Math.Round(Kwota * Naglowek.KursM / kursL, 2, MidpointRounding.AwayFromZero)
        End Function

    End Class

    ''' <summary>
    ''' An extra amount of a VAT entry, credited to an account.
    ''' </summary>
    Public Class KwotaDodatkowaClass

        ''' <summary>
        ''' The account credited; its ID and number are stored.
        ''' </summary>
        Public Property KontoMa As CDNKH.Konto

        Public Property Opis As String

        Public Property Kwota As Decimal

    End Class

End Namespace
