<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FReport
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbVon = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbBis = New System.Windows.Forms.ComboBox()
        Me.rbAlle = New System.Windows.Forms.RadioButton()
        Me.rbMarkiert = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbSpeicherort = New System.Windows.Forms.TextBox()
        Me.cmdDurchsuchen = New System.Windows.Forms.Button()
        Me.cmdStart = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Jahr von:"
        '
        'cmbVon
        '
        Me.cmbVon.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVon.Location = New System.Drawing.Point(110, 12)
        Me.cmbVon.Name = "cmbVon"
        Me.cmbVon.Size = New System.Drawing.Size(120, 21)
        Me.cmbVon.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(250, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "bis:"
        '
        'cmbBis
        '
        Me.cmbBis.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBis.Location = New System.Drawing.Point(290, 12)
        Me.cmbBis.Name = "cmbBis"
        Me.cmbBis.Size = New System.Drawing.Size(120, 21)
        Me.cmbBis.TabIndex = 1
        '
        'rbAlle
        '
        Me.rbAlle.AutoSize = True
        Me.rbAlle.Checked = True
        Me.rbAlle.Location = New System.Drawing.Point(15, 48)
        Me.rbAlle.Name = "rbAlle"
        Me.rbAlle.TabIndex = 2
        Me.rbAlle.TabStop = True
        Me.rbAlle.Text = "Alle Rechnungen"
        '
        'rbMarkiert
        '
        Me.rbMarkiert.AutoSize = True
        Me.rbMarkiert.Location = New System.Drawing.Point(180, 48)
        Me.rbMarkiert.Name = "rbMarkiert"
        Me.rbMarkiert.TabIndex = 3
        Me.rbMarkiert.Text = "Markierte Rechnungen"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 83)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Speichern unter:"
        '
        'tbSpeicherort
        '
        Me.tbSpeicherort.Location = New System.Drawing.Point(110, 80)
        Me.tbSpeicherort.Name = "tbSpeicherort"
        Me.tbSpeicherort.Size = New System.Drawing.Size(270, 20)
        Me.tbSpeicherort.TabIndex = 4
        '
        'cmdDurchsuchen
        '
        Me.cmdDurchsuchen.Location = New System.Drawing.Point(385, 78)
        Me.cmdDurchsuchen.Name = "cmdDurchsuchen"
        Me.cmdDurchsuchen.Size = New System.Drawing.Size(25, 23)
        Me.cmdDurchsuchen.TabIndex = 5
        Me.cmdDurchsuchen.Text = "..."
        '
        'cmdStart
        '
        Me.cmdStart.Location = New System.Drawing.Point(224, 115)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(90, 25)
        Me.cmdStart.TabIndex = 6
        Me.cmdStart.Text = "Bericht"
        '
        'cmdClose
        '
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(320, 115)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(90, 25)
        Me.cmdClose.TabIndex = 7
        Me.cmdClose.Text = "Schließen"
        '
        'FReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(424, 152)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbVon)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbBis)
        Me.Controls.Add(Me.rbAlle)
        Me.Controls.Add(Me.rbMarkiert)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.tbSpeicherort)
        Me.Controls.Add(Me.cmdDurchsuchen)
        Me.Controls.Add(Me.cmdStart)
        Me.Controls.Add(Me.cmdClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FReport"
        Me.Text = "Spezialberichte"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbVon As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbBis As System.Windows.Forms.ComboBox
    Friend WithEvents rbAlle As System.Windows.Forms.RadioButton
    Friend WithEvents rbMarkiert As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbSpeicherort As System.Windows.Forms.TextBox
    Friend WithEvents cmdDurchsuchen As System.Windows.Forms.Button
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button

End Class
