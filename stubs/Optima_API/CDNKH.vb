' Stands in for Optima's COM library CDNKH (accounting): accounts of the chart (CDN.Konta), each a
' row of cdn.konta.

Namespace CDNKH

    ''' <summary>
    ''' An account of one accounting period.
    ''' </summary>
    Public Class Konto
        Inherits Obiekt_Rekordu

        Friend ReadOnly Property Numer As String
            Get
                Return Wiersz.Tekst("acc_numer")
            End Get
        End Property

    End Class

End Namespace
