Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' The parameters screen: every parameter registered in MyApp_Par_Dodatkowe, by group, with
    ''' its current value to change (a list of the allowed values for a ComboBox parameter, else a
    ''' text box). Zapisz saves the values to the registry; Anuluj leaves them as they were.
    ''' </summary>
    Public Class Form_Parametry
        Inherits Form

        Public ReadOnly Button_Zapisz As New Button
        Public ReadOnly Button_Anuluj As New Button
        ''' <summary>The editor of each parameter, by its name.</summary>
        Public ReadOnly Edytory As New Dictionary(Of String, Control)

        Public Sub New()
            Name = "Form_Parametry"
            Text = "Parametry"
            Size = New Size(760, 600)
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent

            Dim tabela As New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .ColumnCount = 2, .Padding = New Padding(8)}
            tabela.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
            tabela.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))

            For Each grupa In MyApp_Par_Dodatkowe.Lista.Select(Function(p) p.Grupa).Distinct()
                Dim naglowek As New Label With {.Text = If(grupa = "", "Ogólne", grupa), .AutoSize = True,
                                                .Font = New Font(Font, FontStyle.Bold), .Margin = New Padding(3, 12, 3, 3)}
                tabela.Controls.Add(naglowek)
                tabela.SetColumnSpan(naglowek, 2)
                For Each p In MyApp_Par_Dodatkowe.Lista.Where(Function(x) x.Grupa = grupa)
                    tabela.Controls.Add(New Label With {.Text = p.Nazwa, .AutoSize = True, .MaximumSize = New Size(380, 0)})
                    Dim wartosc As String = Rejestr_Odczytaj(p.Nazwa, p.Wspolny)
                    Dim edytor As Control
                    If p.Typ = JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox Then
                        Dim lista As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                        lista.Items.AddRange(If(p.Wartosci, New String() {}))
                        lista.SelectedItem = wartosc
                        edytor = lista
                    Else
                        edytor = New TextBox With {.Text = wartosc}
                    End If
                    edytor.Name = p.Nazwa
                    edytor.Dock = DockStyle.Fill
                    tabela.Controls.Add(edytor)
                    Edytory.Add(p.Nazwa, edytor)
                Next
            Next

            Dim przyciski As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 40, .Padding = New Padding(4)}
            Button_Anuluj.Text = "Anuluj"
            Button_Anuluj.DialogResult = DialogResult.Cancel
            Button_Zapisz.Text = "Zapisz"
            Button_Zapisz.Size = Button_Anuluj.Size
            AddHandler Button_Zapisz.Click, AddressOf Zapisz
            przyciski.Controls.Add(Button_Anuluj)
            przyciski.Controls.Add(Button_Zapisz)
            AcceptButton = Button_Zapisz
            CancelButton = Button_Anuluj

            Controls.Add(tabela)
            Controls.Add(przyciski)
        End Sub

        ' Saves every value; a list with nothing chosen (its saved value is not allowed) is left as it was.
        Private Sub Zapisz(sender As Object, e As EventArgs)
            For Each p In MyApp_Par_Dodatkowe.Lista
                Dim edytor As Control = Edytory(p.Nazwa)
                If TypeOf edytor Is ComboBox AndAlso CType(edytor, ComboBox).SelectedIndex < 0 Then Continue For
                Rejestr_Zapisz(p.Nazwa, edytor.Text, p.Wspolny)
            Next
            DialogResult = DialogResult.OK
        End Sub

    End Class

End Namespace
