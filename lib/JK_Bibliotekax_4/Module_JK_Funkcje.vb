Imports System.Globalization

Namespace JK_Bibliotekax_4

    ''' <summary>Small helpers the program's code calls everywhere.</summary>
    Public Module Module_JK_Funkcje

        ' Set when ESC is pressed in one of the library's windows, cleared when Czy_Bylo_ESC asks.
        Private _Bylo_ESC As Boolean

        ''' <summary>Does nothing: a place to put a breakpoint.</summary>
        Public Sub oo()
        End Sub

        ''' <summary>pZamiennik when pWartosc is Nothing or DBNull, else pWartosc.</summary>
        Public Function JK_Null(ByVal pWartosc As Object, ByVal pZamiennik As Object) As Object
            If pWartosc Is Nothing OrElse IsDBNull(pWartosc) Then Return pZamiennik
            Return pWartosc
        End Function

        ''' <summary>
        ''' The date in the text, read with the format when one is given, else in the current
        ''' culture or as an ISO date; Nothing when it does not parse.
        ''' </summary>
        Public Function JK_Data_Parse(ByVal pTekst As String, ByVal pFormat As String) As Date?
            Dim data As Date
            If Not String.IsNullOrEmpty(pFormat) Then
                If Date.TryParseExact(pTekst, pFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, data) Then Return data
            ElseIf Date.TryParse(pTekst, CultureInfo.CurrentCulture, DateTimeStyles.None, data) OrElse
                   Date.TryParse(pTekst, CultureInfo.InvariantCulture, DateTimeStyles.None, data) Then
                Return data
            End If
            Return Nothing
        End Function

        ''' <summary>The text cut at every occurrence of the separator.</summary>
        Public Function JK_Split(ByVal pTekst As String, ByVal pSeparator As String,
                                 Optional ByVal pOpcje As StringSplitOptions = StringSplitOptions.None) As String()
            Return If(pTekst, "").Split(New String() {pSeparator}, pOpcje)
        End Function

        ''' <summary>
        ''' Lets the windows handle waiting input; if ESC was pressed since the last call, asks the
        ''' question (Tak / Nie) and returns True for Tak.
        ''' </summary>
        Public Function Czy_Bylo_ESC(ByVal pPytanie As String) As Boolean
            Application.DoEvents()
            If Not _Bylo_ESC Then Return False
            _Bylo_ESC = False
            Return Pokaz_Pytanie(pPytanie)
        End Function

        ' Notes an ESC press (or forgets one, at the start of a job).
        Friend Sub JK_ESC_Zanotuj(Optional ByVal pWcisniety As Boolean = True)
            _Bylo_ESC = pWcisniety
        End Sub

    End Module

End Namespace
