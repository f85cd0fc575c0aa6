Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' The base of the program's main window: a top status strip (SS_Gorny) with the company list
    ''' (TSCB_Wielofirmowosc) and the button that opens the parameters screen (_Form_Opcje), and a
    ''' bottom status strip (SS_Dolny) with the status text (TSL_Status). ESC pressed in the window
    ''' is noted for Czy_Bylo_ESC.
    ''' </summary>
    Public Class Form_Pusta
        Inherits Form

        Public SS_Gorny As New StatusStrip
        Public SS_Dolny As New StatusStrip
        Public TSL_Status As New ToolStripStatusLabel
        ''' <summary>The companies: items with a late-bound value (the company database), shown by their name.</summary>
        Public TSCB_Wielofirmowosc As New ToolStripComboBox
        ''' <summary>Opens the parameters screen; it sits in SS_Gorny, which places it.</summary>
        Public WithEvents _Form_Opcje As New Button
        Private ReadOnly TSCH_Form_Opcje As ToolStripControlHost

        Public Sub New()
            KeyPreview = True

            SS_Gorny.Name = "SS_Gorny"
            SS_Gorny.Dock = DockStyle.Top
            SS_Gorny.SizingGrip = False
            TSCB_Wielofirmowosc.Name = "TSCB_Wielofirmowosc"
            TSCB_Wielofirmowosc.DropDownStyle = ComboBoxStyle.DropDownList
            TSCB_Wielofirmowosc.Size = New Size(260, 23)
            _Form_Opcje.Name = "_Form_Opcje"
            _Form_Opcje.Text = "Parametry"
            _Form_Opcje.AutoSize = True
            TSCH_Form_Opcje = New ToolStripControlHost(_Form_Opcje)
            SS_Gorny.Items.AddRange(New ToolStripItem() {New ToolStripStatusLabel("Firma:"), TSCB_Wielofirmowosc,
                                                         New ToolStripStatusLabel With {.Spring = True}, TSCH_Form_Opcje})

            SS_Dolny.Name = "SS_Dolny"
            SS_Dolny.Dock = DockStyle.Bottom
            SS_Dolny.MinimumSize = New Size(0, 22)
            TSL_Status.Name = "TSL_Status"
            TSL_Status.Spring = True
            TSL_Status.TextAlign = ContentAlignment.MiddleLeft
            SS_Dolny.Items.Add(TSL_Status)

            Controls.Add(SS_Gorny)
            Controls.Add(SS_Dolny)
        End Sub

        ' The strip lays out its items: a Location given to the button elsewhere is put back.
        Private Sub _Form_Opcje_LocationChanged(sender As Object, e As EventArgs) Handles _Form_Opcje.LocationChanged
            If TSCH_Form_Opcje IsNot Nothing AndAlso _Form_Opcje.Bounds <> TSCH_Form_Opcje.Bounds Then _Form_Opcje.Bounds = TSCH_Form_Opcje.Bounds
        End Sub

        Private Sub _Form_Opcje_Click(sender As Object, e As EventArgs) Handles _Form_Opcje.Click
            Using okno As New Form_Parametry
                okno.ShowDialog(Me)
            End Using
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then JK_ESC_Zanotuj()
            MyBase.OnKeyDown(e)
        End Sub

    End Class

End Namespace
