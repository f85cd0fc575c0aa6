Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' Values kept per company database (e.g. whether document positions are shown), in the
    ''' program's registry key under CFG\&lt;database&gt;.
    ''' </summary>
    Public Module JK_CFG

        ''' <summary>How the name of a value is matched.</summary>
        Public Enum JK_CFG_Parametr_Odczytaj_Wartosci_Dopasowanie_Enum
            ''' <summary>The exact name.</summary>
            Dokladne
        End Enum

        ''' <summary>
        ''' The value saved for the current company database (Module_JK_Tabele.__OPT_Aktualna_Baza),
        ''' or pDomyslna when none was saved. The arguments named pRezerwa are not used: the program
        ''' always passes Nothing.
        ''' </summary>
        Public Function JK_CFG_Odczytaj_Wartosc(ByVal pNazwa As String,
                                                ByVal pDopasowanie As JK_CFG_Parametr_Odczytaj_Wartosci_Dopasowanie_Enum,
                                                ByVal pDomyslna As String,
                                                ByVal pRezerwa1 As Object, ByVal pRezerwa2 As Object, ByVal pRezerwa3 As Object,
                                                ByVal pRezerwa4 As Object, ByVal pRezerwa5 As Object, ByVal pRezerwa6 As Object,
                                                ByVal pRezerwa7 As Object,
                                                ByVal pTyp As JK_Struktury.MyApp_CFG_Parametry_Class.MyApp_CFG_Parametry_Enum_Typ,
                                                ByVal pRezerwa8 As Object, ByVal pRezerwa9 As Object) As Object
            Dim wartosc As Object = Wartosc_Z_Klucza(Klucz_CFG(Module_JK_Tabele.__OPT_Aktualna_Baza), pNazwa)
            Return If(wartosc Is Nothing, pDomyslna, wartosc.ToString)
        End Function

        ''' <summary>
        ''' Saves a value for the given company database. The arguments named pRezerwa are not used:
        ''' the program always passes Nothing.
        ''' </summary>
        Public Sub JK_CFG_Zapisz(ByVal pNazwa As String, ByVal pWartosc As String, ByVal pBaza As String,
                                 ByVal pRezerwa1 As Object, ByVal pRezerwa2 As Object, ByVal pRezerwa3 As Object,
                                 ByVal pRezerwa4 As Object, ByVal pRezerwa5 As Object, ByVal pRezerwa6 As Object,
                                 ByVal pTyp As JK_Struktury.MyApp_CFG_Parametry_Class.MyApp_CFG_Parametry_Enum_Typ,
                                 ByVal pRezerwa7 As Object, ByVal pRezerwa8 As Object)
            Zapisz_W_Kluczu(Klucz_CFG(pBaza), pNazwa, pWartosc)
        End Sub

        ' The program's key, CFG, then the database ("" when no database is open yet).
        Private Function Klucz_CFG(ByVal pBaza As String) As String
            Return Klucz_Programu() & "\CFG" & If(String.IsNullOrEmpty(pBaza), "", "\" & pBaza)
        End Function

    End Module

End Namespace
