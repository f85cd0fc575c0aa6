' Lets the user pick an Excel workbook of payments and turns one sheet of it into the
' tbl_FakturyPlatnosci list. Wczytaj_XLS writes a temporary schema.ini next to the workbook, reads
' the sheet named in the registry through the ACE OLE DB provider into a DataTable, then deletes
' the ini. Column names, optional fields and payment-method mappings also come from the registry,
' and each row becomes a six-item array. Button_Zapisz ends up enabled only when the read succeeds
' and every row's payment method has a mapping.
Imports System.IO
Imports System.Data.OleDb
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports System.Data.SqlClient
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestry

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    ''' <summary>
    ''' Saving is disabled first, so a cancelled or failed load leaves it off until a file has been
    ''' read through to the end.
    ''' </summary>
    Private Sub Wczytaj_XLS()

        Dim _dt As New DataTable
        Button_Zapisz.Enabled = False
        Dim FileDialog As New OpenFileDialog
        FileDialog.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        ' The wildcard name lets the check below detect Cancel, because ShowDialog's result is not
        ' checked and a cancelled dialog keeps this FileName.
        FileDialog.FileName = "*.xlsx"
        FileDialog.ShowDialog()
        ' Repaints the form where the dialog covered it before the slower load begins.
        Refresh()

        If FileDialog.FileName <> "*.xls" And FileDialog.FileName <> "*.xlsx" Then

            'Wyświetlam progres
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try

                'Tworzę plik ini
                Using plik_ini As New FileStream(FileDialog.FileName.Replace(FileDialog.SafeFileName, "") & "schema.ini", FileMode.Create, FileAccess.Write)
                    ' The folder comes from removing the file name from the full path, e.g.
                    ' C:\dane\plat.xlsx gives C:\dane\schema.ini. FileMode.Create overwrites any
                    ' schema.ini already in that folder, and the file is deleted after the read.
                    Using zapis_ini As New StreamWriter(plik_ini)
                        zapis_ini.WriteLine("[" & FileDialog.SafeFileName & "]")
                        zapis_ini.WriteLine("Format=" & "CSVDelimited")
                        zapis_ini.WriteLine("DecimalSymbol=.")
                        zapis_ini.WriteLine("DateTimeFormat=yyyy-MMM-dd")
                        ' Declares 51 columns, Col0 to Col50, each as text of width 100.
                        For i = 0 To 50
                            zapis_ini.WriteLine("Col" & i & "" & "=F" & i & " Text Width 100")
                        Next
                        zapis_ini.Close()
                        zapis_ini.Dispose()
                    End Using
                    plik_ini.Close()
                    plik_ini.Dispose()
                End Using

                ' HDR=YES makes the sheet's first row supply the column names that the
                ' registry-configured field names must match.
                Dim connStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & FileDialog.FileName & ";Extended Properties='Excel 12.0;HDR=YES';"
                ' In demo mode only the first 10 rows are read. The sheet name gets "$" appended
                ' to address the whole worksheet, so "Płatności" becomes [Płatności$].
                Dim selStr = "SELECT " & CStr(IIf(Module_JK_Licencja._Czy_Wersja_Demo = True, " TOP  10 ", "")) & " * FROM [" & JK_Rejestry.Rejestr_Odczytaj("Nazwa arkusza do importu płatności") _
                    .ToString().Trim() & "$]"

                Using _connection As New OleDbConnection(connStr)
                    _connection.Open()
                    Dim command As OleDbCommand = New OleDbCommand(selStr, _connection)
                    Dim adapter As OleDbDataAdapter = New OleDbDataAdapter(command)

                    'Wypełniam dane w tablicy 
                    adapter.Fill(_dt)
                    adapter.Dispose()
                    command.Dispose()
                    _connection.Close()
                    _connection.Dispose()
                End Using

                ' A failed delete does not stop the import; the exception is passed to oo and
                ' processing continues.
                Try

                    'Usuwam plik ini
                    System.IO.File.Delete(FileDialog.FileName.Replace(FileDialog.SafeFileName, "") & "schema.ini")
                Catch ex As Exception
                    Module_JK_Funkcje.oo()
                End Try

                ' The document number, due date and payment method columns are read from every
                ' row, while the KSeF, category and description columns are optional.
                Dim nazwa_pola_nr_dokumentu As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z numerem dokumentu").ToString().Trim().Replace(".", "#")
                Dim nazwa_pola_data_platnosci As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z terminem płatności").ToString().Trim()
                ' The OLE DB provider returns header names with "." replaced by "#", so each
                ' configured name has to be changed the same way to match the column.
                nazwa_pola_data_platnosci = nazwa_pola_data_platnosci.Replace(".", "#")
                Dim nazwa_pola_ksef As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z numerem KSeF").ToString().Trim().Replace(".", "#")
                Dim nazwa_pola_kat As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z kategorią").ToString().Trim()
                nazwa_pola_kat = nazwa_pola_kat.Replace(".", "#")
                Dim nazwa_pola_kat_inf As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z opisem kategorii").ToString().Trim()
                nazwa_pola_kat_inf = nazwa_pola_kat_inf.Replace(".", "#")
                Dim nazwa_pola_forma_platnosci As String = JK_Rejestry.Rejestr_Odczytaj("Nazwa pola z formą płatności").ToString().Trim().Replace(".", "#")
                Dim mapowania_form_platnosci As String = JK_Rejestry.Rejestr_Odczytaj("Mapowania form płatności (arkusz do Optimy)").ToString().Trim()
                ' Entries are separated by ";" and each pairs a sheet value with its replacement
                ' using "^", e.g. "przelew^Przelew;gotówka^Gotówka".
                Dim tbl_mapowania_form_platnosci As String() = mapowania_form_platnosci.Split(";")

                'Włączam button zapisz
                Button_Zapisz.Enabled = True
                ' The "1=1" filter keeps every row and only sorts by document number.
                ' CopyToDataTable throws when there are no rows, so an empty sheet ends in the
                ' Catch with saving disabled.
                _dt = _dt.Select("1=1", "[" & nazwa_pola_nr_dokumentu & "] ASC").CopyToDataTable

                'Tworzę tablice z fakturami i płatnościami
                tbl_FakturyPlatnosci = New ArrayList

                Dim forma_platnosci As String = ""
                Dim mapowanie_form_platnosci As String = ""
                Dim czy_sa_mapowania As Boolean = False
                Dim kategoria As String = ""
                Dim opis_kategorii As String = ""
                Dim ksef_nr As String = ""

                For Each row As DataRow In _dt.Rows

                    forma_platnosci = row.Item(nazwa_pola_forma_platnosci)

                    'Sprawdzam, czy są mapowania form płatności
                    czy_sa_mapowania = False
                    ' Matching trims and ignores case, and the first matching pair wins: "
                    ' PRZELEW" matches "przelew^Przelew" and is stored as "Przelew".
                    For Each mapowanie_form_platnosci In tbl_mapowania_form_platnosci
                        Dim para As String() = mapowanie_form_platnosci.Split("^")
                        If forma_platnosci.Trim.ToUpper = para(0).Trim.ToUpper Then
                            forma_platnosci = para(1).Trim
                            czy_sa_mapowania = True
                            Exit For
                        End If
                    Next

                    ' An unmapped method stops the loop: entries already added stay in the list,
                    ' saving stays off, and the caption below still counts them.
                    If czy_sa_mapowania = False Then
                        Module_Komunikat.JK_Komunikat(_Tlo.Szare, _Ikona.Stop_, "", "||Nie znalazłem mapowania " & _
                                                      "formy płatności:||" & _
                                                      "forma z pliku: " & forma_platnosci & "||" & _
                                                      "uzupełnij mapowania w konfiguracji!|Przerywam wczytywanie danych!")
                        Button_Zapisz.Enabled = False
                        Exit For
                    End If

                    ' An optional field is read only when its name is configured, the column
                    ' exists and the cell is not null; otherwise it is stored as "".
                    If nazwa_pola_ksef.Trim <> "" AndAlso _dt.Columns.Contains(nazwa_pola_ksef) AndAlso Not IsDBNull(row(nazwa_pola_ksef)) Then
                        ksef_nr = row.Item(nazwa_pola_ksef)
                    Else
                        ksef_nr = ""
                    End If

                    If nazwa_pola_kat.Trim <> "" AndAlso _dt.Columns.Contains(nazwa_pola_kat) AndAlso Not IsDBNull(row(nazwa_pola_kat)) Then
                        kategoria = row.Item(nazwa_pola_kat)
                    Else
                        kategoria = ""
                    End If

                    If nazwa_pola_kat_inf.Trim <> "" AndAlso _dt.Columns.Contains(nazwa_pola_kat_inf) AndAlso Not IsDBNull(row(nazwa_pola_kat_inf)) Then
                        opis_kategorii = row.Item(nazwa_pola_kat_inf)
                    Else
                        opis_kategorii = ""
                    End If

                    ' Each entry holds six items in a fixed order: document number ("" for an empty
                    ' cell), due date as yyyy-MM-dd text, mapped payment method, category, category
                    ' description and KSeF number. Code that reads the list depends on this order.
                    tbl_FakturyPlatnosci.Add(New Object() {row(nazwa_pola_nr_dokumentu) & "", _
                                                           Format(row(nazwa_pola_data_platnosci), "yyyy-MM-dd"), _
                                                           forma_platnosci, _
                                                           kategoria, _
                                                           opis_kategorii, ksef_nr})
                Next

                ' The caption shows how many entries were added, which is fewer than the sheet's
                ' rows if the loop stopped early.
                Button_Plik_XLS_Platnosci.Text = "Otwórz plik XLS z płatnościami (opcjonalnie) (" & tbl_FakturyPlatnosci.Count & ")"
            Catch ex As Exception
                ' Any exception in the read or the loop lands here; the progress display is hidden
                ' before the error message and saving is disabled.
                JK_Progres_Ukryj(JK_Progres)
                Module_Komunikat.JK_Komunikat(_Tlo.Szare, _Ikona.Blad, "Błąd", ex.Message)
                Button_Zapisz.Enabled = False

            End Try


            ' Runs after the Try on both the success and the error path.
            JK_Progres_Ukryj(JK_Progres)

        End If
     End Sub

End Class
