Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' The EU countries: their ISO code, the prefix of their VAT numbers and their Polish name,
    ''' and the look-ups the program makes on them.
    ''' </summary>
    Public Module JK_NIP

        ' ISO 3166 code, VAT number prefix (differs only for Greece), Polish name.
        Private ReadOnly Kraje_UE As String(,) = {
            {"AT", "AT", "Austria"},
            {"BE", "BE", "Belgia"},
            {"BG", "BG", "Bułgaria"},
            {"HR", "HR", "Chorwacja"},
            {"CY", "CY", "Cypr"},
            {"CZ", "CZ", "Czechy"},
            {"DK", "DK", "Dania"},
            {"EE", "EE", "Estonia"},
            {"FI", "FI", "Finlandia"},
            {"FR", "FR", "Francja"},
            {"GR", "EL", "Grecja"},
            {"ES", "ES", "Hiszpania"},
            {"NL", "NL", "Holandia"},
            {"IE", "IE", "Irlandia"},
            {"LT", "LT", "Litwa"},
            {"LU", "LU", "Luksemburg"},
            {"LV", "LV", "Łotwa"},
            {"MT", "MT", "Malta"},
            {"DE", "DE", "Niemcy"},
            {"PL", "PL", "Polska"},
            {"PT", "PT", "Portugalia"},
            {"RO", "RO", "Rumunia"},
            {"SK", "SK", "Słowacja"},
            {"SI", "SI", "Słowenia"},
            {"SE", "SE", "Szwecja"},
            {"HU", "HU", "Węgry"},
            {"IT", "IT", "Włochy"}}

        ' The row of the country named or coded (either code, or the Polish name in any case), -1 when unknown.
        Private Function Znajdz_Kraj(ByVal pKraj As String) As Integer
            Dim szukany As String = If(pKraj, "").Trim
            If szukany = "" Then Return -1
            For i As Integer = 0 To Kraje_UE.GetLength(0) - 1
                For k As Integer = 0 To 2
                    If String.Equals(Kraje_UE(i, k), szukany, StringComparison.OrdinalIgnoreCase) Then Return i
                Next
            Next
            Return -1
        End Function

        ''' <summary>
        ''' The ISO code of a country given by its Polish name (e.g. "NIEMCY") or by a code
        ''' (e.g. "DE"; "EL" gives "GR"); "" when the country is not known.
        ''' </summary>
        Public Function JK_Oddaj_Kraj_ISO(ByVal pKraj As String) As String
            Dim i As Integer = Znajdz_Kraj(pKraj)
            Return If(i < 0, "", Kraje_UE(i, 0))
        End Function

        ''' <summary>
        ''' The EU code (the VAT number prefix, "EL" for Greece) of an EU country given by its Polish
        ''' name or a code; "" when it is not an EU country.
        ''' </summary>
        Public Function JK_Oddaj_Kraj_UE_ISO(ByVal pKraj As String) As String
            Dim i As Integer = Znajdz_Kraj(pKraj)
            Return If(i < 0, "", Kraje_UE(i, 1))
        End Function

        ''' <summary>The Polish name of an EU country given by its code, "" when it is not one.</summary>
        Public Function JK_Oddaj_Kraj_UE_Nazwa(ByVal pKod As String) As String
            Dim i As Integer = Znajdz_Kraj(pKod)
            Return If(i < 0, "", Kraje_UE(i, 2))
        End Function

    End Module

End Namespace
