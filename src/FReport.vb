Imports ISH

''' <summary>
''' Spezialberichte: the Excel report of all invoices or of the marked ones, within a range of
''' Vorbuchnr years, shown in Excel or saved to a file.
''' </summary>
Public Class FReport
    Private m_ds As XMLStructure.ISHDataSource
    Private m_AlleIDs As String
    Private m_MarkierteIDs As String

    Public Sub New(ByVal ds As XMLStructure.ISHDataSource, ByVal AlleIDs As String, ByVal MarkierteIDs As String)
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        m_ds = ds
        m_AlleIDs = AlleIDs
        m_MarkierteIDs = MarkierteIDs
    End Sub

    Private Sub FReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Each box gets its own table, so that the two selections stay apart. The first row,
            ' "Bitte wählen", means no bound.
            For Each cmb As ComboBox In {cmbVon, cmbBis}
                cmb.DisplayMember = "VorbuchNrJahr"
                cmb.ValueMember = "VorbuchNrJahr"
                cmb.DataSource = DBLayer.GetAlleVorbuchnrJahr(m_ds)
            Next
            rbMarkiert.Enabled = m_MarkierteIDs <> String.Empty
        Catch ex As Exception
            LogHandler.ShowError(GetType(FReport), "Fehler beim Laden " & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdDurchsuchen_Click(sender As Object, e As EventArgs) Handles cmdDurchsuchen.Click
        Using dlg As New SaveFileDialog
            dlg.Filter = "Excel-Arbeitsmappe (*.xlsx)|*.xlsx"
            If dlg.ShowDialog(Me) = DialogResult.OK Then tbSpeicherort.Text = dlg.FileName
        End Using
    End Sub

    Private Sub cmdStart_Click(sender As Object, e As EventArgs) Handles cmdStart.Click
        Dim ids As String = If(rbMarkiert.Checked, m_MarkierteIDs, m_AlleIDs)
        ' Without a file Excel stays open with its message; with one the workbook is saved there.
        ReportAusgaben.ExcelReportRechnung(m_ds, ids, tbSpeicherort.Text = String.Empty, tbSpeicherort.Text,
                                           cmbVon.SelectedValue.ToString, cmbBis.SelectedValue.ToString)
    End Sub
End Class
