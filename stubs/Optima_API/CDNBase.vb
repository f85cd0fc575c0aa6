' Stands in for Optima's COM library CDNBase: sign-in (Application, Login), the session that
' creates the CDN objects and saves them (AdoSession), and the collections it hands out.
' Records live in the stand-in PostgreSQL databases: the company list in cdn_knf_konfiguracja's
' cdn.bazy, each company's tables in its own database.
Imports Npgsql

Namespace CDNBase

    Public Interface Application
        ''' <summary>
        ''' Signs in to a company (Firma = baz_nazwa in the company list) and opens nothing yet;
        ''' sessions come from the Login. Throws when the company is not listed.
        ''' </summary>
        Function Login([Operator] As String, Haslo As String, Firma As String) As Login
    End Interface

    ''' <summary>
    ''' Plain stand-in for the sign-in: operator and password are not checked.
    ''' </summary>
    Public Class ApplicationClass
        Implements Application

        Public Function Login([Operator] As String, Haslo As String, Firma As String) As Login Implements Application.Login
            Dim tbl As DataTable = Wybierz(Connection_String("cdn_knf_konfiguracja"),
                                           "SELECT baz_nazwabazy FROM cdn.bazy WHERE baz_nazwa = @p0", Firma)
            If tbl.Rows.Count = 0 Then
                Throw New Exception("Nie znaleziono firmy: " & Firma)
            End If
            Return New Login(tbl.Rows(0)("baz_nazwabazy").ToString)
        End Function

    End Class

    Public Class Login

        Private ReadOnly Polaczenie As String

        Friend Sub New(Nazwa_Bazy As String)
            Polaczenie = Connection_String(Nazwa_Bazy)
        End Sub

        ''' <summary>
        ''' A new session on the company's database.
        ''' </summary>
        Public Function CreateSession() As AdoSession
            Return New AdoSession(Polaczenie)
        End Function

    End Class

    ''' <summary>
    ''' Creates the CDN objects by ProgID and keeps every object it created or read, so that Save
    ''' writes what this session added or changed. A session never saved writes nothing.
    ''' </summary>
    Public Class AdoSession

        Friend ReadOnly Polaczenie As String
        Private ReadOnly Rekordy As New List(Of Rekord)

        Friend Sub New(Polaczenie As String)
            Me.Polaczenie = Polaczenie
        End Sub

        ''' <summary>
        ''' The collection behind a ProgID, e.g. "CDN.Kontrahenci".
        ''' </summary>
        Public Function CreateObject(ProgID As String) As Object
            Select Case ProgID.Trim.ToUpper
                Case "CDN.KONTRAHENCI"
                    Return New Kolekcja(Me, "kontrahenci", "knt_kntid", Function(w) New CDNHeal.Kontrahent(w))
                Case "CDN.WALUTY"
                    Return New Kolekcja(Me, "waluty", "wna_walutaid", Function(w) New CDNHeal.Waluta With {.Wiersz = w})
                Case "CDN.REJESTRYVAT"
                    Return New Kolekcja(Me, "vatnag", "van_vanid", Function(w) New CDNRVAT.VAT(Me, w))
                Case "CDN.FORMYPLATNOSCI"
                    Return New Kolekcja(Me, "formyplatnosci", "fpl_fplid", Function(w) New CDNHeal.FormaPlatnosci With {.Wiersz = w})
                Case "CDN.TYPYKURSOWWALUT"
                    Return New Kolekcja(Me, "typykursowwalut", "wku_wkuid", Function(w) New CDNHeal.TypKursuWaluty With {.Wiersz = w})
                Case "CDN.KATEGORIE"
                    Return New Kolekcja(Me, "kategorie", "kat_katid", Function(w) New CDNHeal.Kategoria With {.Wiersz = w})
                Case "CDN.KONTA"
                    Return New Kolekcja(Me, "konta", "acc_accid", Function(w) New CDNKH.Konto With {.Wiersz = w})
                Case Else
                    Throw New ArgumentException("Nieznany obiekt: " & ProgID)
            End Select
        End Function

        Friend Sub Dolacz(Wiersz As Rekord)
            Rekordy.Add(Wiersz)
        End Sub

        ''' <summary>
        ''' Writes every object of this session that is new or changed, in one transaction.
        ''' </summary>
        Public Sub Save()
            Try
                Using conn As New NpgsqlConnection(Polaczenie)
                    conn.Open()
                    Using tr As NpgsqlTransaction = conn.BeginTransaction()
                        For Each r As Rekord In Rekordy
                            r.Zapisz(conn, tr)
                        Next
                        tr.Commit()
                    End Using
                End Using
            Catch
                For Each r As Rekord In Rekordy
                    r.Wycofany()
                Next
                Throw
            End Try
            For Each r As Rekord In Rekordy
                r.Zapisany()
            Next
        End Sub

    End Class

    ''' <summary>
    ''' A CDN table seen through a session: Item finds a record, AddNew makes one.
    ''' </summary>
    Public Class Kolekcja

        Private ReadOnly Sesja As AdoSession
        Private ReadOnly Tabela As String
        Private ReadOnly Klucz As String
        Private ReadOnly Obiekt As Func(Of Rekord, Object)

        Friend Sub New(Sesja As AdoSession, Tabela As String, Klucz As String, Obiekt As Func(Of Rekord, Object))
            Me.Sesja = Sesja
            Me.Tabela = Tabela
            Me.Klucz = Klucz
            Me.Obiekt = Obiekt
        End Sub

        ''' <summary>
        ''' The first record matching the SQL condition, e.g. "Knt_Nip like '%123%'". Throws when
        ''' none matches.
        ''' </summary>
        Public Function Item(Filtr As String) As Object
            Dim tbl As DataTable = Wybierz(Sesja.Polaczenie, "SELECT * FROM cdn." & Tabela & " WHERE " & Filtr & " ORDER BY " & Klucz & " LIMIT 1")
            If tbl.Rows.Count = 0 Then
                Throw New Exception("Nie znaleziono rekordu (" & Tabela & "): " & Filtr)
            End If
            Dim w As New Rekord(Tabela, Klucz, tbl.Rows(0))
            Sesja.Dolacz(w)
            Return Obiekt(w)
        End Function

        ''' <summary>
        ''' A new record, inserted when the session is saved.
        ''' </summary>
        Public Function AddNew() As Object
            Dim w As New Rekord(Tabela, Klucz, Nothing)
            Sesja.Dolacz(w)
            Return Obiekt(w)
        End Function

    End Class

    ''' <summary>
    ''' The items of a record held with it (a VAT entry's elements, its extra amounts) and saved
    ''' with it.
    ''' </summary>
    Public Class ClientCollectionClass

        Friend ReadOnly Elementy As New List(Of Object)
        Private ReadOnly Nowy As Func(Of Object)

        Friend Sub New(Nowy As Func(Of Object))
            Me.Nowy = Nowy
        End Sub

        Public Function AddNew() As Object
            Dim o As Object = Nowy()
            Elementy.Add(o)
            Return o
        End Function

    End Class

End Namespace
