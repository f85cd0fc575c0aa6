Namespace JK_Bibliotekax_4

    ''' <summary>
    ''' The log of a job (an import), in its own window (Form_Status) over the program's main form:
    ''' a tree of steps with their status, and the list of every line the job wrote. The window
    ''' shows itself when something is written and stays open after the job, so it can be read.
    ''' </summary>
    Public Module Module_Form_Status

        Private _Okno As Form_Status

        ''' <summary>
        ''' Writes a line to the log. Its prefix sets its look: #P plain, #C red (an error), #S green
        ''' (a success); a line with no prefix is a bold heading. "|" and line breaks in the text
        ''' start new lines. The arguments named pRezerwa are not used: the program always passes
        ''' False or "".
        ''' </summary>
        Public Sub Form_Status_Dodaj_Opis(ByVal pOpis As String, Optional ByVal pRezerwa1 As Boolean = False,
                                          Optional ByVal pRezerwa2 As String = "", Optional ByVal pRezerwa3 As Boolean = False,
                                          Optional ByVal pRezerwa4 As Boolean = False)
            Dim okno As Form_Status = Okno_Pokaz()
            Dim tekst As String = If(pOpis, "")
            Dim kolor As Color = Color.Black
            Dim pogrubiony As Boolean = False
            Select Case If(tekst.Length >= 2, tekst.Substring(0, 2), "")
                Case "#P" : tekst = tekst.Substring(2)
                Case "#C" : tekst = tekst.Substring(2) : kolor = Color.Firebrick
                Case "#S" : tekst = tekst.Substring(2) : kolor = Color.ForestGreen
                Case Else : kolor = Color.Navy : pogrubiony = True
            End Select

            For Each linia In Linie(tekst)
                Dim wiersz As ListViewItem = okno.LV_Opis.Items.Add(linia)
                wiersz.ForeColor = kolor
                If pogrubiony Then wiersz.Font = okno.Czcionka_Pogrubiona
                wiersz.EnsureVisible()
            Next
            okno.Opis_Zmieniony()
        End Sub

        ''' <summary>
        ''' Adds a step to the tree, last among its siblings. pPoziom places it (see _TN_Poziom);
        ''' pStatus colours its text, pObraz is its image, pTlo its background. pPoziom_Zaznacz
        ''' selects the step, or its parent on that level; _Tnp_Brak selects nothing. "|" and line
        ''' breaks in the text read as " | " (the whole text is the step's tooltip). pRezerwa1 (-1)
        ''' and pRezerwa2 (False) are not used.
        ''' </summary>
        Public Sub Form_StatusTree_Opis_AddNew(ByVal pStatus As _TN_Status, ByVal pTekst As String, ByVal pPoziom As _TN_Poziom,
                                               ByVal pRezerwa1 As Integer, ByVal pObraz As _TN_Image, ByVal pRezerwa2 As Boolean,
                                               ByVal pTlo As _Tlo, ByVal pPoziom_Zaznacz As _TN_Poziom)
            Dim okno As Form_Status = Okno_Pokaz()
            Dim rodzic As TreeNode
            If pPoziom = _TN_Poziom._Tnp_Podrzedny Then
                rodzic = If(okno.TV_Status.Nodes.Count = 0, Nothing, okno.TV_Status.Nodes(okno.TV_Status.Nodes.Count - 1))
            Else
                rodzic = Rodzic_Poziomu(okno.TV_Status, pPoziom)
            End If
            Dim wezel As New TreeNode With {.Tag = pPoziom}
            If rodzic Is Nothing Then okno.TV_Status.Nodes.Add(wezel) Else rodzic.Nodes.Add(wezel)
            Wezel_Ustaw(okno, wezel, pStatus, pTekst, pObraz, pTlo)
            wezel.EnsureVisible()

            If pPoziom_Zaznacz <> _TN_Poziom._Tnp_Brak Then
                Dim zaznacz As TreeNode = wezel
                While zaznacz.Parent IsNot Nothing AndAlso CType(zaznacz.Tag, _TN_Poziom) <> pPoziom_Zaznacz
                    zaznacz = zaznacz.Parent
                End While
                okno.TV_Status.SelectedNode = zaznacz
            End If
        End Sub

        ''' <summary>
        ''' Changes the step that a new step of pPoziom would go under (for Poziom_1, the last top
        ''' step): its status, text (Nothing keeps it), image and background. pRezerwa1 (-1) and
        ''' pRezerwa2 (False) are not used.
        ''' </summary>
        Public Sub Form_StatusTree_Opis_Zmien(ByVal pStatus As _TN_Status, ByVal pTekst As String, ByVal pPoziom As _TN_Poziom,
                                              ByVal pRezerwa1 As Integer, ByVal pObraz As _TN_Image, ByVal pRezerwa2 As Boolean,
                                              ByVal pTlo As _Tlo)
            Dim okno As Form_Status = Okno_Pokaz()
            Dim wezly As TreeNodeCollection = okno.TV_Status.Nodes
            Dim wezel As TreeNode = Rodzic_Poziomu(okno.TV_Status, pPoziom)
            If wezel Is Nothing Then
                If wezly.Count = 0 Then Exit Sub
                wezel = wezly(wezly.Count - 1)
            End If
            Wezel_Ustaw(okno, wezel, pStatus, If(pTekst, wezel.ToolTipText), pObraz, pTlo)
        End Sub

        ''' <summary>
        ''' Clears the log (tree and lines) before a new job and hides its window until something is
        ''' written again, with the lines shown.
        ''' </summary>
        Public Sub Form_Status_Kasuj_Poprzedne_Statusy()
            If _Okno Is Nothing OrElse _Okno.IsDisposed Then Exit Sub
            _Okno.TV_Status.Nodes.Clear()
            _Okno.LV_Opis.Items.Clear()
            _Okno.Pokaz_Opis(True)
            _Okno.Hide()
        End Sub

        ''' <summary>
        ''' Hides the list of lines so the tree of steps fills the window, at the start of an import;
        ''' the window's "Pokaż opis" button shows them again. An ESC pressed before this does not
        ''' count as stopping the import.
        ''' </summary>
        Public Sub Form_Status_Opis_Ukryj_Liste()
            Okno_Pokaz().Pokaz_Opis(False)
            JK_ESC_Zanotuj(False)
        End Sub

        ' The window, made on first use and shown over the program's main form.
        Private Function Okno_Pokaz() As Form_Status
            If _Okno Is Nothing OrElse _Okno.IsDisposed Then _Okno = New Form_Status
            If Not _Okno.Visible Then
                Dim glowne As Form = Application.OpenForms.OfType(Of Form_Pusta).FirstOrDefault()
                If glowne IsNot Nothing Then _Okno.Location = JK_Srodek(_Okno, glowne)
                _Okno.Show(glowne)
            End If
            Return _Okno
        End Function

        ' The lines of a text in which "|" and line breaks start a new line.
        Private Function Linie(ByVal pTekst As String) As String()
            Return pTekst.Replace(vbCrLf, vbLf).Replace("|", vbLf).Split(CChar(vbLf))
        End Function

        ' Going down the last steps, the last one of a depth smaller than pPoziom.
        Private Function Rodzic_Poziomu(ByVal pTree As TreeView, ByVal pPoziom As _TN_Poziom) As TreeNode
            Dim rodzic As TreeNode = Nothing
            Dim wezly As TreeNodeCollection = pTree.Nodes
            While wezly.Count > 0 AndAlso CType(wezly(wezly.Count - 1).Tag, _TN_Poziom) < pPoziom
                rodzic = wezly(wezly.Count - 1)
                wezly = rodzic.Nodes
            End While
            Return rodzic
        End Function

        Private Sub Wezel_Ustaw(ByVal pOkno As Form_Status, ByVal pWezel As TreeNode, ByVal pStatus As _TN_Status, ByVal pTekst As String,
                                ByVal pObraz As _TN_Image, ByVal pTlo As _Tlo)
            Dim tekst As String = If(pTekst, "")
            pWezel.ToolTipText = tekst
            pWezel.Text = String.Join(" | ", Linie(tekst).Where(Function(l) l <> ""))
            pWezel.ImageKey = pOkno.Klucz_Obrazu(pObraz)
            pWezel.SelectedImageKey = pWezel.ImageKey
            pWezel.BackColor = JK_Kolor_Tla(pTlo)
            Select Case pStatus
                Case _TN_Status.Error : pWezel.ForeColor = Color.Firebrick
                Case _TN_Status.Ostrzezenie : pWezel.ForeColor = Color.DarkOrange
                Case _TN_Status._Tns_Opis : pWezel.ForeColor = Color.DimGray
                Case Else : pWezel.ForeColor = Color.Black
            End Select
        End Sub

    End Module

    ''' <summary>
    ''' The log window: the tree of steps (TV_Status) over the list of lines (LV_Opis), which the
    ''' "Pokaż opis" button shows and hides. Closing it only hides it, keeping the log.
    ''' </summary>
    Public Class Form_Status
        Inherits Form

        Public ReadOnly TV_Status As New TreeView
        Public ReadOnly LV_Opis As New ListView
        Private ReadOnly SC As New SplitContainer
        Private ReadOnly TSB_Opis As New ToolStripButton
        Friend ReadOnly Czcionka_Pogrubiona As New Font(DefaultFont, FontStyle.Bold)

        Public Sub New()
            Name = "Form_Status"
            Text = "Przebieg operacji"
            Size = New Size(760, 480)
            StartPosition = FormStartPosition.Manual
            ShowInTaskbar = False
            KeyPreview = True

            TV_Status.Dock = DockStyle.Fill
            TV_Status.ImageList = New ImageList With {.ColorDepth = ColorDepth.Depth32Bit}
            TV_Status.ShowNodeToolTips = True
            LV_Opis.Dock = DockStyle.Fill
            LV_Opis.View = View.Details
            LV_Opis.HeaderStyle = ColumnHeaderStyle.None
            LV_Opis.FullRowSelect = True
            LV_Opis.Columns.Add("Opis", 2000)

            SC.Dock = DockStyle.Fill
            SC.Orientation = Orientation.Horizontal
            SC.Panel1.Controls.Add(TV_Status)
            SC.Panel2.Controls.Add(LV_Opis)
            Dim pasek As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden}
            TSB_Opis.DisplayStyle = ToolStripItemDisplayStyle.Text
            AddHandler TSB_Opis.Click, Sub() Pokaz_Opis(SC.Panel2Collapsed)
            pasek.Items.Add(TSB_Opis)
            Controls.Add(SC)
            Controls.Add(pasek)
            Pokaz_Opis(True)
        End Sub

        ''' <summary>Shows or hides the list of lines.</summary>
        Public Sub Pokaz_Opis(ByVal pPokaz As Boolean)
            SC.Panel2Collapsed = Not pPokaz
            Opis_Zmieniony()
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            SC.SplitterDistance = SC.Height \ 2
        End Sub

        ' The button names the count of lines.
        Friend Sub Opis_Zmieniony()
            TSB_Opis.Text = If(SC.Panel2Collapsed, "Pokaż opis", "Ukryj opis") & " (wierszy: " & LV_Opis.Items.Count & ")"
        End Sub

        ' The image list key of an image, drawn on first use.
        Friend Function Klucz_Obrazu(ByVal pObraz As _TN_Image) As String
            Dim klucz As String = pObraz.ToString
            If Not TV_Status.ImageList.Images.ContainsKey(klucz) Then TV_Status.ImageList.Images.Add(klucz, JK_Obraz(pObraz))
            Return klucz
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then JK_ESC_Zanotuj()
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            MyBase.OnFormClosing(e)
            If e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Hide()
            End If
        End Sub

    End Class

End Namespace
