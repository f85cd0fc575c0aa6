Imports System.IO
Imports System.Reflection
Imports JK_Bibliotekax_4
Imports NUnit.Framework

''' <summary>
''' Drives Form1 as a user does: it clicks the buttons, answers the file dialogs with a test file
''' and the program's messages with their first button, and reads what the user would see or find
''' in the company database.
''' </summary>
Public Module Pomocnik

    Private Const Wszystkie_Pola As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>The texts of the messages shown since the last click.</summary>
    Public Komunikaty As New List(Of String)
    Private Pliki As New Queue(Of String)

    Public Function Dane(ByVal pPlik As String) As String
        Return Path.Combine(TestContext.CurrentContext.TestDirectory, "dane", pPlik)
    End Function

    ''' <summary>A member of the form that the test can't name directly (a control or a field).</summary>
    Public Function Pole(ByVal pObiekt As Object, ByVal pNazwa As String) As Object
        Dim typ As Type = pObiekt.GetType
        While typ IsNot Nothing
            Dim f As FieldInfo = typ.GetField(pNazwa, Wszystkie_Pola Or BindingFlags.DeclaredOnly)
            If f IsNot Nothing Then Return f.GetValue(pObiekt)
            ' A WithEvents control is a property.
            Dim w As PropertyInfo = typ.GetProperty(pNazwa, Wszystkie_Pola Or BindingFlags.DeclaredOnly)
            If w IsNot Nothing Then Return w.GetValue(pObiekt)
            typ = typ.BaseType
        End While
        Throw New MissingFieldException(pNazwa)
    End Function

    Public Sub Ustaw(ByVal pNazwa As String, ByVal pWartosc As String)
        JK_Rejestry.Rejestr_Zapisz(pNazwa, pWartosc, False)
    End Sub

    ''' <summary>Opens the main window as the program does and lets it finish loading.</summary>
    Public Function Otworz_Form1() As JK_ImportVAT_JPK.Form1
        Komunikaty.Clear()
        Dim t As Timer = Odpowiadaj_Start()
        Dim f As New JK_ImportVAT_JPK.Form1
        f.Show()
        Pompuj()
        t.Dispose()
        Return f
    End Function

    ''' <summary>Clicks a button of the form; a file dialog it opens is answered with pPlik.</summary>
    Public Sub Klik(ByVal pForm As Form, ByVal pPrzycisk As String, Optional ByVal pPlik As String = Nothing)
        If pPlik IsNot Nothing Then Pliki.Enqueue(pPlik)
        Komunikaty.Clear()
        Dim t As Timer = Odpowiadaj_Start()
        CType(Pole(pForm, pPrzycisk), Button).PerformClick()
        Pompuj()
        t.Dispose()
    End Sub

    Private Function Odpowiadaj_Start() As Timer
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, AddressOf Odpowiadaj
        t.Start()
        Return t
    End Function

    Public Sub Pompuj()
        For i As Integer = 1 To 10
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
    End Sub

    ' Answers an open file dialog with the next test file, and a message with its first button.
    Private Sub Odpowiadaj(ByVal sender As Object, ByVal e As EventArgs)
        For Each okno As Form In Application.OpenForms
            If okno.GetType.FullName = "System.Windows.Forms.CommonDialog+DialogForm" AndAlso okno.Visible Then
                Dim dialog As Object = Pole(okno, "owner")
                CType(Pole(dialog, "fileNameComboBox"), ComboBox).Text = Pliki.Dequeue
                CType(Pole(dialog, "openSaveButton"), Button).PerformClick()
                Exit For
            ElseIf TypeOf okno Is Form_Komunikat AndAlso okno.Visible Then
                Komunikaty.Add(CType(okno, Form_Komunikat).Label_Tekst.Text)
                CType(okno, Form_Komunikat).Przyciski(0).PerformClick()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Every line the import log holds.</summary>
    Public Function Log() As String
        Dim okno As Form_Status = Application.OpenForms.OfType(Of Form_Status).FirstOrDefault
        If okno Is Nothing Then Return ""
        Return String.Join(vbLf, okno.LV_Opis.Items.Cast(Of ListViewItem).Select(Function(w) w.Text))
    End Function

    ''' <summary>Recreates the stand-in database, as the README's commands do.</summary>
    Public Sub Odnow_Baze()
        Dim skrypt As String = Path.GetFullPath(Path.Combine(TestContext.CurrentContext.TestDirectory, "..", "..", "..", "..", "stubs", "baza", "baza.sh"))
        Using p As Process = Process.Start(New ProcessStartInfo("bash", """" & skrypt & """") With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.That(p.ExitCode, [Is].EqualTo(0), "baza.sh")
        End Using
        Npgsql.NpgsqlConnection.ClearAllPools()
    End Sub

    ''' <summary>The rows a query finds in the company database.</summary>
    Public Function Zapytanie(ByVal pSql As String) As DataTable
        Using polaczenie As New Npgsql.NpgsqlConnection("Host=localhost;Username=postgres;Password=postgres;Database=cdn_firma_demo")
            Dim tabela As New DataTable
            Using adapter As New Npgsql.NpgsqlDataAdapter(pSql, polaczenie)
                adapter.Fill(tabela)
            End Using
            Return tabela
        End Using
    End Function

End Module

''' <summary>A fixture whose tests open Form1 on a fresh stand-in database, the new reader chosen.</summary>
<Apartment(Threading.ApartmentState.STA)>
Public MustInherit Class Test_Form1

    Protected F As JK_ImportVAT_JPK.Form1

    <SetUp>
    Public Sub Przygotuj()
        Odnow_Baze()
        Ustaw("Czy używać nowego formatu importu", "Tak")
    End Sub

    <TearDown>
    Public Sub Zamknij()
        If F IsNot Nothing Then F.Close()
        F = Nothing
    End Sub

End Class
