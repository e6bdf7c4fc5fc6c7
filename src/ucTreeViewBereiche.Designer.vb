<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucTreeViewBereiche
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucTreeViewBereiche))
        Me.trvBereiche = New ISH.ISH_TreeView()
        Me.cmsBereich = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmstbAddBereich = New System.Windows.Forms.ToolStripTextBox()
        Me.cmnuBereichAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuBereichDel = New System.Windows.Forms.ToolStripMenuItem()
        Me.BaumNeuladenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.imgDataTree16 = New System.Windows.Forms.ImageList(Me.components)
        Me.BerichtToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsBereich.SuspendLayout()
        Me.SuspendLayout()
        '
        'trvBereiche
        '
        Me.trvBereiche.AllowDrop = True
        Me.trvBereiche.ContextMenuStrip = Me.cmsBereich
        Me.trvBereiche.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvBereiche.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.trvBereiche.ImageIndex = 27
        Me.trvBereiche.ImageList = Me.imgDataTree16
        Me.trvBereiche.Indent = 22
        Me.trvBereiche.ItemHeight = 20
        Me.trvBereiche.Location = New System.Drawing.Point(0, 0)
        Me.trvBereiche.Name = "trvBereiche"
        Me.trvBereiche.SelectedImageIndex = 27
        Me.trvBereiche.Size = New System.Drawing.Size(669, 483)
        Me.trvBereiche.TabIndex = 1
        '
        'cmsBereich
        '
        Me.cmsBereich.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmstbAddBereich, Me.cmnuBereichAdd, Me.ToolStripSeparator1, Me.cmnuBereichDel, Me.BaumNeuladenToolStripMenuItem, Me.BerichtToolStripMenuItem})
        Me.cmsBereich.Name = "cmsBereich"
        Me.cmsBereich.Size = New System.Drawing.Size(177, 145)
        '
        'cmstbAddBereich
        '
        Me.cmstbAddBereich.Name = "cmstbAddBereich"
        Me.cmstbAddBereich.Size = New System.Drawing.Size(100, 23)
        '
        'cmnuBereichAdd
        '
        Me.cmnuBereichAdd.Image = My.Resources.Resources.add
        Me.cmnuBereichAdd.Name = "cmnuBereichAdd"
        Me.cmnuBereichAdd.Size = New System.Drawing.Size(176, 22)
        Me.cmnuBereichAdd.Text = "Bereich hinzufügen"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(173, 6)
        '
        'cmnuBereichDel
        '
        Me.cmnuBereichDel.Image = My.Resources.Resources.i_del
        Me.cmnuBereichDel.Name = "cmnuBereichDel"
        Me.cmnuBereichDel.Size = New System.Drawing.Size(176, 22)
        Me.cmnuBereichDel.Text = "Bereich löschen"
        '
        'BaumNeuladenToolStripMenuItem
        '
        Me.BaumNeuladenToolStripMenuItem.Image = My.Resources.Resources.reload
        Me.BaumNeuladenToolStripMenuItem.Name = "BaumNeuladenToolStripMenuItem"
        Me.BaumNeuladenToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.BaumNeuladenToolStripMenuItem.Text = "Baum neuladen"
        '
        'imgDataTree16
        '
        Me.imgDataTree16.ImageStream = CType(resources.GetObject("imgDataTree16.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgDataTree16.TransparentColor = System.Drawing.Color.White
        Me.imgDataTree16.Images.SetKeyName(0, "ansicht")
        Me.imgDataTree16.Images.SetKeyName(1, "aussenpl")
        Me.imgDataTree16.Images.SetKeyName(2, "gesch")
        Me.imgDataTree16.Images.SetKeyName(3, "objekt")
        Me.imgDataTree16.Images.SetKeyName(4, "schnitt")
        Me.imgDataTree16.Images.SetKeyName(5, "hollaus")
        Me.imgDataTree16.Images.SetKeyName(6, "boxout")
        Me.imgDataTree16.Images.SetKeyName(7, "box")
        Me.imgDataTree16.Images.SetKeyName(8, "dwf_notfound")
        Me.imgDataTree16.Images.SetKeyName(9, "dir")
        Me.imgDataTree16.Images.SetKeyName(10, "filedefault")
        Me.imgDataTree16.Images.SetKeyName(11, "dwf")
        Me.imgDataTree16.Images.SetKeyName(12, "mdb")
        Me.imgDataTree16.Images.SetKeyName(13, "zip")
        Me.imgDataTree16.Images.SetKeyName(14, "pic")
        Me.imgDataTree16.Images.SetKeyName(15, "doc")
        Me.imgDataTree16.Images.SetKeyName(16, "dwg")
        Me.imgDataTree16.Images.SetKeyName(17, "pdf")
        Me.imgDataTree16.Images.SetKeyName(18, "txt")
        Me.imgDataTree16.Images.SetKeyName(19, "xls")
        Me.imgDataTree16.Images.SetKeyName(20, "gbmp")
        Me.imgDataTree16.Images.SetKeyName(21, "lieg")
        Me.imgDataTree16.Images.SetKeyName(22, "land")
        Me.imgDataTree16.Images.SetKeyName(23, "refresh.bmp")
        Me.imgDataTree16.Images.SetKeyName(24, "lieg_ix")
        Me.imgDataTree16.Images.SetKeyName(25, "abort")
        Me.imgDataTree16.Images.SetKeyName(26, "view")
        Me.imgDataTree16.Images.SetKeyName(27, "Report.png")
        '
        'BerichtToolStripMenuItem
        '
        Me.BerichtToolStripMenuItem.Image = CType(resources.GetObject("BerichtToolStripMenuItem.Image"), System.Drawing.Image)
        Me.BerichtToolStripMenuItem.Name = "BerichtToolStripMenuItem"
        Me.BerichtToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.BerichtToolStripMenuItem.Text = "Bericht"
        '
        'ucTreeViewBereiche
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.trvBereiche)
        Me.Name = "ucTreeViewBereiche"
        Me.Size = New System.Drawing.Size(669, 483)
        Me.cmsBereich.ResumeLayout(False)
        Me.cmsBereich.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents trvBereiche As System.Windows.Forms.TreeView
    Friend WithEvents cmsBereich As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmstbAddBereich As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents cmnuBereichAdd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmnuBereichDel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents imgDataTree16 As System.Windows.Forms.ImageList
    Friend WithEvents BaumNeuladenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BerichtToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
