Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' Shows a list of documents, or the positions of one, in a DataGridView: one row per document
    ''' (columns NrDokumentu, dates, counterparty, currency, the sums of its positions, correction,
    ''' KSeF number) or per position (rate, net, VAT, gross), read-only, a whole row selected at a
    ''' time.
    ''' </summary>
    Public Class JKDGV_Class

        ''' <summary>
        ''' The columns a caller may ask for. The program asks for none, so the grid shows every
        ''' column of its kind of data.
        ''' </summary>
        Public Class Kolumny_Class
        End Class

        ''' <summary>The kind of data the grid shows.</summary>
        Public Enum DataSource_Type_Enum
            ''' <summary>A JK_Struktury.Dokument_VAT_Class() array.</summary>
            Dokumenty_VAT
            ''' <summary>A JK_Struktury.Dokument_VAT_Class.Pozycja() array.</summary>
            Dokumenty_VAT_Pozycje
        End Enum

        Private ReadOnly _DGV As DataGridView
        Private ReadOnly _Typ As DataSource_Type_Enum
        Private _Dane As Object

        ''' <summary>
        ''' Binds the grid to pDane (Nothing: no rows yet). pTylko_Odczyt makes it read-only. The
        ''' arguments named pRezerwa are not used: the program always passes Nothing (and -1 for
        ''' pRezerwa16), and False for pWierszSumowania, so the grid has no row of sums.
        ''' </summary>
        Public Sub New(ByVal pDGV As DataGridView, ByVal pKolumny As Kolumny_Class,
                       ByVal pRezerwa1 As Object, ByVal pRezerwa2 As Object, ByVal pRezerwa3 As Object,
                       ByVal pRezerwa4 As Object, ByVal pRezerwa5 As Object, ByVal pRezerwa6 As Object,
                       ByVal pTylko_Odczyt As Boolean,
                       ByVal pRezerwa7 As Object, ByVal pRezerwa8 As Object, ByVal pRezerwa9 As Object,
                       ByVal pRezerwa10 As Object, ByVal pRezerwa11 As Object,
                       ByVal pTyp As DataSource_Type_Enum,
                       ByVal pRezerwa12 As Object, ByVal pRezerwa13 As Object, ByVal pRezerwa14 As Object, ByVal pRezerwa15 As Object,
                       ByVal pWierszSumowania As Boolean, ByVal pRezerwa16 As Integer, ByVal pRezerwa17 As Object,
                       ByVal pDane As Object)
            _DGV = pDGV
            _Typ = pTyp
            _DGV.ReadOnly = pTylko_Odczyt
            _DGV.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            _DGV.MultiSelect = False
            _DGV.AllowUserToAddRows = False
            Odswiez_DGV(True, pDane, False)
        End Sub

        ''' <summary>Leaves the grid without a context menu and its data read-only.</summary>
        Public Sub Ukryj_Menu_Tylko_Odczyt_Danych()
            _DGV.ContextMenuStrip = Nothing
            _DGV.ReadOnly = True
            _DGV.AllowUserToAddRows = False
            _DGV.AllowUserToDeleteRows = False
        End Sub

        ''' <summary>Takes away the row of sums; the grid shows none (see New).</summary>
        Public Sub WierszSumowania_Ukryj()
        End Sub

        ''' <summary>
        ''' Shows the data again: pDane when pZmien_Dane, else the data shown so far.
        ''' pZachowaj_Wiersz keeps the current row (by position), else the first row is current.
        ''' </summary>
        Public Sub Odswiez_DGV(ByVal pZmien_Dane As Boolean, ByVal pDane As Object, ByVal pZachowaj_Wiersz As Boolean)
            If pZmien_Dane Then _Dane = pDane
            Dim wiersz As Integer = If(pZachowaj_Wiersz AndAlso _DGV.CurrentRow IsNot Nothing, _DGV.CurrentRow.Index, -1)
            ' Emptied first, so those who follow the selection see it go even when no rows come back.
            _DGV.ClearSelection()
            _DGV.DataSource = Tabela()

            For Each kolumna As DataGridViewColumn In _DGV.Columns
                Dim typ As Type = CType(_DGV.DataSource, DataTable).Columns(kolumna.DataPropertyName).DataType
                kolumna.HeaderText = Naglowek(kolumna.DataPropertyName)
                If typ Is GetType(Double) Then
                    kolumna.DefaultCellStyle.Format = "N2"
                    kolumna.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                ElseIf typ Is GetType(Date) Then
                    kolumna.DefaultCellStyle.Format = "yyyy-MM-dd"
                End If
            Next
            _DGV.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
            ' Rows as high as their text (a font taller than the row would hide it).
            _DGV.AutoResizeRows(DataGridViewAutoSizeRowsMode.AllCells)
            If wiersz >= 0 AndAlso wiersz < _DGV.Rows.Count Then _DGV.CurrentCell = _DGV.Rows(wiersz).Cells(0)
        End Sub

        ' The data as a table of the columns of its kind.
        Private Function Tabela() As DataTable
            Dim t As New DataTable
            If _Typ = DataSource_Type_Enum.Dokumenty_VAT Then
                Kolumny(t, GetType(String), "NrDokumentu")
                Kolumny(t, GetType(Date), "DataWystawienia", "DataOperacji", "Termin")
                Kolumny(t, GetType(String), "Kontrahent", "NIP", "Waluta")
                Kolumny(t, GetType(Double), "Netto", "VAT", "Brutto")
                Kolumny(t, GetType(String), "Korekta", "KorektaDo", "Numer_KSeF")
                For Each d As JK_Struktury.Dokument_VAT_Class In If(TryCast(_Dane, JK_Struktury.Dokument_VAT_Class()), {})
                    Dim pozycje = If(d.Pozycje, {})
                    t.Rows.Add(d.NrDokumentu, Data(d.DataWystawienia), Data(d.DataOperacji), Data(d.Termin),
                               d.Podmiot.Nazwa, d.Podmiot.Nip_Pelny, d.Waluta,
                               pozycje.Sum(Function(p) If(p.Netto_Wal, 0)), pozycje.Sum(Function(p) If(p.VAT_Wal, 0)),
                               pozycje.Sum(Function(p) If(p.Brutto_Wal, 0)),
                               If(d.Korekta = JK_Struktury._Tak_Nie.TAK, "Tak", ""), d.KorektaDo, d.Numer_KSeF)
                Next
            Else
                Kolumny(t, GetType(String), "Stawka")
                Kolumny(t, GetType(Double), "Netto", "VAT", "Brutto")
                For Each p As JK_Struktury.Dokument_VAT_Class.Pozycja In If(TryCast(_Dane, JK_Struktury.Dokument_VAT_Class.Pozycja()), {})
                    t.Rows.Add(If(p.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Stawka_OpodatkowaniaVAT, p.StawkaVAT & "%", p.StawkaVAT_Flaga.ToString),
                               Kwota(p.Netto_Wal), Kwota(p.VAT_Wal), Kwota(p.Brutto_Wal))
                Next
            End If

            Return t
        End Function

        Private Shared Sub Kolumny(ByVal t As DataTable, ByVal pTyp As Type, ByVal ParamArray pNazwy As String())
            For Each nazwa In pNazwy
                t.Columns.Add(nazwa, pTyp)
            Next
        End Sub

        ' A date, or an empty cell for a date never set.
        Private Shared Function Data(ByVal d As Date) As Object
            Return If(d = Date.MinValue, DBNull.Value, CObj(d))
        End Function

        Private Shared Function Kwota(ByVal k As Double?) As Object
            Return If(k.HasValue, CObj(k.Value), DBNull.Value)
        End Function

        Private Shared Function Naglowek(ByVal pKolumna As String) As String
            Select Case pKolumna
                Case "NrDokumentu" : Return "Nr dokumentu"
                Case "DataWystawienia" : Return "Data wystawienia"
                Case "DataOperacji" : Return "Data operacji"
                Case "KorektaDo" : Return "Korekta do"
                Case "Numer_KSeF" : Return "Numer KSeF"
                Case Else : Return pKolumna
            End Select
        End Function

    End Class

End Namespace
