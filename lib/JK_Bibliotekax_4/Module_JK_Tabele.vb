Imports System.Data.Common
Imports Npgsql

Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' The program's connection to Optima's databases: the configuration database, which lists
    ''' the companies, and the current company's database, which Tabela_Select reads.
    ''' Stands in for Optima's SQL Server with PostgreSQL (through Npgsql); Connection_Baza and its
    ''' command are typed as ADO.NET's common base classes, so a caller may still put a SqlClient
    ''' connection in them.
    ''' </summary>
    Public Module Module_JK_Tabele

        ' Optima's configuration database, which lists the companies in CDN.Bazy.
        Private Const Baza_Konfiguracyjna As String = "cdn_knf_konfiguracja"
        Private Const Serwer_Port As Integer = 5432

        ''' <summary>Set by the program: it works with Optima (the companies come from Optima's configuration).</summary>
        Public _Wspolpraca_Z_Optima As Boolean = False
        ''' <summary>Set by the program: it asks for a check of versions.</summary>
        Public _Sprawdzac_Wersje As Boolean = False

        ''' <summary>The database server, its user and password (settings "Serwer", "Serwer_User", "Serwer_Haslo").</summary>
        Public _Serwer As String = "localhost"
        Public _Serwer_User As String = "postgres"
        Public _Serwer_Haslo As String = "postgres"
        ''' <summary>Sign in with the Windows account instead of the user and password; never on this server.</summary>
        Public _Serwer_Integrated_Security As Boolean = False

        ''' <summary>The current company's database name, "" before Ustal_Connection.</summary>
        Public __OPT_Aktualna_Baza As String = ""

        ''' <summary>The open connection to the current company's database.</summary>
        Public Connection_Baza As DbConnection
        ''' <summary>The command that runs queries on Connection_Baza.</summary>
        Public Tabela_WykonajPolecenie_Baza_Command As DbCommand

        ''' <summary>
        ''' Reads the server settings, opens the configuration database and then the first company
        ''' it lists, and makes that company current. The form's Tag tells the caller the outcome:
        ''' True when connected; False after a message saying why not.
        ''' The Boolean arguments and the modules (which Optima checks at sign-in) change nothing here.
        ''' </summary>
        Public Sub Ustal_Connection(ByVal pForm As Form, ByVal pParametr1 As Boolean, ByVal pModuly As String, ByVal pParametr2 As Boolean)
            Try
                _Serwer = Ustawienie("Serwer", "localhost")
                _Serwer_User = Ustawienie("Serwer_User", "postgres")
                _Serwer_Haslo = Ustawienie("Serwer_Haslo", "postgres")

                ' The company: the first one the configuration database lists.
                Dim firmy As DataTable = Lista_Firm()
                If firmy.Rows.Count = 0 Then
                    Throw New Exception("Baza konfiguracyjna " & Baza_Konfiguracyjna & " nie zawiera żadnej firmy.")
                End If
                Dim baza As String = firmy.Rows(0)("baz_nazwabazy").ToString.Trim

                If Connection_Baza IsNot Nothing Then Connection_Baza.Close()
                Connection_Baza = New NpgsqlConnection(Connection_String(baza))
                Connection_Baza.Open()
                Tabela_WykonajPolecenie_Baza_Command = Connection_Baza.CreateCommand()
                Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
                Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text

                __OPT_Aktualna_Baza = baza
                pForm.Tag = True
            Catch ex As Exception
                pForm.Tag = False
                Call JK_Komunikat(JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Funkcje_Graficzne._Ikona._error, "Połączenie z bazą danych",
                                  "Brak połączenia z bazą danych na serwerze " & _Serwer & "||" & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Runs SELECT [DISTINCT] columns FROM table [WHERE where] [ORDER BY order] on the current
        ''' company's database, at most top rows when top is above 0, and returns the rows. The
        ''' columns carry the names the query gives them.
        ''' </summary>
        Public Function Tabela_Select(ByVal pKolumny As String, ByVal pTabela As String, ByVal pWarunek As String,
                                      Optional ByVal pSortowanie As String = "", Optional ByVal pDistinct As Boolean = False,
                                      Optional ByVal pTop As Integer = 0) As DataTable
            Dim sql As String = "SELECT " & If(pDistinct, "DISTINCT ", "") & pKolumny & " FROM " & pTabela
            If If(pWarunek, "").Trim <> "" Then sql &= " WHERE " & pWarunek
            If If(pSortowanie, "").Trim <> "" Then sql &= " ORDER BY " & pSortowanie
            If pTop > 0 Then sql &= " LIMIT " & pTop

            Dim tabela As New DataTable
            Tabela_WykonajPolecenie_Baza_Command.CommandText = sql
            Using czytnik As DbDataReader = Tabela_WykonajPolecenie_Baza_Command.ExecuteReader()
                tabela.Load(czytnik)
            End Using
            Return tabela
        End Function

        ''' <summary>
        ''' Refreshes the program's usage statistics after the company changed. The stand-in
        ''' database keeps none, so there is nothing to refresh.
        ''' </summary>
        Public Sub Tabeal_STAT()
        End Sub

        ''' <summary>Shows a message about the database in the status list; an empty one shows nothing.</summary>
        Public Sub Tabeal_Komunikaty(ByVal pKomunikat As String)
            If If(pKomunikat, "").Trim <> "" Then Form_Status_Dodaj_Opis(pKomunikat)
        End Sub

        ''' <summary>The companies the configuration database lists: baz_nazwa (shown) and baz_nazwabazy (database).</summary>
        Friend Function Lista_Firm() As DataTable
            Return Tabela_Konfiguracji("SELECT baz_nazwa, baz_nazwabazy FROM cdn.bazy ORDER BY baz_bazid")
        End Function

        ' Runs a query on the configuration database.
        Private Function Tabela_Konfiguracji(ByVal pSql As String) As DataTable
            Dim tabela As New DataTable
            Using polaczenie As New NpgsqlConnection(Connection_String(Baza_Konfiguracyjna))
                polaczenie.Open()
                Using polecenie As New NpgsqlCommand(pSql, polaczenie)
                    Using czytnik As NpgsqlDataReader = polecenie.ExecuteReader()
                        tabela.Load(czytnik)
                    End Using
                End Using
            End Using
            Return tabela
        End Function

        Private Function Connection_String(ByVal pBaza As String) As String
            Dim budowniczy As New NpgsqlConnectionStringBuilder With {
                .Host = _Serwer, .Port = Serwer_Port, .Username = _Serwer_User, .Password = _Serwer_Haslo, .Database = pBaza}
            Return budowniczy.ConnectionString
        End Function

        ' A setting, or its default when it is empty.
        Private Function Ustawienie(ByVal pNazwa As String, ByVal pDomyslna As String) As String
            Dim wartosc As String = JK_Rejestry.Rejestr_Odczytaj(pNazwa).Trim
            Return If(wartosc = "", pDomyslna, wartosc)
        End Function

    End Module

End Namespace
