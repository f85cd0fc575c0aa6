Imports System.Text

Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' The program's licence. No licence can be had, so the check always refuses and the program
    ''' runs as the demo version: at most 10 documents imported, the first 10 sheet rows read, and
    ''' no company switching (that needs a licence version above 1).
    ''' </summary>
    Public Module Module_JK_Licencja

        ' Used by JK_Kr when the caller gives no key of its own.
        Private Const Klucz_Wewnetrzny As String = "JK_Bibliotekax_4"

        ''' <summary>True: without a licence the program is always the demo version.</summary>
        Public ReadOnly Property _Czy_Wersja_Demo As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>The licence version's name, shown in the program's title.</summary>
        Public ReadOnly Property _Licencja_Wersja As String
            Get
                Return "DEMO"
            End Get
        End Property

        ''' <summary>The licence version's number; 1 is the demo version.</summary>
        Public ReadOnly Property _Licencja_WersjaNr As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Encodes (pKoduj True) or decodes (False) a text: its UTF-8 bytes XORed with the key
        ''' (the library's own when the key is empty), written as Base64. Decoding an encoded text
        ''' with the same key gives it back.
        ''' </summary>
        Public Function JK_Kr(ByVal pTekst As String, ByVal pKoduj As Boolean, ByVal pKlucz As String) As String
            Dim klucz As Byte() = Encoding.UTF8.GetBytes(If(String.IsNullOrEmpty(pKlucz), Klucz_Wewnetrzny, pKlucz))
            Dim bajty As Byte() = If(pKoduj, Encoding.UTF8.GetBytes(If(pTekst, "")), Convert.FromBase64String(If(pTekst, "")))
            For i As Integer = 0 To bajty.Length - 1
                bajty(i) = bajty(i) Xor klucz(i Mod klucz.Length)
            Next
            Return If(pKoduj, Convert.ToBase64String(bajty), Encoding.UTF8.GetString(bajty))
        End Function

    End Module

End Namespace
