' Dialog for editing the default additional-info rows of one invoice type, with a combo box to
' switch between types. On load the combo box is bound to the supplied type table and the grid is
' filled from DBLayer for the selected type. Edits, additions and deletions stay in the DataTable
' as row states until Save writes them through DBLayer and accepts them. Before switching type or
' closing with OK, CanContinue offers to save pending changes.
Imports ISH
Imports ISH.XMLStructure

Public Class dZusatzInfoDefaultConfig
    Private m_ds As ISHDataSource
    Private m_ZusatzinfoDefault As DataTable
    Private m_SelectedRechnungsType As Integer

    Public Property Rechnungstypes As DataTable

    
    Public Sub New(ds As ISHDataSource)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu
        m_ds = ds


    End Sub

    Public Sub New(ds As ISHDataSource, rechnungstypes As DataTable, selectedRechnungsType As Integer)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu
        m_ds = ds
        Me.Rechnungstypes = rechnungstypes
        m_SelectedRechnungsType = selectedRechnungsType
    End Sub

    Private Sub dZusatzInfoDefaultConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' The start type is copied first because binding the combo box at the next lines can
            ' fire SelectedIndexChanged and overwrite the field.
            Dim selectedRechnungsType As Integer = m_SelectedRechnungsType

            dgvDefaultInfo.AutoGenerateColumns = False

            cmbRechnungsType.DataSource = Rechnungstypes
            cmbRechnungsType.SelectedValue = selectedRechnungsType
            LoadDefaultInfo()
        Catch ex As Exception
            LogHandler.ShowError(GetType(dZusatzInfoDefaultConfig), "Fehler beim Laden!", ex)
        End Try
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        If CanContinue() Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmbRechnungsType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbRechnungsType.SelectedIndexChanged

        If m_SelectedRechnungsType <> cmbRechnungsType.SelectedValue Then
            If CanContinue() Then
                m_SelectedRechnungsType = cmbRechnungsType.SelectedValue
                LoadDefaultInfo()
            Else
                ' Save failed, so the combo box goes back to the type whose rows are still shown.
                cmbRechnungsType.SelectedValue = m_SelectedRechnungsType
            End If
        End If
    End Sub

    Private Sub LoadDefaultInfo()
        ' Replaces the table and binding entirely, so any unsaved row states of the previous type
        ' are dropped here.
        m_ZusatzinfoDefault = DBLayer.GetRechnungZusatzinfoDefault(m_ds, m_SelectedRechnungsType)
        dgvDefaultInfo.DataSource = m_ZusatzinfoDefault
    End Sub

    Private Sub dgvDefaultInfo_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvDefaultInfo.CellContentClick
        Try
            If e.ColumnIndex = colDelete.Index Then

                If e.RowIndex >= 0 Then
                    If MsgBox("Sind Sie sicher das Sie diesen Eintrag löschen möchten?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Rechnungsverwaltung") = MsgBoxResult.Yes Then
                        ' Delete leaves an existing row marked Deleted so GetChanges still reports
                        ' it, while a row added since the last load or save is removed outright.
                        DirectCast(dgvDefaultInfo.Rows(e.RowIndex).DataBoundItem, DataRowView).Row.Delete()
                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(dZusatzInfoDefaultConfig), "Fehler beim Löschen!", ex)
        End Try
    End Sub

    Private Sub bSave_Click(sender As Object, e As EventArgs) Handles bSave.Click
        Save()
    End Sub

    Private Sub bAddDefault_Click(sender As Object, e As EventArgs) Handles bAddDefault.Click
        Try
            ' The new row gets the Added state, which makes it both a pending change and subject
            ' to the Info check in CanSave.
            m_ZusatzinfoDefault.Rows.Add(m_ZusatzinfoDefault.NewRow)
        Catch ex As Exception
            LogHandler.ShowError(GetType(dZusatzInfoDefaultConfig), "Fehler beim Hinzufügen!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only rows in the Added or Modified state are checked, so deleted rows never block saving;
    ''' with no table loaded it returns False.
    ''' </summary>
    Private Function CanSave() As Boolean
        If m_ZusatzinfoDefault IsNot Nothing Then

            For Each dr As DataRow In m_ZusatzinfoDefault.Rows
                If dr.RowState = DataRowState.Added OrElse dr.RowState = DataRowState.Modified Then

                    If IsDBNull(dr.Item("Info")) OrElse dr.Item("Info") = "" OrElse dr.Item("Info") = String.Empty Then
                        Return False
                    End If
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function

    Private Function Save() As Boolean
        Dim result As Boolean = False
        Try
            If CanSave() Then
                ' AcceptChanges runs only after a successful database write, so that
                ' ZusatzinfoDefaultHasChanges returns False afterwards and a failed write keeps
                ' the changes pending.
                If DBLayer.InsertUpdateRechnungZusatzInfoDefault(m_ds, m_ZusatzinfoDefault, m_SelectedRechnungsType) Then
                    m_ZusatzinfoDefault.AcceptChanges()
                    result = True
                    MsgBox("Speichern erfolgreich!", MsgBoxStyle.Information, "Rechnungsverwaltung")
                Else
                    MsgBox("Fehler beim Speichern!", MsgBoxStyle.Exclamation, "Rechnungsverwaltung")
                End If
            Else
                MsgBox($"Bitte füllen Sie die Spalte Information aus.{vbNewLine}Keine Speicherung möglich!", MsgBoxStyle.Information, "Rechnungsverwaltung")
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(dZusatzInfoDefaultConfig), "Fehler beim Speichern!", ex)
        End Try

        Return result
    End Function

    Private Function ZusatzinfoDefaultHasChanges() As Boolean
        If m_ZusatzinfoDefault IsNot Nothing Then
            ' GetChanges returns Nothing when no row is Added, Modified or Deleted, hence the null
            ' test.
            Dim dt As DataTable = m_ZusatzinfoDefault.GetChanges
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns False only when the user agrees to save and the save fails. Answering No returns
    ''' True, so the unsaved edits are lost by the following reload or close.
    ''' </summary>
    Private Function CanContinue() As Boolean
        If ZusatzinfoDefaultHasChanges() Then
            If MsgBox($"Die Änderungen wurden noch nicht gespeichert!{vbNewLine}Möchten Sie speichern?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Rechnungsverwaltung") = MsgBoxResult.Yes Then
                Return Save()
            End If
        End If

        Return True
    End Function
End Class
