<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dZusatzInfoDefaultConfig
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.bSave = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.cmbRechnungsType = New System.Windows.Forms.ComboBox()
        Me.dgvDefaultInfo = New ISH.ISH_DataGridView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.bAddDefault = New System.Windows.Forms.Button()
        Me.colInfo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSort = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDelete = New System.Windows.Forms.DataGridViewImageColumn()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.dgvDefaultInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.bSave, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(643, 411)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'bSave
        '
        Me.bSave.Location = New System.Drawing.Point(3, 3)
        Me.bSave.Name = "bSave"
        Me.bSave.Size = New System.Drawing.Size(67, 23)
        Me.bSave.TabIndex = 4
        Me.bSave.Text = "Speichern"
        Me.bSave.UseVisualStyleBackColor = True
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(76, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "Schließen"
        '
        'cmbRechnungsType
        '
        Me.cmbRechnungsType.DisplayMember = "Rechnungstyp"
        Me.cmbRechnungsType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRechnungsType.FormattingEnabled = True
        Me.cmbRechnungsType.Location = New System.Drawing.Point(97, 12)
        Me.cmbRechnungsType.Name = "cmbRechnungsType"
        Me.cmbRechnungsType.Size = New System.Drawing.Size(265, 21)
        Me.cmbRechnungsType.TabIndex = 1
        Me.cmbRechnungsType.ValueMember = "Autoid"
        '
        'dgvDefaultInfo
        '
        Me.dgvDefaultInfo.AllowUserToAddRows = False
        Me.dgvDefaultInfo.AllowUserToDeleteRows = False
        Me.dgvDefaultInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvDefaultInfo.BackgroundColor = System.Drawing.Color.White
        Me.dgvDefaultInfo.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDefaultInfo.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colInfo, Me.colSort, Me.colDelete})
        Me.dgvDefaultInfo.Location = New System.Drawing.Point(12, 41)
        Me.dgvDefaultInfo.Name = "dgvDefaultInfo"
        Me.dgvDefaultInfo.Size = New System.Drawing.Size(774, 364)
        Me.dgvDefaultInfo.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(79, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Rechnungstyp:"
        '
        'bAddDefault
        '
        Me.bAddDefault.Image = My.Resources.Resources.add
        Me.bAddDefault.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bAddDefault.Location = New System.Drawing.Point(378, 11)
        Me.bAddDefault.Name = "bAddDefault"
        Me.bAddDefault.Size = New System.Drawing.Size(90, 23)
        Me.bAddDefault.TabIndex = 5
        Me.bAddDefault.Text = "Hinzufügen"
        Me.bAddDefault.UseVisualStyleBackColor = True
        '
        'colInfo
        '
        Me.colInfo.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colInfo.DataPropertyName = "Info"
        Me.colInfo.HeaderText = "Information"
        Me.colInfo.Name = "colInfo"
        '
        'colSort
        '
        Me.colSort.DataPropertyName = "Sort"
        Me.colSort.HeaderText = "Sortierung"
        Me.colSort.Name = "colSort"
        '
        'colDelete
        '
        Me.colDelete.HeaderText = ""
        Me.colDelete.Image = My.Resources.Resources.i_del
        Me.colDelete.MinimumWidth = 30
        Me.colDelete.Name = "colDelete"
        Me.colDelete.ReadOnly = True
        Me.colDelete.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colDelete.ToolTipText = "Löschen"
        Me.colDelete.Width = 30
        '
        'dZusatzInfoDefaultConfig
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(801, 452)
        Me.Controls.Add(Me.bAddDefault)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.dgvDefaultInfo)
        Me.Controls.Add(Me.cmbRechnungsType)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dZusatzInfoDefaultConfig"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Zusatzinformationen Stadardwerte bearbeiten ..."
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.dgvDefaultInfo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents cmbRechnungsType As System.Windows.Forms.ComboBox
    Friend WithEvents dgvDefaultInfo As ISH.ISH_DataGridView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bSave As System.Windows.Forms.Button
    Friend WithEvents bAddDefault As System.Windows.Forms.Button
    Friend WithEvents colSort As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDelete As Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colInfo As Windows.Forms.DataGridViewTextBoxColumn
End Class
