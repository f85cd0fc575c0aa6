' Copies a category and its description onto a VAT register element from the first row of
' tbl_FakturyPlatnosci whose column 0 matches the document number, ignoring case and surrounding
' spaces.
#Region "Imports"
Imports System
Imports System.Data.SqlClient
Imports System.Xml.XPath

Imports JK_Bibliotekax_4.Module_Form_Status

Imports CDNBase
Imports CDNRVAT
Imports CDNHeal
#End Region

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Private Sub platnosci_z_XLS_pola_Dodatkowe(ByVal rVAT_Dokument As String, ByRef rElement As VATElement)
        If tbl_FakturyPlatnosci.Count > 0 Then
            For Each rTabelaPomocnicza As Object() In tbl_FakturyPlatnosci
                ' Only the first matching row is applied, because Exit For ends the search.
                If rVAT_Dokument.Trim.ToUpper = rTabelaPomocnicza(0).Trim.ToUpper Then
                    If IsDBNull(rTabelaPomocnicza(3)) = False AndAlso rTabelaPomocnicza(3).ToString.Trim() <> "" Then
                        Try
                            ' Quotes are doubled so the code fits the filter text; a failed lookup
                            ' only logs a status message and keeps the existing category.
                            rElement.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").item(" Kat_KodSzczegol = '" & rTabelaPomocnicza(3).ToString.Trim().Replace("'", "''") & "' ")
                        Catch ex As Exception
                            Form_Status_Dodaj_Opis("#PBrak kategorii " & rTabelaPomocnicza(3).ToString.Trim() & ", nie ustawie jej na zapisie!", False, "", False, False)
                        End Try
                    End If
                    If IsDBNull(rTabelaPomocnicza(4)) = False AndAlso rTabelaPomocnicza(4).ToString.Trim() <> "" Then
                        ' Unlike the category code, the description is assigned untrimmed.
                        rElement.KatOpis = rTabelaPomocnicza(4)
                    End If
                    Exit For
                End If
            Next
        End If
    End Sub

End Class
