Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' One company in the form's company list (TSCB_Wielofirmowosc): shown by its name, with its
    ''' database in value.
    ''' </summary>
    Public Class JK_Firma_Element

        ''' <summary>The company's database (CDN.Bazy.Baz_NazwaBazy).</summary>
        Public value As String
        ''' <summary>The company's name as Optima shows it (CDN.Bazy.Baz_Nazwa).</summary>
        Public Text As String

        Public Overrides Function ToString() As String
            Return Text
        End Function

    End Class

    ''' <summary>
    ''' Signing in to Optima and out again, and the list of Optima's companies on the form.
    ''' </summary>
    Public Module JK_Module_Optima

        ''' <summary>
        ''' Fills the form's company list (TSCB_Wielofirmowosc) with the companies Optima's
        ''' configuration database lists, and selects the current one (the one Ustal_Connection
        ''' opened).
        ''' </summary>
        Public Sub JK_OPT_Wielofirmowosc(ByVal pForm As Form, ByVal pParametr As Boolean)
            Dim lista As ToolStripComboBox = DirectCast(pForm, Form_Pusta).TSCB_Wielofirmowosc
            lista.Items.Clear()
            For Each wiersz As DataRow In Lista_Firm().Rows
                Dim firma As New JK_Firma_Element With {.Text = wiersz("baz_nazwa").ToString.Trim, .value = wiersz("baz_nazwabazy").ToString.Trim}
                lista.Items.Add(firma)
                If firma.value = __OPT_Aktualna_Baza Then lista.SelectedItem = firma
            Next
        End Sub

        ''' <summary>
        ''' Signs in to Optima through the given Application, as the operator from the settings
        ''' ("Operator", by default ADMIN, and "Haslo_Operatora"), to the company selected in the
        ''' company list. On success hands the Login back in pLogin and returns True; otherwise
        ''' shows why and returns False. The modules are Optima's to check; the stand-in has none.
        ''' </summary>
        Public Function JK_CDN_Logowanie_OPT(ByVal pModuly As String, ByVal pTSCB_Wielofirmowosc As ToolStripComboBox,
                                             ByVal pApplication As CDNBase.Application, ByRef pLogin As Object,
                                             ByVal pParametr1 As Boolean, ByVal pParametr2 As Object, ByVal pParametr3 As Boolean) As Boolean
            Dim firma As String = If(pTSCB_Wielofirmowosc.SelectedItem IsNot Nothing, pTSCB_Wielofirmowosc.SelectedItem.ToString, pTSCB_Wielofirmowosc.Text).Trim
            Dim operator_OPT As String = JK_Rejestry.Rejestr_Odczytaj("Operator").Trim
            If operator_OPT = "" Then operator_OPT = "ADMIN"
            Dim haslo As String = JK_Rejestry.Rejestr_Odczytaj("Haslo_Operatora")

            Try
                If firma = "" Then Throw New Exception("Nie wybrano firmy.")

                pLogin = pApplication.Login(operator_OPT, haslo, firma)
                Return True
            Catch ex As Exception
                Call JK_Komunikat(JK_Funkcje_Graficzne._Tlo._komunikat_czerwone, JK_Funkcje_Graficzne._Ikona._error, "Logowanie do Optimy",
                                  "Nie udało się zalogować do firmy " & firma & " jako operator " & operator_OPT & "||" & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Signs out. The library keeps no sign-in of its own, and the stand-in's Login holds no
        ''' session on the server, so there is nothing to release.
        ''' </summary>
        Public Sub Wylogowanie(Optional ByVal pLogin As Object = Nothing, Optional ByVal pParametr As Boolean = False)
        End Sub

    End Module

End Namespace
