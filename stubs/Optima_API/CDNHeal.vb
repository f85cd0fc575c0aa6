' Stands in for Optima's COM library CDNHeal: counterparties (CDN.Kontrahenci) with their address
' and NIP, currencies (CDN.Waluty), payment forms (CDN.FormyPlatnosci), exchange-rate types
' (CDN.TypyKursowWalut) and categories (CDN.Kategorie), each a row of its CDN table.

Namespace CDNHeal

    ''' <summary>
    ''' A counterparty, row of cdn.kontrahenci.
    ''' </summary>
    Public Class Kontrahent

        Friend ReadOnly Wiersz As Rekord

        ''' <summary>
        ''' An empty counterparty of no session (callers replace it with one from a collection).
        ''' </summary>
        Public Sub New()
            Me.New(New Rekord("kontrahenci", "knt_kntid", Nothing))
        End Sub

        Friend Sub New(Wiersz As Rekord)
            Me.Wiersz = Wiersz
        End Sub

        ''' <summary>
        ''' knt_kntid, 0 until the session is saved.
        ''' </summary>
        Public ReadOnly Property ID As Integer
            Get
                Return Wiersz.ID
            End Get
        End Property

        Public Property Akronim As String
            Get
                Return Wiersz.Tekst("knt_kod")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_kod", value)
            End Set
        End Property

        Public Property GLN As String
            Get
                Return Wiersz.Tekst("knt_gln")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_gln", value)
            End Set
        End Property

        ''' <summary>
        ''' The NIP as given. The number itself (knt_nip) drops spaces, dashes and a prefix equal
        ''' to the NIP country: with NIPKraj "DE", "DE 123-456" is stored as "123456".
        ''' </summary>
        Public Property NipE As String
            Get
                Return Wiersz.Tekst("knt_nipe")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_nipe", value)
                Ustaw_Nip()
            End Set
        End Property

        Public Property Nazwa1 As String
            Get
                Return Wiersz.Tekst("knt_nazwa1")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_nazwa1", value)
            End Set
        End Property

        Public Property Nazwa2 As String
            Get
                Return Wiersz.Tekst("knt_nazwa2")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_nazwa2", value)
            End Set
        End Property

        Public Property Nazwa3 As String
            Get
                Return Wiersz.Tekst("knt_nazwa3")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_nazwa3", value)
            End Set
        End Property

        ''' <summary>
        ''' 0 domestic, 1 export, 3 intra-EU.
        ''' </summary>
        Public Property Export As Integer
            Get
                Return Wiersz.Liczba("knt_export")
            End Get
            Set(value As Integer)
                Wiersz.Ustaw("knt_export", value)
            End Set
        End Property

        ''' <summary>
        ''' 1 for a final consumer (no NIP).
        ''' </summary>
        Public Property Finalny As Integer
            Get
                Return Wiersz.Liczba("knt_finalny")
            End Get
            Set(value As Integer)
                Wiersz.Ustaw("knt_finalny", value)
            End Set
        End Property

        ''' <summary>
        ''' Receivables account number.
        ''' </summary>
        Public Property KontoOdb As String
            Get
                Return Wiersz.Tekst("knt_kontoodb")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_kontoodb", value)
            End Set
        End Property

        ''' <summary>
        ''' Payables account number.
        ''' </summary>
        Public Property KontoDost As String
            Get
                Return Wiersz.Tekst("knt_kontodost")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_kontodost", value)
            End Set
        End Property

        ''' <summary>
        ''' The counterparty's currency; its symbol is stored.
        ''' </summary>
        Public WriteOnly Property Waluta As Waluta
            Set(value As Waluta)
                Wiersz.Ustaw("knt_waluta", If(value Is Nothing, Nothing, value.Symbol))
            End Set
        End Property

        Public ReadOnly Property Adres As Adres
            Get
                Return New Adres(Wiersz)
            End Get
        End Property

        Public ReadOnly Property NumerNIP As NumerNIP
            Get
                Return New NumerNIP(Wiersz, "knt_nipkraj", AddressOf Ustaw_Nip)
            End Get
        End Property

        Private Sub Ustaw_Nip()
            Dim nip As String = NipE.Replace(" ", "").Replace("-", "").Trim
            Dim kraj As String = Wiersz.Tekst("knt_nipkraj").Trim
            If kraj <> "" AndAlso nip.StartsWith(kraj, StringComparison.OrdinalIgnoreCase) Then
                nip = nip.Substring(kraj.Length)
            End If
            Wiersz.Ustaw("knt_nip", nip)
        End Sub

    End Class

    ''' <summary>
    ''' The address of a counterparty.
    ''' </summary>
    Public Class Adres

        Private ReadOnly Wiersz As Rekord

        Friend Sub New(Wiersz As Rekord)
            Me.Wiersz = Wiersz
        End Sub

        Public Property Ulica As String
            Get
                Return Wiersz.Tekst("knt_ulica")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_ulica", value)
            End Set
        End Property

        ''' <summary>
        ''' Postal code in the form 00-950.
        ''' </summary>
        Public Property KodPocztowyZKreska As String
            Get
                Return Wiersz.Tekst("knt_kodpocztowy")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_kodpocztowy", value)
            End Set
        End Property

        Public Property Miasto As String
            Get
                Return Wiersz.Tekst("knt_miasto")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_miasto", value)
            End Set
        End Property

        Public Property Kraj As String
            Get
                Return Wiersz.Tekst("knt_kraj")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_kraj", value)
            End Set
        End Property

        ''' <summary>
        ''' The whole address as one free text.
        ''' </summary>
        Public Property Dodatkowe As String
            Get
                Return Wiersz.Tekst("knt_adresdodatkowe")
            End Get
            Set(value As String)
                Wiersz.Ustaw("knt_adresdodatkowe", value)
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The NIP country of a counterparty or of a VAT entry, and the NIP check.
    ''' </summary>
    Public Class NumerNIP

        Private ReadOnly Wiersz As Rekord
        Private ReadOnly Kolumna As String
        Private ReadOnly Po_Zmianie As Action

        Friend Sub New(Wiersz As Rekord, Kolumna As String, Po_Zmianie As Action)
            Me.Wiersz = Wiersz
            Me.Kolumna = Kolumna
            Me.Po_Zmianie = Po_Zmianie
        End Sub

        ''' <summary>
        ''' EU country code of the NIP, "" for Poland.
        ''' </summary>
        Public Property NIPKraj As String
            Get
                Return Wiersz.Tekst(Kolumna)
            End Get
            Set(value As String)
                Wiersz.Ustaw(Kolumna, value)
                If Po_Zmianie IsNot Nothing Then Po_Zmianie()
            End Set
        End Property

        ''' <summary>
        ''' 0 when the NIP is wrong. For Poland (Kraj "" or "PL") the ten digits must carry the
        ''' check digit: the digits weighted 6,5,7,2,3,4,5,6,7, summed, modulo 11, equal the last
        ''' digit (a remainder of 10 is never valid). For another country any number passes.
        ''' </summary>
        Public Function SprawdzNIP(Kraj As String, NIP As String) As Integer
            Dim nr As String = If(NIP, "").Trim
            Dim kod As String = If(Kraj, "").Trim.ToUpper
            If kod <> "" And kod <> "PL" Then
                Return If(nr <> "", 1, 0)
            End If

            If nr.Length <> 10 OrElse Not nr.All(Function(c) c >= "0"c And c <= "9"c) Then Return 0
            Dim wagi() As Integer = {6, 5, 7, 2, 3, 4, 5, 6, 7}
            Dim suma As Integer = 0
            For i As Integer = 0 To 8
                suma += wagi(i) * (AscW(nr(i)) - AscW("0"c))
            Next
            Return If(suma Mod 11 = AscW(nr(9)) - AscW("0"c), 1, 0)
        End Function

    End Class

    ''' <summary>
    ''' A currency, row of cdn.waluty, with its rate: system amount = amount * KursM / KursL.
    ''' </summary>
    Public Class Waluta
        Inherits Obiekt_Rekordu

        Friend ReadOnly Property Symbol As String
            Get
                Return Wiersz.Tekst("wna_symbol")
            End Get
        End Property

        Friend ReadOnly Property KursL As Decimal
            Get
                Return Wiersz.Kwota("wna_kursl")
            End Get
        End Property

        Friend ReadOnly Property KursM As Decimal
            Get
                Return Wiersz.Kwota("wna_kursm")
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A payment form, row of cdn.formyplatnosci.
    ''' </summary>
    Public Class FormaPlatnosci
        Inherits Obiekt_Rekordu
    End Class

    ''' <summary>
    ''' A type of exchange rate, row of cdn.typykursowwalut.
    ''' </summary>
    Public Class TypKursuWaluty
        Inherits Obiekt_Rekordu
    End Class

    ''' <summary>
    ''' A category, row of cdn.kategorie.
    ''' </summary>
    Public Class Kategoria
        Inherits Obiekt_Rekordu
    End Class

End Namespace
