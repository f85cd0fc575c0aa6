' Stands in for what Optima's COM objects keep inside: one row of a CDN table in the company
' database (here PostgreSQL), which the object's properties read and write and its session saves.
Imports Npgsql

Friend Module Baza

    ''' <summary>
    ''' Connection string to a database on the server named by PGHOST, PGPORT, PGUSER and
    ''' PGPASSWORD (default localhost, 5432, postgres, postgres).
    ''' </summary>
    Friend Function Connection_String(Nazwa_Bazy As String) As String
        Dim b As New NpgsqlConnectionStringBuilder
        b.Host = Zmienna("PGHOST", "localhost")
        b.Port = CInt(Zmienna("PGPORT", "5432"))
        b.Username = Zmienna("PGUSER", "postgres")
        b.Password = Zmienna("PGPASSWORD", "postgres")
        b.Database = Nazwa_Bazy
        Return b.ConnectionString
    End Function

    Private Function Zmienna(Nazwa As String, Domyslna As String) As String
        Dim w As String = Environment.GetEnvironmentVariable(Nazwa)
        Return If(String.IsNullOrEmpty(w), Domyslna, w)
    End Function

    ''' <summary>
    ''' Runs a query with parameters @p0, @p1 ... and returns its rows.
    ''' </summary>
    Friend Function Wybierz(Polaczenie As String, Sql As String, ParamArray Parametry() As Object) As DataTable
        Dim tbl As New DataTable
        Using conn As New NpgsqlConnection(Polaczenie)
            conn.Open()
            Using cmd As NpgsqlCommand = Polecenie(conn, Nothing, Sql, Parametry)
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(tbl)
                End Using
            End Using
        End Using
        Return tbl
    End Function

    ''' <summary>
    ''' Runs a statement with parameters @p0, @p1 ... in the transaction.
    ''' </summary>
    Friend Sub Wykonaj(conn As NpgsqlConnection, tr As NpgsqlTransaction, Sql As String, ParamArray Parametry() As Object)
        Using cmd As NpgsqlCommand = Polecenie(conn, tr, Sql, Parametry)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' A command with the values as parameters @p0, @p1 ... (Nothing as NULL).
    ''' </summary>
    Friend Function Polecenie(conn As NpgsqlConnection, tr As NpgsqlTransaction, Sql As String, Parametry() As Object) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(Sql, conn, tr)
        For i As Integer = 0 To Parametry.Length - 1
            cmd.Parameters.AddWithValue("p" & i, If(Parametry(i), DBNull.Value))
        Next
        Return cmd
    End Function

End Module

''' <summary>
''' An object of the API that is one row of its table, which the session reads and saves.
''' </summary>
Public MustInherit Class Obiekt_Rekordu

    Friend Wiersz As Rekord

End Class

''' <summary>
''' One row of table cdn.Tabela with primary key Klucz: the values read or set, the columns
''' changed since the last save, and whether the row is still to be inserted.
''' </summary>
Friend Class Rekord

    Friend ReadOnly Tabela As String
    Friend ReadOnly Klucz As String
    Friend Nowy As Boolean
    Private ReadOnly Pola As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Zmienione As New List(Of String)

    ''' <summary>
    ''' Runs after the row is inserted, in the same transaction, with the new key (a VAT entry
    ''' saves its elements there).
    ''' </summary>
    Friend Po_Wstawieniu As Action(Of NpgsqlConnection, NpgsqlTransaction, Integer)

    ''' <summary>
    ''' Wiersz Nothing makes a new row.
    ''' </summary>
    Friend Sub New(Tabela As String, Klucz As String, Wiersz As DataRow)
        Me.Tabela = Tabela
        Me.Klucz = Klucz
        Nowy = Wiersz Is Nothing
        If Not Nowy Then
            For Each kol As DataColumn In Wiersz.Table.Columns
                Pola(kol.ColumnName) = If(IsDBNull(Wiersz(kol)), Nothing, Wiersz(kol))
            Next
        End If
    End Sub

    ''' <summary>
    ''' The key, 0 while the row is not saved.
    ''' </summary>
    Friend ReadOnly Property ID As Integer
        Get
            Return Liczba(Klucz)
        End Get
    End Property

    Friend Function Wartosc(Kolumna As String) As Object
        Dim w As Object = Nothing
        Pola.TryGetValue(Kolumna, w)
        Return w
    End Function

    Friend Sub Ustaw(Kolumna As String, Wartosc As Object)
        Pola(Kolumna) = Wartosc
        If Not Zmienione.Contains(Kolumna) Then Zmienione.Add(Kolumna)
    End Sub

    ''' <summary>
    ''' Text of a column, "" when empty.
    ''' </summary>
    Friend Function Tekst(Kolumna As String) As String
        Return If(Wartosc(Kolumna), "").ToString
    End Function

    Friend Function Liczba(Kolumna As String) As Integer
        Return If(Wartosc(Kolumna) Is Nothing, 0, CInt(Wartosc(Kolumna)))
    End Function

    Friend Function Kwota(Kolumna As String) As Decimal
        Return If(Wartosc(Kolumna) Is Nothing, 0D, CDec(Wartosc(Kolumna)))
    End Function

    ''' <summary>
    ''' A date column, Date's default (0001-01-01) when empty.
    ''' </summary>
    Friend Function Data(Kolumna As String) As Date
        Return If(Wartosc(Kolumna) Is Nothing, Nothing, CDate(Wartosc(Kolumna)))
    End Function

    ''' <summary>
    ''' Inserts a new row (with every column set) or updates the changed columns of a read one.
    ''' </summary>
    Friend Sub Zapisz(conn As NpgsqlConnection, tr As NpgsqlTransaction)
        Dim kolumny As List(Of String) = If(Nowy, Pola.Keys.Where(Function(k) Not k.Equals(Klucz, StringComparison.OrdinalIgnoreCase)).ToList, Zmienione)
        If Not Nowy And kolumny.Count = 0 Then Return

        Using cmd As NpgsqlCommand = Polecenie(conn, tr, "", kolumny.Select(Function(k) Pola(k)).ToArray)
            If Nowy Then
                If kolumny.Count = 0 Then
                    cmd.CommandText = "INSERT INTO cdn." & Tabela & " DEFAULT VALUES RETURNING " & Klucz
                Else
                    cmd.CommandText = "INSERT INTO cdn." & Tabela & " (" & String.Join(", ", kolumny) & ") VALUES (" &
                        String.Join(", ", kolumny.Select(Function(k, i) "@p" & i)) & ") RETURNING " & Klucz
                End If
                Pola(Klucz) = CInt(cmd.ExecuteScalar())
                If Po_Wstawieniu IsNot Nothing Then Po_Wstawieniu(conn, tr, ID)
            Else
                cmd.CommandText = "UPDATE cdn." & Tabela & " SET " & String.Join(", ", kolumny.Select(Function(k, i) k & " = @p" & i)) &
                    " WHERE " & Klucz & " = @klucz"
                cmd.Parameters.AddWithValue("klucz", ID)
                cmd.ExecuteNonQuery()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' After the transaction commits: the row is stored and unchanged.
    ''' </summary>
    Friend Sub Zapisany()
        Nowy = False
        Zmienione.Clear()
    End Sub

    ''' <summary>
    ''' After the transaction rolls back: a new row has no key again.
    ''' </summary>
    Friend Sub Wycofany()
        If Nowy Then Pola.Remove(Klucz)
    End Sub

End Class
