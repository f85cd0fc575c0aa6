Namespace JK_Bibliotekax_4

    ''' <summary>The kinds that place and colour a step in the import log's tree.</summary>
    Public Module JK_TreeView

        ''' <summary>
        ''' The status of a step, which sets its text colour. Info, Error and Ostrzezenie keep the
        ''' numbers callers pass bare.
        ''' </summary>
        Public Enum _TN_Status
            Info = 0
            [Error] = 1
            Ostrzezenie = 2
            _Tns_Opis = 3
        End Enum

        ''' <summary>
        ''' Where a step goes in the tree. The number is the depth: Poziom_1 is a top step, Poziom_3
        ''' goes under the last step of a smaller depth. _Tnp_Podrzedny is a note under the last top
        ''' step; _Tnp_Brak is no level. Poziom_1 and Poziom_3 keep the numbers callers pass bare.
        ''' </summary>
        Public Enum _TN_Poziom
            _Tnp_Brak = -1
            Poziom_1 = 0
            Poziom_3 = 2
            _Tnp_Podrzedny = 3
        End Enum

    End Module

End Namespace
