' Stand-in for System.Data.OleDb with the Microsoft ACE OLE DB provider, as Wczytaj_XLS (Form1.Wczytaj_XLS.vb)
' uses them to read the payments sheet: OleDbConnection, OleDbCommand and OleDbDataAdapter with only
' the members it calls. Compiled into the program only where it is not built on Windows; the sheet
' is read by ExcelDataReader (.xlsx and .xls).
Imports System.IO
Imports System.Text.RegularExpressions
Imports ExcelDataReader

' Global, so that the types are System.Data.OleDb's and not in a namespace under the program's own.
Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Connection to the workbook named by "Data Source" in the connection string.
    ''' </summary>
    Public Class OleDbConnection
        Implements IDisposable

        Friend ConnectionString As String
        ' The open workbook, kept until Close.
        Friend Plik As FileStream

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' Opens the workbook for reading; it stays readable to other programs, as with the provider.
        ''' </summary>
        Public Sub Open()
            Dim Parametry As New Common.DbConnectionStringBuilder()
            Parametry.ConnectionString = ConnectionString
            Plik = New FileStream(Parametry("Data Source").ToString(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        End Sub

        Public Sub Close()
            If Plik IsNot Nothing Then
                Plik.Dispose()
                Plik = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

    ''' <summary>
    ''' The query; only SELECT [TOP n] * FROM [sheet$] is understood.
    ''' </summary>
    Public Class OleDbCommand
        Implements IDisposable

        Friend CommandText As String
        Friend Connection As OleDbConnection

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>
    ''' Fills a DataTable from the command's sheet: the first row gives the column names, the rows
    ''' after it the data.
    ''' </summary>
    Public Class OleDbDataAdapter
        Implements IDisposable

        Friend SelectCommand As OleDbCommand

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        ''' <summary>
        ''' Adds the sheet's columns and rows to the table and returns the number of rows added.
        ''' Cells keep their kind (text String, number Double, date DateTime, TRUE/FALSE Boolean),
        ''' empty cells are DBNull.
        ''' </summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Dim Zapytanie As Match = Regex.Match(SelectCommand.CommandText, "^\s*SELECT\s+(TOP\s+(\d+)\s+)?\*\s+FROM\s+\[(.*)\$\]\s*$", RegexOptions.IgnoreCase)
            If Not Zapytanie.Success Then
                Throw New NotSupportedException("Nieobsługiwane zapytanie: " & SelectCommand.CommandText)
            End If
            Dim Limit As Integer = If(Zapytanie.Groups(2).Success, CInt(Zapytanie.Groups(2).Value), Integer.MaxValue)
            Dim Arkusz As String = Zapytanie.Groups(3).Value

            Dim Plik As FileStream = SelectCommand.Connection.Plik
            Plik.Position = 0

            Dim Naglowek As Object() = Nothing
            Dim Wiersze As New List(Of Object())

            ' The workbook stays open for the connection.
            Using Czytnik As IExcelDataReader = ExcelReaderFactory.CreateReader(Plik, New ExcelReaderConfiguration With {.LeaveOpen = True})
                ' Sheet names are matched ignoring case, as the provider does.
                Do While Not String.Equals(Czytnik.Name, Arkusz, StringComparison.OrdinalIgnoreCase)
                    If Not Czytnik.NextResult() Then
                        Throw New ArgumentException("Nie znalazłem arkusza '" & Arkusz & "' w pliku.")
                    End If
                Loop
                If Czytnik.Read() Then
                    Naglowek = Wartosci(Czytnik)
                    Do While Wiersze.Count < Limit AndAlso Czytnik.Read()
                        Wiersze.Add(Wartosci(Czytnik))
                    Loop
                End If
            End Using

            If Naglowek Is Nothing Then Return 0

            ' Header names as the provider gives them: "." becomes "#", an empty header is F1, F2 ...
            Dim Kolumny(Naglowek.Length - 1) As DataColumn
            For i = 0 To Naglowek.Length - 1
                Dim Nazwa As String = If(IsDBNull(Naglowek(i)), "F" & (i + 1), Naglowek(i).ToString().Replace(".", "#"))
                Kolumny(i) = dataTable.Columns.Add(Nazwa, Typ_Kolumny(Wiersze, i))
            Next

            For Each Wiersz In Wiersze
                Dim Nowy As DataRow = dataTable.NewRow()
                For i = 0 To Kolumny.Length - 1
                    If IsDBNull(Wiersz(i)) Then
                        Nowy(Kolumny(i)) = DBNull.Value
                    ElseIf Kolumny(i).DataType Is GetType(String) Then
                        Nowy(Kolumny(i)) = Wiersz(i).ToString()
                    Else
                        Nowy(Kolumny(i)) = Wiersz(i)
                    End If
                Next
                dataTable.Rows.Add(Nowy)
            Next
            Return Wiersze.Count
        End Function

        ''' <summary>
        ''' The current row's cells, DBNull for empty ones.
        ''' </summary>
        Private Shared Function Wartosci(Czytnik As IExcelDataReader) As Object()
            Dim Komorki(Czytnik.FieldCount - 1) As Object
            For i = 0 To Czytnik.FieldCount - 1
                Komorki(i) = If(Czytnik.GetValue(i), DBNull.Value)
            Next
            Return Komorki
        End Function

        ''' <summary>
        ''' The kind shared by the column's non-empty cells; String when they differ or all are empty.
        ''' </summary>
        Private Shared Function Typ_Kolumny(Wiersze As List(Of Object()), Kolumna As Integer) As Type
            Dim Typ As Type = Nothing
            For Each Wiersz In Wiersze
                If Not IsDBNull(Wiersz(Kolumna)) Then
                    If Typ Is Nothing Then
                        Typ = Wiersz(Kolumna).GetType()
                    ElseIf Typ IsNot Wiersz(Kolumna).GetType() Then
                        Return GetType(String)
                    End If
                End If
            Next
            Return If(Typ, GetType(String))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
