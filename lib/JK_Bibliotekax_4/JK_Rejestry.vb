Imports Microsoft.Win32

Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' The program's settings in the current user's registry, under Software\JK\&lt;program&gt;
    ''' (or Software\JK for the values shared by all the maker's programs).
    ''' </summary>
    Public Module JK_Rejestry

        ''' <summary>The parameters the program registers, with their defaults.</summary>
        Public MyApp_Par_Dodatkowe As New JK_Struktury.MyApp_Par_Dodatkowe_Class

        ''' <summary>
        ''' The saved value of a setting; when none was saved, the default it was registered with in
        ''' MyApp_Par_Dodatkowe, or "" when it was not registered either.
        ''' </summary>
        Public Function Rejestr_Odczytaj(ByVal pNazwa As String, Optional ByVal pWspolny As Boolean = False) As String
            Dim wartosc As Object = Wartosc_Z_Klucza(Klucz_Programu(pWspolny), pNazwa)
            If wartosc IsNot Nothing Then Return wartosc.ToString
            Dim parametr = MyApp_Par_Dodatkowe.Znajdz(pNazwa)
            Return If(parametr Is Nothing, "", If(parametr.Domyslna, ""))
        End Function

        ''' <summary>
        ''' Saves a setting. pWspolny puts it in the key shared by all the maker's programs instead of
        ''' the program's own.
        ''' </summary>
        Public Sub Rejestr_Zapisz(ByVal pNazwa As String, ByVal pWartosc As String, ByVal pWspolny As Boolean)
            Zapisz_W_Kluczu(Klucz_Programu(pWspolny), pNazwa, pWartosc)
        End Sub

        ' The value of pNazwa under the current user's key pKlucz, Nothing when either is missing.
        Friend Function Wartosc_Z_Klucza(ByVal pKlucz As String, ByVal pNazwa As String) As Object
            Using klucz As RegistryKey = Registry.CurrentUser.OpenSubKey(pKlucz)
                Return If(klucz Is Nothing, Nothing, klucz.GetValue(pNazwa))
            End Using
        End Function

        ' Saves pNazwa under the current user's key pKlucz, making the key when it is missing.
        Friend Sub Zapisz_W_Kluczu(ByVal pKlucz As String, ByVal pNazwa As String, ByVal pWartosc As String)
            Using klucz As RegistryKey = Registry.CurrentUser.CreateSubKey(pKlucz)
                klucz.SetValue(pNazwa, If(pWartosc, ""))
            End Using
        End Sub

        ' Software\JK, then the name of the program that runs (the entry assembly).
        Friend Function Klucz_Programu(Optional ByVal pWspolny As Boolean = False) As String
            If pWspolny Then Return "Software\JK"
            Dim program = Reflection.Assembly.GetEntryAssembly()
            Return "Software\JK\" & If(program Is Nothing, "JK_Bibliotekax_4", program.GetName().Name)
        End Function

    End Module

End Namespace
