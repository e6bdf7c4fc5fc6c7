' Shows every account in a grid where its number and name can be edited, and lets the user add or
' delete accounts and save the edits. Clicking a grid row passes that account's konto_uid to an
' assignment tree control. A second tree control, in Verwalten mode, sits on a tab and is not
' linked to the grid. The Load handler builds the grid columns, then both trees, then the data, so
' the assignment tree exists before the first row's konto_uid is sent to it. The Enabled state of
' cmdSave serves as the unsaved-changes flag that cmdClose_Click reads.
Imports ISH

Public Class FBereichEdit
    ''' <summary>
    ''' Passed to every DBLayerKonto call and to both tree controls.
    ''' </summary>
    Private m_ds As XMLStructure.ISHDataSource
    ''' <summary>
    ''' Table bound to the grid; each LoadDaten call replaces it with a freshly loaded one.
    ''' </summary>
    Private m_dt As DataTable
    ''' <summary>
    ''' Kept in a field so grid clicks and reloads can set its KontoUID; the Verwalten tree is not
    ''' kept.
    ''' </summary>
    Private m_ucTreeZuweisung As ucTreeViewBereiche

    Public Sub New(ByVal ds As XMLStructure.ISHDataSource)
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        m_ds = ds

        ' Only the columns added in LoadStruktur appear, bound by the field names given there.
        dgKontodaten.AutoGenerateColumns = False
    End Sub

    Private Sub BereichEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadStruktur()

            LoadBereiche()
            LoadBereicheTree()

            LoadDaten()
            ' Cleared after loading so the form opens with no pending changes and closes without a
            ' prompt.
            cmdSave.Enabled = False
        Catch ex As Exception
            LogHandler.ShowError(GetType(FBereichEdit), "Fehler beim Laden " & ex.Message, ex)
        End Try
    End Sub

    Private Sub LoadStruktur()
        Try
            ' The field names here must match the columns returned by GetKontoAlle; CellClick
            ' recognises the delete column by the name colDelete.
            BLL.FMCommon.AddTextboxColumnToDG(dgKontodaten, "colkonto", "Kontonr", "konto_nr", 100, 120, DataGridViewAutoSizeColumnsMode.None, False, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            BLL.FMCommon.AddTextboxColumnToDG(dgKontodaten, "colkontoName", "Kontoname", "Konto_name", 100, 120, DataGridViewAutoSizeColumnsMode.Fill, False, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            BLL.FMCommon.AddTextboxColumnToDG(dgKontodaten, "colkontoZuw", "Zuw.", "cntZuw", 100, 80, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            BLL.FMCommon.AddDeleteColumnToDG(dgKontodaten)

        Catch ex As Exception
            LogHandler.ShowError(GetType(FBereichEdit), "Fehler beim Laden der Struktur " & ex.Message, ex)
        End Try
    End Sub

    Private Sub LoadDaten()
        Try
            ' The old table is kept so its pending edits can be copied onto the reloaded rows.
            Dim alt As DataTable = m_dt
            m_dt = DBLayerKonto.GetKontoAlle(m_ds)
            ' Edits not yet saved are carried over to the reloaded rows, so that adding or deleting
            ' an account keeps them for the next save.
            If alt IsNot Nothing Then
                ' Only rows edited since loading are returned and matched by konto_uid. For
                ' example, a renamed account with uid 7 gives its new name to the reloaded row 7,
                ' while an edited account that has just been deleted finds no match and its edit
                ' is dropped.
                For Each geaendert As DataRow In alt.Select("", "", DataViewRowState.ModifiedCurrent)
                    For Each dr As DataRow In m_dt.Rows
                        If dr("konto_uid").ToString() = geaendert("konto_uid").ToString() Then
                            dr("konto_nr") = geaendert("konto_nr")
                            dr("konto_name") = geaendert("konto_name")
                        End If
                    Next
                Next
            End If

            dgKontodaten.DataSource = m_dt

            ' On an empty table nothing is selected and the tree keeps its previous KontoUID.
            If m_dt.Rows.Count > 0 Then
                Dim drv As DataRowView
                drv = dgKontodaten.Rows(0).DataBoundItem
                dgKontodaten.Rows(0).Selected = True

                If m_ucTreeZuweisung IsNot Nothing Then m_ucTreeZuweisung.KontoUID = drv("konto_uid").ToString()
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FBereichEdit), "Fehler beim Laden der Daten " & ex.Message, ex)
        End Try
    End Sub

    Private Sub dgKontodaten_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgKontodaten.CellValueChanged
        cmdSave.Enabled = True
    End Sub

    Private Sub dgStammdaten_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)

    End Sub

    Private Sub dgKontodaten_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgKontodaten.CellClick
        Try
            ' Header clicks have a negative index and are ignored.
            If e.ColumnIndex >= 0 AndAlso e.RowIndex >= 0 Then
                Dim drv As DataRowView
                drv = dgKontodaten.Rows(e.RowIndex).DataBoundItem

                If dgKontodaten.Columns(e.ColumnIndex).Name = "colDelete" Then
                    If MsgBox("Wollen Sie das Konto wirklich entfernen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        ' The grid is reloaded only when the delete reports success; otherwise it
                        ' stays unchanged and no message is shown.
                        If DBLayerKonto.DeleteKontoByKontoUID(m_ds, drv("konto_uid").ToString()) Then
                            MsgBox("Das Löschen des Kontos war erfolgreich.", MsgBoxStyle.Information)
                            LoadDaten()
                        End If
                    End If
                Else
                    If m_ucTreeZuweisung IsNot Nothing Then m_ucTreeZuweisung.KontoUID = drv("konto_uid").ToString()
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FBereichEdit), "Fehler beim Laden der Daten " & vbNewLine & ex.Message, ex)
        End Try
    End Sub


    Private Sub cmdKontoAdd_Click(sender As Object, e As EventArgs) Handles cmdKontoAdd.Click
        ' Only an empty text box is rejected, so text made of spaces is still sent to InsertKonto.
        If tbKontoAdd.Text <> String.Empty Then
            If DBLayerKonto.InsertKonto(m_ds, tbKontoAdd.Text) Then

                LoadDaten()
                MsgBox("Anlegen des Konto erfolgreich.", MsgBoxStyle.Information)
            End If
        End If
    End Sub

    Private Sub LoadBereiche()
        m_ucTreeZuweisung = New ucTreeViewBereiche(m_ds, EnumModus.Zuweisen)
        m_ucTreeZuweisung.Dock = DockStyle.Fill

        Panel2.Controls.Add(m_ucTreeZuweisung)
    End Sub

    Private Sub LoadBereicheTree()
        Dim ucTreeBereiche As ucTreeViewBereiche
        ucTreeBereiche = New ucTreeViewBereiche(m_ds, EnumModus.Verwalten)
        ucTreeBereiche.Dock = DockStyle.Fill

        tabBereich.Controls.Add(ucTreeBereiche)
    End Sub

    Private Sub Speichern()
        Try
            Dim IsOK As Boolean = True
            ' Each modified row is sent to UpdateKontodaten even after an earlier one fails; a
            ' single failure makes IsOK false for the whole save.
            For Each dr As DataRow In m_dt.Rows
                If dr.RowState = DataRowState.Modified Then
                    If Not DBLayerKonto.UpdateKontodaten(m_ds, dr) Then IsOK = False
                End If
            Next

            If IsOK Then
                MsgBox("Speichern erfolgreich", MsgBoxStyle.Information)
                ' On a failure or an exception this line is skipped, so the close warning stays
                ' active.
                cmdSave.Enabled = False
            Else
                MsgBox("Fehler beim Speichern", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FBereichEdit), "Fehler beim Speichern " & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        ' With the save button disabled there are no pending edits, so the form closes without
        ' asking.
        If cmdSave.Enabled = False Then
            Me.Close()
        Else
            If MsgBox("Daten wurden noch nicht gespeichert!" & vbNewLine &
                      "Wollen Sie das Fenster trotzdem schließen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Me.Close()
            Else

            End If
        End If
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Speichern()
    End Sub
End Class
