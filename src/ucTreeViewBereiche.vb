' A Windows Forms user control that shows a hierarchy of areas ("Bereiche") read through
' DBLayerKonto. The mode passed to the constructor sets how it behaves. Verwalten adds, deletes
' and moves areas by drag and drop. Zuweisen shows check boxes that store the areas assigned to
' the account set through KontoUID. Bericht exports a report for the selected area to Excel. The
' constructor builds the tree with LoadTree before KontoUID can be set, and LoadTreeZuweisungen
' reads the root as Nodes(0), so the tree must be loaded before any assignments are marked.
Imports System.ComponentModel
Imports ISH.XMLStructure
Imports ISH.LogHandler
Imports ISH.BLL


Public Class ucTreeViewBereiche
#Region "Constructor"
    ''' <summary>
    ''' Data source passed to every DBLayerKonto call and to the report query.
    ''' </summary>
    Private m_ds As ISHDataSource
    Private m_dt_TreeBereich As New DataTable
    ''' <summary>
    ''' Index of every loaded node by area ID, used to link children to parents and to find a parent
    ''' when deleting.
    ''' </summary>
    Private m_fmsNodesBereich As New Dictionary(Of Guid, FmsNode)
    ''' <summary>
    ''' Only this node is added to the TreeView; every other node appears only as one of its
    ''' descendants.
    ''' </summary>
    Private m_ParentNodeBereich As FmsNode
    ''' <summary>
    ''' Fixed at construction; decides which menu items show, whether dragging starts, whether check
    ''' boxes exist and whether AfterCheck writes.
    ''' </summary>
    Private m_EnumModus As EnumModus
    Private m_KontoUID As String
    ''' <summary>
    ''' Area IDs, as text, assigned to the current account, filled by LoadTreeZuweisungen and read
    ''' by MarkZugewieseneKnoten.
    ''' </summary>
    Private m_ListOfZugewieseneKnoten As New List(Of String)

    Property KontoUID As String
        Get
            Return m_KontoUID
        End Get
        Set(value As String)
            m_KontoUID = value
            ' Setting the account ticks its assignments at once; AfterCheck also reads this
            ' property as the account to write to.
            LoadTreeZuweisungen(m_KontoUID)
        End Set
    End Property
    Public Sub New(ByVal ds As ISHDataSource, tEnumModus As EnumModus)

        ' Dieser Aufruf ist für den Komponenten-Designer erforderlich.
        InitializeComponent()
        ' The data source must be stored before LoadTree, which queries it.
        Me.m_ds = ds
        Me.m_EnumModus = tEnumModus
        LoadTree()
        LoadBerechtigung()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


    ''' <summary>
    ''' Laden des Bereichsbaumes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadTree()
        Try
            ' Dictionary and view are emptied first because LoadTree also runs again after an
            ' insert and on reload.
            m_fmsNodesBereich.Clear()
            m_dt_TreeBereich.Columns.Clear()
            trvBereiche.Nodes.Clear()

            m_dt_TreeBereich.Columns.Add("ID")
            m_dt_TreeBereich.Columns.Add("PID")
            m_dt_TreeBereich.Columns.Add("Name")

            ' The table is replaced by the query result; the loop below reads its
            ' KONTO_BEREICH_UID and KONTO_BEREICH_PARENT_UID columns.
            m_dt_TreeBereich = DBLayerKonto.GetKontoBereiche(m_ds)
            Dim tParentBereich As Guid
            Dim tFMSNode As FmsNode

            For Each row As DataRow In m_dt_TreeBereich.Rows

                ' A null parent becomes Guid.Empty, which the second loop treats as the root
                ' marker.
                If IsDBNull(row("KONTO_BEREICH_PARENT_UID")) = True Then
                    tParentBereich = Guid.Empty
                Else
                    tParentBereich = row("KONTO_BEREICH_PARENT_UID")

                End If
                tFMSNode = New FmsNode(row("KONTO_BEREICH_UID"), tParentBereich, row)
                ' Dictionary.Add throws on a duplicate area ID; the Catch below then shows the
                ' error and the tree stays partly built.
                m_fmsNodesBereich.Add(tFMSNode.ID, tFMSNode)
            Next

            ' Linking runs only after every node exists, so a child row that comes before its
            ' parent row is still attached.
            For Each tNode As FmsNode In m_fmsNodesBereich.Values

                If tNode.PID = Guid.Empty Then
                    m_ParentNodeBereich = tNode
                End If
                ' A node whose parent ID is not a loaded area is attached nowhere and so never
                ' appears in the view.
                If m_fmsNodesBereich.ContainsKey(tNode.PID) = True Then
                    m_fmsNodesBereich(tNode.PID).Nodes.Add(tNode)
                End If
            Next

            ' With no root row, for example an empty table, the view stays empty.
            If m_ParentNodeBereich Is Nothing = False Then
                trvBereiche.Nodes.Add(m_ParentNodeBereich)
            End If
        Catch ex As Exception
            ShowError(GetType(ucTreeViewBereiche), "Fehler beim Laden des Baumes " & vbNewLine & ex.Message, ex)

        End Try

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Darstellung der Elemente nach Berechtigung
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadBerechtigung()
        Try
            ' Every optional item is hidden first and then only the current mode's items are
            ' shown; an unknown mode shows none.
            cmstbAddBereich.Visible = False
            cmnuBereichAdd.Visible = False
            ToolStripSeparator1.Visible = False
            cmnuBereichDel.Visible = False
            BaumNeuladenToolStripMenuItem.Visible = False
            BerichtToolStripMenuItem.Visible = False
            If m_EnumModus = EnumModus.Verwalten Then
                cmstbAddBereich.Visible = True
                cmnuBereichAdd.Visible = True
                ToolStripSeparator1.Visible = True
                cmnuBereichDel.Visible = True

            ElseIf m_EnumModus = EnumModus.Zuweisen Then

                BaumNeuladenToolStripMenuItem.Visible = True
                ' Check boxes exist only in assignment mode, the only mode in which AfterCheck
                ' writes.
                trvBereiche.CheckBoxes = True

            ElseIf m_EnumModus = EnumModus.Bericht Then
                BerichtToolStripMenuItem.Visible = True

            End If

        Catch ex As Exception
            ShowError(GetType(ucTreeViewBereiche), "Fehler beim Laden der Berechtigung " & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Drag and drop der Bereiche
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub trvBereiche_ItemDrag(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles trvBereiche.ItemDrag
        'Set the drag node and initiate the DragDrop
        If m_EnumModus = EnumModus.Verwalten Then
            ' Dragging starts only in manage mode; the dragged data is the node object itself.
            DoDragDrop(e.Item, DragDropEffects.Move)

        End If
    End Sub

    ''' <summary>
    ''' Drag and drop der Bereiche
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub trvBereiche_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles trvBereiche.DragEnter
        If e.Data.GetDataPresent("Rechnungsverwaltung.Core.FmsNode", True) Then
            ' Move is offered only when the data is available in this format; anything else is
            ' refused.
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Drag and drop der Bereiche
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub trvBereiche_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles trvBereiche.DragOver
        Dim treeViewer As System.Windows.Forms.TreeView
        Dim targetPoint As Point
        Dim targetNode As System.Windows.Forms.TreeNode
        Dim newNode As System.Windows.Forms.TreeNode
        Dim parentNode As System.Windows.Forms.TreeNode
        If e.Data.GetDataPresent("Rechnungsverwaltung.Core.FmsNode", True) Then
            treeViewer = DirectCast(sender, System.Windows.Forms.TreeView)
            ' Drag coordinates are screen coordinates and must be converted before hit testing.
            targetPoint = treeViewer.PointToClient(New Point(e.X, e.Y))
            ' Over empty space or a node of another type the effect set by DragEnter stays.
            If treeViewer.GetNodeAt(targetPoint) IsNot Nothing AndAlso treeViewer.GetNodeAt(targetPoint).GetType().Name = "FmsNode" Then
                targetNode = DirectCast(treeViewer.GetNodeAt(targetPoint), FmsNode)
                If treeViewer IsNot targetNode Then
                    ' Selection follows the hover target because DragDrop takes SelectedNode as
                    ' the drop target.
                    treeViewer.SelectedNode = targetNode
                    ' check if target is not the dragged node itself or a child of it
                    newNode = DirectCast(e.Data.GetData("Rechnungsverwaltung.Core.FmsNode"), FmsNode)

                    ' Walks from the target up to the root; meeting the dragged node means the
                    ' target is that node or one of its descendants. Example: dragging A over its
                    ' grandchild C visits C, B, A, finds A and refuses the drop.
                    While targetNode IsNot Nothing
                        If targetNode Is newNode Then
                            e.Effect = DragDropEffects.None
                            Return
                        End If
                        parentNode = targetNode.Parent
                        ' The root's Parent is Nothing, which ends the walk.
                        targetNode = DirectCast(parentNode, FmsNode)
                    End While

                End If
                e.Effect = DragDropEffects.Move
            Else
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drag and drop der Bereiche
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub trvBereiche_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles trvBereiche.DragDrop
        Dim treeViewer As System.Windows.Forms.TreeView
        Dim targetNode As System.Windows.Forms.TreeNode
        Dim newNode As System.Windows.Forms.TreeNode
        ' The user confirms before the data is inspected; No leaves the tree unchanged.
        If MsgBox("Wollen Sie den Bereich wirklich verschieben? ", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            If e.Data.GetDataPresent("Rechnungsverwaltung.Core.FmsNode", True) Then
                treeViewer = DirectCast(sender, System.Windows.Forms.TreeView)
                newNode = DirectCast(e.Data.GetData("Rechnungsverwaltung.Core.FmsNode"), TreeNode)
                targetNode = treeViewer.SelectedNode

                If targetNode.GetType().Name = "FmsNode" Then
                    ' The node leaves its old parent first, since a TreeNode can sit in only one
                    ' node collection.
                    newNode.Remove()
                    If targetNode Is Nothing Then
                        treeViewer.Nodes.Add(newNode)
                    Else
                        targetNode.Nodes.Add(newNode)
                        Dim TargetFMSNode As FmsNode = DirectCast(targetNode, FmsNode)
                        Dim SrcFMSNode As FmsNode = DirectCast(newNode, FmsNode)
                        Dim neueParentID As String = TargetFMSNode.ID.ToString
                        Dim neuesKindElement As String = SrcFMSNode.ID.ToString
                        ' Only the view and the database change; the node's PID property keeps its
                        ' old value until LoadTree rebuilds it.
                        DBLayerKonto.SetNewBereichParentID(m_ds, neueParentID, neuesKindElement)
                    End If
                    newNode.EnsureVisible()
                    treeViewer.SelectedNode = newNode
                Else
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Hinzufügen eines neuen Bereiches
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmnuBereichAdd_Click(sender As Object, e As EventArgs) Handles cmnuBereichAdd.Click
        Try
            If cmstbAddBereich.Text = String.Empty = False Then
                ' The new area becomes a child of the selected node; with nothing selected,
                ' reading ID throws and the Catch shows the error.
                Dim tFMSNode As FmsNode = trvBereiche.SelectedNode
                DBLayerKonto.InsertNeuenBereich(Me.m_ds, cmstbAddBereich.Text, tFMSNode.ID.ToString)
                ' Reloading creates the new node from the database together with its ID.
                LoadTree()
                ' The typed name is used as a Like pattern to select and reveal the new node.
                SearchTree(trvBereiche.Nodes(0), cmstbAddBereich.Text)
            Else
                MsgBox("Bitte geben Sie einen Text ein.", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            ShowError(GetType(FBereichEdit), "Fehler beim Hinzufügen eines Bereichs " & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Eventhandling für selektion eines Knotens
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub trvBereiche_NodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles trvBereiche.NodeMouseClick
        Try
            ' Selecting on any mouse button makes the context menu act on the clicked node.
            Dim tFMSNode As FmsNode = trvBereiche.GetNodeAt(e.X, e.Y)
            trvBereiche.SelectedNode = tFMSNode
            If m_EnumModus = EnumModus.Verwalten Then
            ElseIf m_EnumModus = EnumModus.Zuweisen Then
                ' The assignment is written in AfterCheck: this event comes before a click on the
                ' check box has toggled it.

            ElseIf m_EnumModus = EnumModus.Bericht Then
            End If


        Catch ex As Exception
            ShowError(GetType(FBereichEdit), " " & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Suche in Baum
    ''' </summary>
    ''' <param name="ParentNode"></param>
    ''' <param name="SearchText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SearchTree(ParentNode As TreeNode, SearchText As String) As Integer
        ' This flag is local to each call, so every level selects its own first match; the
        ' selection left at the end is the last one assigned.
        Dim IsFirstFound = True
        Dim RecursiveCount As Integer = 0
        For Each Node As TreeNode In ParentNode.Nodes
            If Node.Nodes.Count > 0 Then
                ' Subtree matches are counted before the node itself is tested.
                RecursiveCount += SearchTree(Node, SearchText)
            End If

            ' Both sides are lowered for a case-insensitive test; Like treats characters such as *
            ' and ? in the search text as wildcards.
            If Node.Text.ToLower Like SearchText.ToLower Then
                RecursiveCount += 1
                If Node.IsExpanded = False Then Node.Expand()

                If IsFirstFound = True Then
                    trvBereiche.SelectedNode = Node
                    Node.EnsureVisible()
                    IsFirstFound = False

                End If
            End If
        Next
        ' Counts matches below ParentNode, not ParentNode itself.
        Return RecursiveCount
    End Function

    ''' <summary>
    ''' Löschen eines Bereiches + alle Untergeordneten
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmnuBereichDel_Click(sender As Object, e As EventArgs) Handles cmnuBereichDel.Click
        Try
            ' Any answer other than No continues.
            If MsgBox("Wollen Sie den Bereich wirklich löschen?" & vbNewLine & "Alle untergeordneten Knoten und vorhandenen Zuweisungen werden ebenfalls gelöscht.", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.No Then
                ' Descendants are removed from the database and the dictionary first; the selected
                ' node itself is handled below.
                Me.DeleteAll(trvBereiche.SelectedNode)


                If trvBereiche.SelectedNode Is Nothing = False Then
                    Dim FMSChild As FmsNode = trvBereiche.SelectedNode

                    If m_fmsNodesBereich.ContainsKey(FMSChild.ID) = True Then
                        ' The root has no Parent and is never deleted, here or in DeleteAll.
                        If FMSChild.Parent Is Nothing = False Then
                            ' Removing the node from its parent's collection also removes its
                            ' whole subtree from the view.
                            m_fmsNodesBereich(FMSChild.PID).Nodes.Remove(FMSChild)
                            DBLayerKonto.DelBereichByBereichUID(m_ds, FMSChild.ID.ToString)
                        End If
                    End If

                End If
            End If

        Catch ex As Exception
            ShowError(GetType(FBereichEdit), "Fehler beim Löschen von einem Bereich " & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Löschen eines Bereiches + alle Untergeordneten
    ''' </summary>
    ''' <param name="ParentNode"></param>
    ''' <remarks></remarks>
    Private Sub DeleteAll(ParentNode As FmsNode)
        Try
            ' Does nothing for the root or for a node without children.
            If ParentNode.Nodes.Count > 0 AndAlso ParentNode.Parent Is Nothing = False Then

                For Each Node As FmsNode In ParentNode.Nodes

                    ' Each child is deleted before its own children, so the recursion runs
                    ' top-down.
                    DBLayerKonto.DelBereichByBereichUID(m_ds, Node.ID.ToString)
                    If m_fmsNodesBereich.ContainsKey(Node.ID) Then
                        m_fmsNodesBereich.Remove(Node.ID)
                    End If
                    If Node.Nodes.Count > 0 Then
                        Me.DeleteAll(Node)
                    End If
                Next

            Else
            End If
        Catch ex As Exception
            ShowError(GetType(FBereichEdit), "Fehler " & ex.Message, ex)

        End Try

    End Sub

    ''' <summary>
    ''' neuladen des treeviews
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BaumNeuladenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BaumNeuladenToolStripMenuItem.Click
        ' Reload rebuilds nodes from the database, dropping moves or deletions that were only
        ' shown in the view.
        LoadTree()
        ' LoadTree builds new nodes without check marks, so the account's assignments are ticked
        ' again.
        LoadTreeZuweisungen(m_KontoUID)
        trvBereiche.ExpandAll()
    End Sub


    ''' <summary>
    ''' Zuweisungen laden
    ''' </summary>
    ''' <param name="KontoUID"></param>
    ''' <remarks></remarks>
    Private Sub LoadTreeZuweisungen(ByVal KontoUID As String)
        Try
            m_ListOfZugewieseneKnoten.Clear()
            ' Assigned IDs are stored as text and compared with each node's ID.ToString.
            Dim tdtZuweisung As DataTable = DBLayerKonto.GetKontoBereicheZuweisungen(m_ds, KontoUID)
            For Each tdr As DataRow In tdtZuweisung.Rows
                m_ListOfZugewieseneKnoten.Add(tdr("KONTO_BEREICH_UID").ToString)
            Next

            ' Nodes(0) is the root; with an empty tree this throws and ShowError reports it. The
            ' root itself is never checked because marking starts at its children.
            Dim FMSMain As FmsNode = trvBereiche.Nodes(0)
            MarkZugewieseneKnoten(FMSMain)
            trvBereiche.ExpandAll()
        Catch ex As Exception
            ShowError(GetType(FBereichEdit), "Fehler beim Laden der Zuweisungen " & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    '''  Markieren der Zugewiesen Nodes
    ''' </summary>
    ''' <param name="n"></param>
    ''' <remarks></remarks>
    Private Sub MarkZugewieseneKnoten(ByVal n As FmsNode)
        ' Depth-first over all descendants; each node is set explicitly to true or false, so ticks
        ' from a previous account are cleared.
        Dim d As FmsNode
        For Each d In n.Nodes
            If m_ListOfZugewieseneKnoten.Contains(d.ID.ToString) = True Then
                ' Setting Checked from code raises AfterCheck with the action Unknown, so loading
                ' the marks writes nothing to the database.
                d.Checked = True
            Else
                d.Checked = False
            End If
            MarkZugewieseneKnoten(d)
        Next

    End Sub

    Private Sub trvBereiche_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles trvBereiche.AfterCheck
        Try
            ' In assignment mode a tick by the user inserts the assignment and an untick deletes
            ' it. KontoUID must be set beforehand.
            If m_EnumModus = EnumModus.Zuweisen AndAlso e.Action <> TreeViewAction.Unknown Then
                ' The user's new check state decides whether the assignment is inserted or
                ' deleted.
                Dim tFMSNode As FmsNode = e.Node
                If tFMSNode.Checked = True Then
                    DBLayerKonto.InsertKontoBereichZuweisung(m_ds, KontoUID, tFMSNode.ID.ToString)
                Else
                    DBLayerKonto.DeletetKontoBereichZuweisung(m_ds, KontoUID, tFMSNode.ID.ToString)
                End If
            End If

        Catch ex As Exception
            ShowError(GetType(ucTreeViewBereiche), "Fehler beim Aftercheck " & vbNewLine & ex.Message, ex)

        End Try


    End Sub

    ''' <summary>
    ''' Bericht MietKontoVerwaltung
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BerichtToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BerichtToolStripMenuItem.Click
        Try
            ' No selection means no report.
            If trvBereiche.SelectedNode Is Nothing = False Then
                Dim FMSChild As FmsNode = trvBereiche.SelectedNode
                Dim qry As String = ""


                qry = qry + vbNewLine
                qry = qry + "select distinct" + vbNewLine
                ' Columns come from the area, its assigned accounts, their invoices, invoice types
                ' and the property ("Liegenschaft").
                qry = qry + "lieg.Wirtschaftskoerper,bereich.KONTO_BEREICH_NAME,bereich.KONTO_BEREICH_BESCHREIBUNG,konto.KONTO_NAME,konto.KONTO_NR,rtyp.Rechnungstyp,rech.RechnungsNr,rech.Rechnungstext,rech.Nettobetrag,rech.Rechnungsdatum" + vbNewLine
                qry = qry + ",rech.vorbuchnrjahr" + vbNewLine

                qry = qry + "from T_FM_KONTEN_BEREICH bereich " + vbNewLine
                ' Left joins keep areas without assignments or invoices in the join result, with
                ' nulls in the joined columns.
                qry = qry + "left join T_FM_KONTEN_BEREICH_ASSIGN assign on bereich.KONTO_BEREICH_UID = assign.KONTO_BEREICH_UID" + vbNewLine
                qry = qry + "left join T_RV_RECHNUNGEN rech on rech.KONTO_UID = assign.konto_uid" + vbNewLine
                qry = qry + "left join t_fm_konten konto on konto.konto_uid = assign.KONTO_UID" + vbNewLine
                qry = qry + "left join T_RV_RECHNUNGSTYPEN rtyp on rtyp.AutoID = rech.Rechnungstyp" + vbNewLine
                ' The property is matched on the first six characters of the invoice's LiegID.
                qry = qry + "left join t_liegenschaft lieg on lieg.LIEGID = left(rech.LiegID,6)" + vbNewLine
                ' Only areas directly below the selected node are reported, not the node itself or
                ' deeper levels; its ID is placed in the SQL as a string literal.
                qry = qry + "where bereich.KONTO_BEREICH_PARENT_UID = '" + FMSChild.ID.ToString + "'" + vbNewLine
                qry = qry + "and ispos is null" + vbNewLine


                ' The query result goes unchanged to the Excel export.
                Dim tdt As DataTable = m_ds.RunQuery(qry)
                Dim ee = New DatenExport.ExcelExport(tdt)
                ee.ExportData()
            End If
        Catch ex As Exception
            ShowError(GetType(ucTreeViewBereiche), "Fehler beim Ausführen des Berichts" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

#End Region


End Class
