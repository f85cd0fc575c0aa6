' Reads payment rows from an Excel workbook the user picks and turns them into entries in
' tbl_FakturyPlatnosci. Before the read, a schema.ini is written beside the workbook, and it is
' deleted right after. A configured sheet is loaded into a DataTable through the ACE OLE DB
' provider and sorted by the document-number column. Each row's payment method is translated
' through a mapping list kept in the settings. Button_Zapisz is turned off at the start, turned on
' once the data is read, and turned off again when a mapping is missing or an exception occurs.
Imports System.IO
Imports System.Data.Odbc

Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Baza
Imports JK_Bibliotekax_4.Module_Komunikat

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Private Sub Wczytaj_XLS()

        Dim DT_Dane As New DataTable


        ' Saving starts disabled, so a cancelled or failed load can never leave it enabled.
        Button_Zapisz.Enabled = False

        Dim dialog As New OpenFileDialog()
        dialog.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        ' When the dialog is cancelled, FileName still holds this pattern, and the check below
        ' uses that to tell that no file was chosen.
        dialog.FileName = "*.xlsx"
        dialog.ShowDialog()
        Me.Refresh()

        'Jeżeli nie podano zadnego pliku
        If dialog.FileName = "*.xls" Or dialog.FileName = "*.xlsx" Then
            Exit Sub
        End If


        ' The progress indicator appears only after a file has been chosen, so the early exit
        ' above has nothing to hide.
        JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

        ' WCZYTANIE PLIKU XLS
        Try

            ' The folder comes from cutting the short name out of the full path:
            ' "C:\Dane\plat.xlsx" with "plat.xlsx" removed gives "C:\Dane\", and the file written
            ' is "C:\Dane\schema.ini", under a section named after the workbook.
            Using sw As New FileStream(dialog.FileName.Replace(dialog.SafeFileName, "") & "schema.ini", FileMode.Create, FileAccess.Write)
                Using myStrWriter As New StreamWriter(sw)
                    myStrWriter.WriteLine("[" & dialog.SafeFileName & "]")
                    myStrWriter.WriteLine("Format=CSVDelimited")
                    myStrWriter.WriteLine("DecimalSymbol=.")
                    myStrWriter.WriteLine("DateTimeFormat=yyyy-MMM-dd")
                    ' The bounds are inclusive, so this writes 51 entries, Col0=F0 through
                    ' Col50=F50, each declared as Text with width 100.
                    For i = 0 To 50
                        myStrWriter.WriteLine("Col" & i & "=F" & i & " Text Width 100")
                    Next
                    myStrWriter.Close()
                    myStrWriter.Dispose()
                End Using
                sw.Close()
                sw.Dispose()
            End Using

            ' HDR=YES makes the first sheet row the column names, so the field-name settings read
            ' below must match those header texts. The query reads from the sheet named in the
            ' settings with "$" appended, and in demo mode it adds TOP 10.
            Dim excel_cnn_string As String = "Provider=Microsoft.ACE.OLEDB.12.0;" _
                & "Data Source=" & dialog.FileName & ";" _
                & "Extended Properties='Excel 12.0;HDR=YES';"

            'Szczegóły: https://docs.microsoft.com/en-us/sql/odbc/microsoft/schema-ini-file-text-file-driver

            Dim query_str As String = "SELECT " & IIf(Module_JK_Licencja._Czy_Wersja_Demo, " TOP  10 ", "") & " * FROM [" & JK_Rejestry.Rejestr_Odczytaj("Nazwa arkusza do importu płatności", False).ToString.Trim & "$]"

            'Connect using OLE DB.

            Using cnn As New OleDb.OleDbConnection(excel_cnn_string)
                cnn.Open()

                Dim cmd As New OleDb.OleDbCommand(query_str, cnn)
                Dim da As New OleDb.OleDbDataAdapter(cmd)
                ' Fill builds the DataTable's columns from the header row and adds one DataRow per
                ' data row.
                da.Fill(DT_Dane)

                da.Dispose()
                cmd.Dispose()
                cnn.Close()
                cnn.Dispose()
            End Using

            Try
                ' A failed delete goes to oo() and does not stop the import.
                File.Delete(dialog.FileName.Replace(dialog.SafeFileName, "") & "schema.ini")
            Catch ex As Exception
                oo()
            End Try

            Dim pole_do_uzyskania_key As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z numerem dokumentu", False).ToString.Trim.Replace(".", "#")
            Dim pole_do_uzyskania_termin As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z terminem płatności", False).ToString.Trim
            ' The Excel OLE DB provider turns "." in a header into "#", so a configured
            ' "Termin.płatności" is looked up as "Termin#płatności"; so are the other names.
            pole_do_uzyskania_termin = pole_do_uzyskania_termin.Replace(".", "#")
            Dim pole_do_uzyskania_ksef As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z numerem KSeF", False).ToString.Trim.Replace(".", "#")
            Dim pole_do_uzyskania_kategoria As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z kategorią", False).ToString.Trim
            pole_do_uzyskania_kategoria = pole_do_uzyskania_kategoria.Replace(".", "#")
            Dim pole_do_uzyskania_opis_kategorii As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z opisem kategorii", False).ToString.Trim
            pole_do_uzyskania_opis_kategorii = pole_do_uzyskania_opis_kategorii.Replace(".", "#")
            Dim pole_do_uzyskania_forma_platnosci As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z formą płatności", False).ToString.Trim.Replace(".", "#")
            Dim Txt_mapowania_form_platnosci As String = JK_Rejestry.Rejestr_Odczytaj("Mapowania form płatności (arkusz do Optimy)", False).ToString.Trim
            ' Each ";"-separated entry has the form "source^target". For example,
            ' "Przelew^P;Gotówka^G" gives two entries, and a cell " przelew " matches the first,
            ' because both sides are trimmed and upper-cased, and becomes "P".
            Dim Mapowania_form_platnosci() As String = Txt_mapowania_form_platnosci.Split(";")

            ' Enabled before the loop, so the missing-mapping branch below can turn it off again.
            Button_Zapisz.Enabled = True


            ' The "1=1" filter keeps every row, sorted ascending by the document-number column.
            ' When the sheet has no data rows, CopyToDataTable throws, and the outer Catch reports
            ' it.
            DT_Dane = DT_Dane.Select("1=1", "[" & pole_do_uzyskania_key & "] ASC").CopyToDataTable()
            ' Each load starts a fresh list, so entries from an earlier file do not carry over.
            tbl_FakturyPlatnosci = New ArrayList

            Dim forma_platnosci As String = ""
            Dim forma_platnosci_tmp As String = ""
            Dim forma_platnosci_mapowanie_ok As Boolean = False
            Dim kategoria As String = ""
            Dim opis_kategoria As String = ""
            Dim ksef As String = ""

            For Each row_platnosc As DataRow In DT_Dane.Rows
                forma_platnosci = row_platnosc(pole_do_uzyskania_forma_platnosci)

                'szukanie mapowania forma płatności
                forma_platnosci_mapowanie_ok = False
                ' Entries are tried in order and the first match wins.
                For Each mapowanie_forma_platnosci In Mapowania_form_platnosci
                    forma_platnosci_tmp = mapowanie_forma_platnosci
                    Dim mapowanie() As String = forma_platnosci_tmp.Split("^")
                    If forma_platnosci.Trim.ToUpper = mapowanie(0).Trim.ToUpper Then
                        forma_platnosci = mapowanie(1).Trim
                        forma_platnosci_mapowanie_ok = True
                        Exit For
                    End If
                Next
                ' The loop stops at the first method with no mapping. Rows already added stay in
                ' the list and are counted in the button caption.
                If forma_platnosci_mapowanie_ok = False Then
                    JK_Komunikat(_Tlo.Czerwone, _Ikona.Stop, "", "||Nie znalazłem mapowania formy płatności:||forma z pliku: " & forma_platnosci & "||uzupełnij mapowania w konfiguracji!|Przerywam wczytywanie danych!", "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                    Button_Zapisz.Enabled = False
                    Exit For
                End If

                ' The KSeF, category and category-description columns are all optional in the same
                ' way: an empty setting, a column absent from the sheet, or a DBNull cell each
                ' give "".
                If pole_do_uzyskania_ksef.Trim = "" Then
                    ksef = ""
                Else
                    If DT_Dane.Columns.Contains(pole_do_uzyskania_ksef) = False Then
                        ksef = ""
                    ElseIf IsDBNull(row_platnosc(pole_do_uzyskania_ksef)) Then
                        ksef = ""
                    Else
                        ksef = row_platnosc(pole_do_uzyskania_ksef)
                    End If
                End If

                If pole_do_uzyskania_kategoria.Trim = "" Then
                    kategoria = ""
                Else
                    If DT_Dane.Columns.Contains(pole_do_uzyskania_kategoria) = False Then
                        kategoria = ""
                    ElseIf IsDBNull(row_platnosc(pole_do_uzyskania_kategoria)) Then
                        kategoria = ""
                    Else
                        kategoria = row_platnosc(pole_do_uzyskania_kategoria)
                    End If
                End If

                If pole_do_uzyskania_opis_kategorii.Trim = "" Then
                    opis_kategoria = ""
                Else
                    If DT_Dane.Columns.Contains(pole_do_uzyskania_opis_kategorii) = False Then
                        opis_kategoria = ""
                    ElseIf IsDBNull(row_platnosc(pole_do_uzyskania_opis_kategorii)) Then
                        opis_kategoria = ""
                    Else
                        opis_kategoria = row_platnosc(pole_do_uzyskania_opis_kategorii)
                    End If
                End If
                ' Each row is stored in this element order: document number ("" for an empty cell),
                ' due date as yyyy-MM-dd, mapped method, category, category description, KSeF number.
                tbl_FakturyPlatnosci.Add(New Object() {row_platnosc(pole_do_uzyskania_key) & "", Format(row_platnosc(pole_do_uzyskania_termin), "yyyy-MM-dd"), forma_platnosci, kategoria, opis_kategoria, ksef})
            Next

            ' The caption shows how many entries were collected.
            Button_Plik_XLS_Platnosci.Text = "Otwórz plik XLS z płatnościami (opcjonalnie) (" & tbl_FakturyPlatnosci.Count & ")"

        Catch ex As Exception
            ' The indicator is hidden here, and the call after the Try block runs as well, so it
            ' is hidden twice on the error path.
            JK_Progres_Ukryj(JK_Progres)
            JK_Komunikat(_Tlo.Czerwone, _Ikona.Dialog_Zamykanie, "Błąd", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            Button_Zapisz.Enabled = False
        End Try

        JK_Progres_Ukryj(JK_Progres)

    End Sub


End Class
