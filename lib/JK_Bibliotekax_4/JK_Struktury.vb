Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' The data structures the program fills while reading a JPK file and reads while booking it:
    ''' the counterparty (Podmiot), one VAT document with its rows and extra amounts, and the list of
    ''' documents. They are Structures: callers declare them as Nothing and then call their methods,
    ''' and copy a document out of the list, change it and write it back.
    ''' The other half of this class (the parameter classes) is in JK_Struktury_Parametry.vb.
    ''' </summary>
    Partial Public NotInheritable Class JK_Struktury

#Region " Enums "

        ''' <summary>
        ''' How a VAT row is taxed. The values are Optima's VATElement.Flaga codes, so the value is
        ''' handed to Optima as it is.
        ''' </summary>
        Public Enum StawkaVAT_Flaga_Enum
            ZW = 1
            Stawka_OpodatkowaniaVAT = 2
            NP = 4
        End Enum

        ''' <summary>Yes / no, with Optima's 1 / 0.</summary>
        Public Enum _Tak_Nie
            NIE = 0
            TAK = 1
        End Enum

#End Region

#Region " Podmiot "

        ''' <summary>
        ''' A counterparty as the file gives it. Nazwa, Nip and Nip_Kraj read as "" when never set,
        ''' and Nip_Pelny is always the country prefix and the number together.
        ''' </summary>
        Public Structure Podmiot

            ''' <summary>The counterparty's address.</summary>
            Public Structure Adres_Struktura
                Public Ulica As String
                Public KodPocztowy As String
                Public Miasto As String
                ''' <summary>The country as the file names it (e.g. "Polska", "Niemcy").</summary>
                Public Kraj As String
                ''' <summary>The country's code (e.g. "PL", "DE").</summary>
                Public Kraj_ISO As String
                ''' <summary>An address given as one line, used instead of street, postcode and city.</summary>
                Public AdresDodatkowy As String
            End Structure

            Public Adres As Adres_Struktura

            ''' <summary>The counterparty's own code in the source system.</summary>
            Public Kod As String

            ''' <summary>The name cut into 50-character pieces (see Nazwa_rozbij_na_123).</summary>
            Public Nazwa1 As String
            Public Nazwa2 As String
            Public Nazwa3 As String

            Private _Nazwa As String
            Private _Nip As String
            Private _Nip_Kraj As String

            ''' <summary>The whole name.</summary>
            Public Property Nazwa As String
                Get
                    Return If(_Nazwa, "")
                End Get
                Set(value As String)
                    _Nazwa = value
                End Set
            End Property

            ''' <summary>The tax number without its country prefix.</summary>
            Public Property Nip As String
                Get
                    Return If(_Nip, "")
                End Get
                Set(value As String)
                    _Nip = value
                End Set
            End Property

            ''' <summary>The EU country prefix of the tax number, "" for a Polish one.</summary>
            Public Property Nip_Kraj As String
                Get
                    Return If(_Nip_Kraj, "")
                End Get
                Set(value As String)
                    _Nip_Kraj = value
                End Set
            End Property

            ''' <summary>The country prefix and the number together, e.g. "DE123456789" or "5260250995".</summary>
            Public ReadOnly Property Nip_Pelny As String
                Get
                    Return Nip_Kraj & Nip
                End Get
            End Property

            ''' <summary>
            ''' Splits a tax number into the EU country prefix and the number. Spaces and dashes are
            ''' removed. A leading EU country code (e.g. "DE123456789") goes to Nip_Kraj and the rest
            ''' to Nip; a leading PL is dropped and Nip_Kraj stays "", as Polish numbers carry no
            ''' prefix. Any other text is the number as a whole.
            ''' </summary>
            Public Sub NIP_rozbij_na_NIP_i_kraj(ByVal pNIP As String)
                Dim tekst As String = If(pNIP, "").Replace(" ", "").Replace("-", "").Trim
                Dim kraj As String = ""
                If tekst.Length > 2 AndAlso Char.IsLetter(tekst(0)) AndAlso Char.IsLetter(tekst(1)) Then
                    kraj = JK_NIP.JK_Oddaj_Kraj_UE_ISO(tekst.Substring(0, 2).ToUpper)
                End If
                If kraj <> "" Then
                    Nip_Kraj = If(kraj = "PL", "", kraj)
                    Nip = tekst.Substring(2)
                Else
                    Nip = tekst
                End If
            End Sub

            ''' <summary>
            ''' Keeps the whole trimmed name in Nazwa and cuts it into Nazwa1, Nazwa2 and Nazwa3 of
            ''' at most 50 characters each (Optima's name fields); anything past 150 characters is
            ''' left out of them.
            ''' </summary>
            Public Sub Nazwa_rozbij_na_123(ByVal pNazwa As String)
                Nazwa = If(pNazwa, "").Trim
                Nazwa1 = Kawalek(Nazwa, 0)
                Nazwa2 = Kawalek(Nazwa, 50).Trim
                Nazwa3 = Kawalek(Nazwa, 100).Trim
            End Sub

            ' 50 characters of the text from the given position, "" past its end.
            Private Shared Function Kawalek(ByVal tekst As String, ByVal od As Integer) As String
                If tekst.Length <= od Then Return ""
                Return tekst.Substring(od, Math.Min(50, tekst.Length - od))
            End Function

        End Structure

#End Region

#Region " Dokument_VAT_Class "

        ''' <summary>
        ''' One invoice from the file: its header, counterparty, rows and extra amounts.
        ''' All members are Public fields.
        ''' </summary>
        Public Structure Dokument_VAT_Class

            ''' <summary>One invoice row: the rate and the amounts in the document's currency.</summary>
            Public Structure Pozycja
                Public StawkaVAT As Double
                Public StawkaVAT_Flaga As StawkaVAT_Flaga_Enum
                Public Netto_Wal As Double?
                Public Brutto_Wal As Double?
                Public VAT_Wal As Double?
            End Structure

            Public NrDokumentu As String
            Public Waluta As String
            Public Numer_KSeF As String
            ''' <summary>The number of the invoice this one corrects.</summary>
            Public KorektaDo As String
            Public Korekta As _Tak_Nie
            Public DataWystawienia As Date
            Public DataOperacji As Date
            ''' <summary>The payment due date, Date.MinValue when the file gives none.</summary>
            Public Termin As Date
            ''' <summary>When the invoice was sent to KSeF.</summary>
            Public Data_Repozytorium As Date
            Public Podmiot As Podmiot
            Public Pozycje As Pozycja()
            Public KwotyDodatkowe As KwotyDodatkowe_Class.KwotaDodatkowa_Class()

            ''' <summary>Appends a row to Pozycje.</summary>
            Public Sub Pozycje_AddNew(ByVal pPozycja As Pozycja)
                Dodaj(Pozycje, pPozycja)
            End Sub

            ''' <summary>Appends an extra amount to KwotyDodatkowe.</summary>
            Public Sub KwotaDodatkowa_AddNew(ByVal pKwota As KwotyDodatkowe_Class.KwotaDodatkowa_Class)
                Dodaj(KwotyDodatkowe, pKwota)
            End Sub

        End Structure

#End Region

#Region " Dokumenty_VAT_Class "

        ''' <summary>The invoices read from one file; Dokumenty_VAT is Nothing until the first is added.</summary>
        Public Structure Dokumenty_VAT_Class

            Public Dokumenty_VAT As Dokument_VAT_Class()

            ''' <summary>Appends a document to Dokumenty_VAT.</summary>
            Public Sub AddNew(ByVal pDokument As Dokument_VAT_Class)
                Dodaj(Dokumenty_VAT, pDokument)
            End Sub

            ''' <summary>
            ''' The index in Dokumenty_VAT of the first document with this number (compared
            ''' trimmed), -1 when there is none.
            ''' </summary>
            Public Function Oddaj_DokumentID_By_NrPelny(ByVal pNrDokumentu As String) As Integer
                If Dokumenty_VAT Is Nothing Then Return -1
                Dim szukany As String = If(pNrDokumentu, "").Trim
                For i As Integer = 0 To Dokumenty_VAT.Length - 1
                    If If(Dokumenty_VAT(i).NrDokumentu, "").Trim = szukany Then Return i
                Next
                Return -1
            End Function

        End Structure

#End Region

#Region " KwotyDodatkowe_Class "

        ''' <summary>Holds the type of one extra amount of a document.</summary>
        Public NotInheritable Class KwotyDodatkowe_Class

            ''' <summary>
            ''' One extra amount as the file gives it: the text of its row (ZSI_ tags, ending in ^),
            ''' which the booking parses.
            ''' </summary>
            Public Structure KwotaDodatkowa_Class
                Public Dekretacja_Tekst As String
            End Structure

        End Class

#End Region

        ' Appends an element to an array that may still be Nothing.
        Private Shared Sub Dodaj(Of T)(ByRef tablica As T(), ByVal element As T)
            If tablica Is Nothing Then
                tablica = New T() {element}
            Else
                ReDim Preserve tablica(tablica.Length)
                tablica(tablica.Length - 1) = element
            End If
        End Sub

    End Class

End Namespace
