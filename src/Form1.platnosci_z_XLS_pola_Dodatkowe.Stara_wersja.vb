' Copies a category and a category description from loaded spreadsheet payment rows onto a VAT
' register element, using the row whose first column matches the document number, ignoring case
' and surrounding spaces.
Imports JK_Bibliotekax_4.Module_MDI_Form
Imports JK_Bibliotekax_4
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports ADODB

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

#Region "tbl_FakturyPlatnosci"

#End Region

    Private Sub platnosci_z_XLS_pola_Dodatkowe(ByVal rVAT_Dokument As System.String, ByRef rElement As CDNRVAT.VATElement)

        If tbl_FakturyPlatnosci.Count > 0 Then
            For Each zap As Object() In tbl_FakturyPlatnosci
                If rVAT_Dokument.Trim.ToUpper = zap(0).Trim.ToUpper Then
                    If Not IsDBNull(zap(3)) AndAlso Not (zap(3).ToString.Trim = "") Then
                        Try
                            ' Single quotes are doubled so the code fits inside the quoted filter;
                            ' if the lookup throws, a status message is logged and the element
                            ' keeps its category.
                            rElement.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").item(" Kat_KodSzczegol = '" & zap(3).ToString.Trim.Replace("'", "''") & "' ")
                        Catch ex As Exception
                            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBrak kategorii " & zap(3).ToString.Trim & ", nie ustawie jej na zapisie!", False, "", False, False)
                        End Try
                    End If
                    If Not IsDBNull(zap(4)) AndAlso Not (zap(4).ToString.Trim = "") Then
                        rElement.KatOpis = CType(zap(4), System.String)
                    End If
                    ' Only the first matching row is applied.
                    Exit For
                End If
            Next
        End If


    End Sub

End Class
