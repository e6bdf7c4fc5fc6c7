' Drives the account and area edit form, the area tree control in report mode and the default
' extra-info dialog as a user would, against a freshly truncated test database. Each test builds
' its rows with the Db helpers and DBLayerKonto, shows the form, then clicks buttons or raises
' protected event methods through Ausloesen. Every message box is answered by an Antworten
' instance, whose queued answers must match the order in which the boxes appear. Each test checks
' the grid or tree, the stored rows, and finally the collected message texts.
Imports System.IO
Imports System.Windows.Forms
Imports ISH.XMLStructure

Public Class FormTests

    Private Shared Function BereichUid(ds As ISHDataSource, name As String) As String
        ' The null-conditional index gives Nothing instead of an exception when no area has that
        ' name.
        Return ds.GetFirstRow("select KONTO_BEREICH_UID from T_FM_KONTEN_BEREICH where KONTO_BEREICH_NAME = '" & name & "'")?(0).ToString
    End Function

    ''' <summary>Wurzel with Nord (and its Nord-Ost) and Süd; account 100 is assigned to Nord-Ost.</summary>
    Private Shared Function Bereichsbaum() As ISHDataSource
        ' The order matters: each parent must exist before BereichUid can find its uid for the
        ' child, so Nord is inserted before Nord-Ost. Wurzel is inserted without a parent and so
        ' becomes the only root.
        Dim ds = Db.Fresh()
        Db.Insert(ds, "T_FM_KONTEN_BEREICH", "KONTO_BEREICH_NAME", "Wurzel")
        DBLayerKonto.InsertNeuenBereich(ds, "Nord", BereichUid(ds, "Wurzel"))
        DBLayerKonto.InsertNeuenBereich(ds, "Süd", BereichUid(ds, "Wurzel"))
        DBLayerKonto.InsertNeuenBereich(ds, "Nord-Ost", BereichUid(ds, "Nord"))
        DBLayerKonto.InsertKonto(ds, "100")
        ' Row 0 is account 100, because at this point it is the only account.
        DBLayerKonto.InsertKontoBereichZuweisung(ds, DBLayerKonto.GetKontoAlle(ds).Rows(0)("KONTO_UID").ToString, BereichUid(ds, "Nord-Ost"))
        Return ds
    End Function

    Private Shared Function Knoten(trv As TreeView, text As String) As FmsNode
        ' Single throws unless exactly one node anywhere in the tree has this text, so the test
        ' trees keep their area names unique.
        Return Alle(trv.Nodes).Single(Function(n) n.Text = text)
    End Function

    Private Shared Function Alle(nodes As TreeNodeCollection) As List(Of FmsNode)
        Dim result As New List(Of FmsNode)
        ' Depth-first, with each node added before its children, so the list covers every level of
        ' the tree.
        For Each n As FmsNode In nodes
            result.Add(n)
            result.AddRange(Alle(n.Nodes))
        Next
        Return result
    End Function

    Private Shared Function Menue(trv As TreeView, name As String) As ToolStripItem
        ' Looks the item up by its Name key and returns Nothing if the menu has no such item.
        Return trv.ContextMenuStrip.Items(name)
    End Function

    <Fact>
    Public Sub KontenAnlegenAendernLoeschenUndSchliessen()
        Dim ds = Bereichsbaum()
        DBLayerKonto.InsertKonto(ds, "200")
        ' The nine answers go to the boxes in this order: add 300, save, add 400, save, the delete
        ' question (Yes), the delete success, the save error, then the close question twice (No,
        ' then Yes). The empty add at the start opens no box.
        Using f As New FBereichEdit(ds), a As New Antworten(DialogResult.OK, DialogResult.OK, DialogResult.OK, DialogResult.OK, DialogResult.Yes, DialogResult.OK, DialogResult.OK, DialogResult.No, DialogResult.Yes)
            f.Show()
            Dim grid = Finde(Of DataGridView)(f, "dgKontodaten")
            Assert.Equal({"colkonto", "colkontoName", "colkontoZuw", "colDelete"}, grid.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.Name))
            Assert.Equal({"100", "200"}, grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("colkonto").Value.ToString))
            ' Account 100 has its one assignment to Nord-Ost from Bereichsbaum; account 200 has
            ' none.
            Assert.Equal({"1", "0"}, grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("colkontoZuw").Value.ToString))

            ' An empty box adds nothing; a number adds an account.
            Finde(Of Button)(f, "cmdKontoAdd").PerformClick()
            Assert.Equal(2, grid.Rows.Count)
            Finde(Of TextBox)(f, "tbKontoAdd").Text = "300"
            Finde(Of Button)(f, "cmdKontoAdd").PerformClick()
            Assert.Equal({"100", "200", "300"}, grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("colkonto").Value.ToString))

            ' Only the edited row is written.
            ds.ExcecuteNonQuery("update T_FM_KONTEN set KONTO_NAME = 'anderswo' where KONTO_NR = '300'")
            Eingeben(grid, 1, "colkontoName", "Heizung")
            Assert.True(Finde(Of Button)(f, "cmdSave").Enabled)
            Finde(Of Button)(f, "cmdSave").PerformClick()
            Assert.False(Finde(Of Button)(f, "cmdSave").Enabled)
            Assert.Equal({"100", "Heizung", "anderswo"}, ds.RunQuery("select KONTO_NAME from T_FM_KONTEN order by KONTO_NR").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))

            ' An edit made before adding an account is still saved afterwards.
            Eingeben(grid, 2, "colkontoName", "Lüftung")
            Finde(Of TextBox)(f, "tbKontoAdd").Text = "400"
            Finde(Of Button)(f, "cmdKontoAdd").PerformClick()
            Finde(Of Button)(f, "cmdSave").PerformClick()
            Assert.Equal({"100", "Heizung", "Lüftung", "400"}, ds.RunQuery("select KONTO_NAME from T_FM_KONTEN order by KONTO_NR").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))

            ' Deleting asks, then the account and its assignments go.
            Ausloesen(grid, "OnCellClick", New DataGridViewCellEventArgs(grid.Columns("colDelete").Index, 0))
            Assert.Equal({"200", "300", "400"}, ds.RunQuery("select KONTO_NR from T_FM_KONTEN order by KONTO_NR").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
            Assert.Equal(0, ds.RunQuery("select * from T_FM_KONTEN_BEREICH_ASSIGN").Rows.Count)
            Assert.Equal(3, grid.Rows.Count)

            ' A save that fails says so and keeps the edit pending.
            Eingeben(grid, 0, "colkontoName", New String("x"c, 300))
            Finde(Of Button)(f, "cmdSave").PerformClick()
            Assert.True(Finde(Of Button)(f, "cmdSave").Enabled)

            ' Closing with unsaved edits asks: No keeps the form open, Yes closes it.
            Eingeben(grid, 0, "colkontoName", "ungespeichert")
            Finde(Of Button)(f, "cmdClose").PerformClick()
            Assert.True(f.Visible)
            Finde(Of Button)(f, "cmdClose").PerformClick()
            Assert.False(f.Visible)
            Assert.Equal({"Anlegen des Konto erfolgreich.", "Speichern erfolgreich", "Anlegen des Konto erfolgreich.", "Speichern erfolgreich", "Wollen Sie das Konto wirklich entfernen?", "Das Löschen des Kontos war erfolgreich.", "Fehler beim Speichern"}, a.Texte.Take(7))
            Assert.Equal(9, a.Texte.Count)
            ' Account 200 is now the first row and keeps "Heizung": neither the failed name nor
            ' "ungespeichert" was stored.
            Assert.Equal("Heizung", ds.RunQuery("select KONTO_NAME from T_FM_KONTEN order by KONTO_NR").Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub BereicheVerwalten()
        Dim ds = Bereichsbaum()
        ' Three answers: the empty-text message, the move question (Yes) and the delete question
        ' (Yes).
        Using f As New FBereichEdit(ds), a As New Antworten(DialogResult.OK, DialogResult.Yes, DialogResult.Yes)
            f.Show()
            Dim tab = Finde(Of TabPage)(f, "tabBereich")
            Dim trv = Finde(Of TreeView)(tab, "trvBereiche")
            Assert.Equal({"Wurzel"}, trv.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal({"Nord", "Süd"}, trv.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal({"Nord-Ost"}, Knoten(trv, "Nord").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.False(trv.CheckBoxes)

            ' A new area goes under the selected node; an empty text gives the message.
            trv.SelectedNode = Knoten(trv, "Süd")
            ' The new area's name is read from this text box inside the context menu. The first
            ' click below, with the box still empty, gives the "Bitte geben Sie einen Text ein."
            ' message.
            Dim eingabe = DirectCast(Menue(trv, "cmstbAddBereich"), ToolStripTextBox)
            Menue(trv, "cmnuBereichAdd").PerformClick()
            eingabe.Text = "Süd-West"
            Menue(trv, "cmnuBereichAdd").PerformClick()
            Assert.Equal(BereichUid(ds, "Süd"), ds.GetFirstRow("select KONTO_BEREICH_PARENT_UID from T_FM_KONTEN_BEREICH where KONTO_BEREICH_NAME = 'Süd-West'")(0).ToString)
            Assert.Equal("Süd-West", trv.SelectedNode.Text)
            Assert.Same(Knoten(trv, "Süd"), trv.SelectedNode.Parent)

            ' Moving by drag and drop stores the new parent.
            Dim verschoben = Knoten(trv, "Süd-West")
            trv.SelectedNode = Knoten(trv, "Nord-Ost")
            ' The data object carries the dragged node under the format name the tree reads. The
            ' test selects Nord-Ost beforehand and expects it to become the new parent, both in
            ' the tree and in KONTO_BEREICH_PARENT_UID.
            Ausloesen(trv, "OnDragDrop", New DragEventArgs(New DataObject("Rechnungsverwaltung.Core.FmsNode", verschoben), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move))
            Assert.Same(Knoten(trv, "Nord-Ost"), verschoben.Parent)
            Assert.Equal(BereichUid(ds, "Nord-Ost"), ds.GetFirstRow("select KONTO_BEREICH_PARENT_UID from T_FM_KONTEN_BEREICH where KONTO_BEREICH_NAME = 'Süd-West'")(0).ToString)

            ' Deleting an area takes its subtree and their assignments.
            trv.SelectedNode = Knoten(trv, "Nord")
            ' Nord's subtree is Nord-Ost and, after the move above, Süd-West. All three rows go,
            ' along with account 100's assignment to Nord-Ost.
            Menue(trv, "cmnuBereichDel").PerformClick()
            Assert.Equal({"Süd", "Wurzel"}, ds.RunQuery("select KONTO_BEREICH_NAME from T_FM_KONTEN_BEREICH order by 1").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
            Assert.Equal(0, ds.RunQuery("select * from T_FM_KONTEN_BEREICH_ASSIGN").Rows.Count)
            Assert.Equal({"Süd"}, trv.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal({"Bitte geben Sie einen Text ein.", "Wollen Sie den Bereich wirklich verschieben? "}, a.Texte.Take(2))
            Assert.Equal(3, a.Texte.Count)
        End Using
    End Sub

    <Fact>
    Public Sub BereicheEinemKontoZuweisen()
        Dim ds = Bereichsbaum()
        DBLayerKonto.InsertKonto(ds, "200")
        Dim konto200 = ds.GetFirstRow("select KONTO_UID from T_FM_KONTEN where KONTO_NR = '200'")(0).ToString
        DBLayerKonto.InsertKontoBereichZuweisung(ds, konto200, BereichUid(ds, "Süd"))
        ' No answers are queued, so any message box would be recorded as "(unerwartet)" and fail
        ' the Assert.Empty at the end.
        Using f As New FBereichEdit(ds), a As New Antworten()
            f.Show()
            ' Lets the events queued by Show run before the ticks are read.
            Warten()
            ' Searching only within Panel2 finds the tree that has check boxes, since Finde
            ' requires exactly one match beneath the parent it is given.
            Dim trv = Finde(Of TreeView)(Finde(Of Panel)(f, "Panel2"), "trvBereiche")
            Assert.True(trv.CheckBoxes)
            ' Account 100 in row 0 is selected at first, so its Nord-Ost assignment is the only
            ' tick.
            Assert.Equal({"Nord-Ost"}, Alle(trv.Nodes).Where(Function(n) n.Checked).Select(Function(n) n.Text))

            ' Choosing the other account ticks its areas.
            Dim grid = Finde(Of DataGridView)(f, "dgKontodaten")
            ' Cell (0, 1) selects account 200, whose only area is Süd.
            Ausloesen(grid, "OnCellClick", New DataGridViewCellEventArgs(0, 1))
            Assert.Equal({"Süd"}, Alle(trv.Nodes).Where(Function(n) n.Checked).Select(Function(n) n.Text))

            ' A click on a check box stores the new tick; Windows reports the click on the node
            ' before the tick changes.
            For Each name In {"Nord", "Süd"}
                ' Nord goes from unticked to ticked and Süd from ticked to unticked. This leaves
                ' account 200 assigned to Nord alone.
                Dim n = Knoten(trv, name)
                Ausloesen(trv, "OnNodeMouseClick", New TreeNodeMouseClickEventArgs(n, MouseButtons.Left, 1, n.Bounds.X + 2, n.Bounds.Y + 2))
                n.Checked = Not n.Checked
                Ausloesen(trv, "OnAfterCheck", New TreeViewEventArgs(n, TreeViewAction.ByMouse))
            Next
            Assert.Equal({BereichUid(ds, "Nord")}, DBLayerKonto.GetKontoBereicheZuweisungen(ds, konto200).Rows.Cast(Of DataRow).Select(Function(r) r("KONTO_BEREICH_UID").ToString))

            ' Reloading keeps the account's ticks.
            Menue(trv, "BaumNeuladenToolStripMenuItem").PerformClick()
            Assert.Equal({"Nord"}, Alle(trv.Nodes).Where(Function(n) n.Checked).Select(Function(n) n.Text))
            Assert.Equal(4, Alle(trv.Nodes).Count)
            Assert.True(Alle(trv.Nodes).All(Function(n) n.IsExpanded OrElse n.Nodes.Count = 0))
            Assert.Empty(a.Texte)
        End Using
    End Sub

    <Fact>
    Public Sub BerichtUeberDieUnterbereiche()
        Dim ds = Bereichsbaum()
        Dim konto = DBLayerKonto.GetKontoAlle(ds).Rows(0)("KONTO_UID").ToString
        DBLayerKonto.InsertKontoBereichZuweisung(ds, konto, BereichUid(ds, "Nord"))
        ' Account 100 is now assigned to both Nord and Nord-Ost, and it has an invoice R-77 of
        ' type 2.
        Db.Rechnung(ds, "Konto_UID", konto, "RechnungsNr", "R-77", "Nettobetrag", 250.0, "Rechnungstyp", 2)
        ' One second back, so the export written by this test passes the time filter. Single fails
        ' if no recent Export_*.csv or more than one is found.
        Dim seit = Date.Now.AddSeconds(-1)
        ' Bericht mode hides the add item and shows the report item, as the next two asserts
        ' check.
        Using f As New Form, tree As New ucTreeViewBereiche(ds, EnumModus.Bericht), a As New Antworten()
            f.Controls.Add(tree)
            f.Show()
            Dim trv = Finde(Of TreeView)(tree, "trvBereiche")
            Assert.False(Menue(trv, "cmnuBereichAdd").Available)
            Assert.True(Menue(trv, "BerichtToolStripMenuItem").Available)
            ' With the root selected, the report should name its children Nord and Süd, but not
            ' the grandchild Nord-Ost, in three lines in all.
            trv.SelectedNode = trv.Nodes(0)
            Menue(trv, "BerichtToolStripMenuItem").PerformClick()
            Dim datei = New DirectoryInfo(Path.GetTempPath).GetFiles("Export_*.csv").Where(Function(d) d.LastWriteTime >= seit).Single
            Dim zeilen = File.ReadAllLines(datei.FullName)
            Assert.Equal(3, zeilen.Length)
            Assert.Contains(zeilen, Function(z) z.Contains("Nord;") AndAlso z.Contains("100") AndAlso z.Contains("R-77") AndAlso z.Contains("Rechnung"))
            Assert.Contains(zeilen, Function(z) z.Contains(";Süd;"))
            Assert.DoesNotContain(zeilen, Function(z) z.Contains("Nord-Ost"))
            ' Removes the export from the temp folder.
            datei.Delete()
        End Using
    End Sub
End Class

Public Class ZusatzInfoDefaultConfigTests

    Private Shared Function Infos(ds As ISHDataSource, typ As Integer) As IEnumerable(Of String)
        ' Yields the Info texts of one invoice type, in the row order the data layer returns; the
        ' asserts expect it to follow Sort.
        Return DBLayer.GetRechnungZusatzinfoDefault(ds, typ).Rows.Cast(Of DataRow).Select(Function(r) r("Info").ToString)
    End Function

    <Fact>
    Public Sub StandardwerteBearbeiten()
        Dim ds = Db.Fresh()
        Db.Insert(ds, "T_RV_ZUSATINFO_DEFAULT", "RechnungstypId", 1, "Info", "Abnahme", "Sort", 1)
        Db.Insert(ds, "T_RV_ZUSATINFO_DEFAULT", "RechnungstypId", 2, "Info", "Prüfung", "Sort", 1)
        Db.Insert(ds, "T_RV_ZUSATINFO_DEFAULT", "RechnungstypId", 2, "Info", "Freigabe", "Sort", 2)
        ' The dialog opens on type 2. Seven answers are queued. The text index is fixed for three
        ' of them: 0 is the empty-Info warning, 2 is the delete question (Yes) and 4 is the
        ' unsaved-changes question on the type switch (No). The closing question is answered Yes.
        Using f As New dZusatzInfoDefaultConfig(ds, DBLayer.GetAlleRechnungstypen(ds).Table, 2),
              a As New Antworten(DialogResult.OK, DialogResult.OK, DialogResult.Yes, DialogResult.OK, DialogResult.No, DialogResult.Yes, DialogResult.OK)
            f.Show()
            Dim typ = Finde(Of ComboBox)(f, "cmbRechnungsType")
            Dim grid = Finde(Of DataGridView)(f, "dgvDefaultInfo")
            Assert.Equal(2, CInt(typ.SelectedValue))
            Assert.Equal({"Prüfung", "Freigabe"}, grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells("colInfo").Value.ToString))

            ' A new row with an empty Info is refused; once filled in it is saved for this type.
            Finde(Of Button)(f, "bAddDefault").PerformClick()
            ' The save is refused while the new row's Info is empty, so type 2 still has its two
            ' stored rows.
            Finde(Of Button)(f, "bSave").PerformClick()
            Assert.Equal(2, Infos(ds, 2).Count)
            ' Row 2 is the added row, after Prüfung and Freigabe.
            Eingeben(grid, 2, "colInfo", "Rechnung geprüft")
            Finde(Of Button)(f, "bSave").PerformClick()
            Assert.Equal({"Prüfung", "Freigabe", "Rechnung geprüft"}, Infos(ds, 2))

            ' The delete column removes a row after the question; editing another is kept too.
            Ausloesen(grid, "OnCellContentClick", New DataGridViewCellEventArgs(grid.Columns("colDelete").Index, 1))
            Eingeben(grid, 0, "colInfo", "Vorprüfung")
            Finde(Of Button)(f, "bSave").PerformClick()
            Assert.Equal({"Vorprüfung", "Rechnung geprüft"}, Infos(ds, 2))

            ' Switching the type with unsaved changes asks: No drops them.
            Eingeben(grid, 0, "colInfo", "verworfen")
            ' Setting SelectedValue triggers the switch. Answering No discards "verworfen", so
            ' type 2 keeps "Vorprüfung".
            typ.SelectedValue = 1
            Assert.Equal({"Abnahme"}, grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells("colInfo").Value.ToString))
            Assert.Equal({"Vorprüfung", "Rechnung geprüft"}, Infos(ds, 2))

            ' Closing with unsaved changes asks: Yes saves them.
            Eingeben(grid, 0, "colInfo", "Endabnahme")
            ' Closing with the edit pending asks, and Yes stores "Endabnahme" for type 1 in place
            ' of "Abnahme".
            Finde(Of Button)(f, "OK_Button").PerformClick()
            Assert.Equal({"Endabnahme"}, Infos(ds, 1))
            Assert.False(f.Visible)
            ' Zero open answers means every queued answer was used by a message box.
            Assert.Equal(0, a.Offen)
            Assert.Equal(7, a.Texte.Count)
            Assert.StartsWith("Bitte füllen Sie die Spalte Information aus.", a.Texte(0))
            Assert.Equal("Sind Sie sicher das Sie diesen Eintrag löschen möchten?", a.Texte(2))
            Assert.StartsWith("Die Änderungen wurden noch nicht gespeichert!", a.Texte(4))
        End Using
    End Sub
End Class
