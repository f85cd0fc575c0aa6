Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' The program's parameters: the list of those it registers (shown on the parameters screen) and
    ''' the kinds of the per-company values of JK_CFG.
    ''' The other half of this class (the document structures) is in JK_Struktury.vb.
    ''' </summary>
    Partial Public NotInheritable Class JK_Struktury

        ''' <summary>
        ''' The parameters a program registers with their default values. The parameters screen
        ''' lists them by group, and Rejestr_Odczytaj falls back to their default.
        ''' </summary>
        Public Class MyApp_Par_Dodatkowe_Class

            ''' <summary>One registered parameter.</summary>
            Public Class Par_Dodatkowy

                ''' <summary>How the parameters screen edits the value.</summary>
                Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                    ''' <summary>Free text.</summary>
                    TextBox = 0
                    ''' <summary>One of the allowed values only.</summary>
                    ComboBox = 1
                End Enum

                ''' <summary>Kept in the key shared by all the maker's programs (see Rejestr_Zapisz).</summary>
                Public Wspolny As Boolean
                Public Nazwa As String
                Public Domyslna As String
                ''' <summary>The heading it is listed under, "" for the general ones.</summary>
                Public Grupa As String
                Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                ''' <summary>The allowed values of a ComboBox parameter.</summary>
                Public Wartosci As String()

            End Class

            ' In the order of registration, which is the order of the parameters screen.
            Friend ReadOnly Lista As New List(Of Par_Dodatkowy)

            ''' <summary>
            ''' Registers a parameter; registering a name again replaces the earlier one.
            ''' </summary>
            Public Sub AddNew(ByVal pWspolny As Boolean, ByVal pNazwa As String, ByVal pDomyslna As String,
                              Optional ByVal pGrupa As String = "",
                              Optional ByVal pTyp As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TextBox,
                              Optional ByVal pWartosci As String() = Nothing)
                Dim nowy As New Par_Dodatkowy With {.Wspolny = pWspolny, .Nazwa = pNazwa, .Domyslna = pDomyslna,
                                                    .Grupa = If(pGrupa, ""), .Typ = pTyp, .Wartosci = pWartosci}
                Dim i As Integer = Lista.FindIndex(Function(p) p.Nazwa = pNazwa)
                If i >= 0 Then Lista(i) = nowy Else Lista.Add(nowy)
            End Sub

            ' The registered parameter of this name, Nothing when there is none.
            Friend Function Znajdz(ByVal pNazwa As String) As Par_Dodatkowy
                Return Lista.Find(Function(p) p.Nazwa = pNazwa)
            End Function

        End Class

        ''' <summary>The kinds of the per-company values of JK_CFG.</summary>
        Public Class MyApp_CFG_Parametry_Class

            ''' <summary>The kind of a value; every kind is kept as text.</summary>
            Public Enum MyApp_CFG_Parametry_Enum_Typ
                ''' <summary>"Tak" or "Nie".</summary>
                Tak_Nie
                _String
            End Enum

        End Class

    End Class

End Namespace
