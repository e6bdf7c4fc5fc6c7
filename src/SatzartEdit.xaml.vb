' Code-behind for an editor of the t_rv_satzarten table. It loads all rows into the dgSatzarten
' grid, inserts new rows from the two text boxes and the combo box, deletes a row by id and writes
' edited grid rows back. Every load and write path catches its exceptions and logs them instead of
' rethrowing. Delete and save are DelegateCommands whose enabled state depends on the write
' permission of the security policy fetched in the constructor. Closing only raises CloseWindow
' for the host to act on.
Imports System.ComponentModel
Imports System.Windows
Imports ISH.LogHandler
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Windows.Controls
Imports Secure.Interface

Public Class SatzartEdit
    Public Event CloseWindow As EventHandler

    Private m_ds As ISHDataSource
    Private m_secPolicy As ISecurityPolicy

    Public Sub New(ByVal ds As ISHDataSource)
        MyBase.New
        InitializeComponent()
        m_ds = ds
        ' The commands and the policy are set up before LoadDaten runs; InitializeComponent must
        ' come first because the loaders fill named controls.
        m_DeleteCommand = New DelegateCommand(Of Object)(AddressOf OnDeleteSatzart, AddressOf OnCanDeleteSatzart)
        m_SaveCommandSatzart = New DelegateCommand(Of Object)(AddressOf OnSaveSatzart, AddressOf OnCanSaveSatzart)
        m_secPolicy = ISHPlugIn.LROOESecurityProvider.GetInheritedSecPolicy("Rechnungsverwaltung")
        LoadDaten()
    End Sub

    Private Sub LoadDaten()
        Try
            LoadComboBuchungsarten()
            LoadDg()
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(SatzartEdit), "Fehler beim Laden der Daten.", ex)
        End Try
    End Sub

    Private Sub LoadComboBuchungsarten()
        Try
            ' Two fixed entries, with the first preselected, so the combo text used on insert is
            ' never empty.
            cmbBuchungsart.Items.Add("+")
            cmbBuchungsart.Items.Add("-")
            cmbBuchungsart.SelectedIndex = 0

        Catch ex As Exception
            LogError(GetType(SatzartEdit), "Fehler beim Laden der Satzart", ex)
        End Try
    End Sub
    Private Sub LoadDg()
        Try
            Dim sql As String
            sql = "select * from t_rv_satzarten"
            ' Each call runs a fresh query and swaps in a new view, so unsaved edits in the grid
            ' are dropped.
            Dim tbl As DataTable = m_ds.RunQuery(sql)
            dgSatzarten.ItemsSource = tbl.DefaultView
        Catch ex As Exception
            LogError(GetType(SatzartEdit), "Fehler beim Laden der Daten", ex)
        End Try
    End Sub

    Private Sub cmdSchließen_Click(sender As Object, e As RoutedEventArgs) Handles cmdSchließen.Click
        RaiseEvent CloseWindow(Me, Nothing)
    End Sub

    Private Sub cmdAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmdAdd.Click
        Try
            ' Both text boxes must be non-empty; otherwise the click does nothing and shows no
            ' message.
            If Not tbSatzartID.Text = String.Empty Then
                If Not tbSatzartText.Text = String.Empty Then
                    Dim IUM As New ISH.BLL.InsertUpateManager(m_ds, "T_RV_SATZARTEN")
                    IUM.AddDataParameter("Satzartid", tbSatzartID.Text)
                    IUM.AddDataParameter("Satzarttext", tbSatzartText.Text)
                    IUM.AddDataParameter("Buchungsart", cmbBuchungsart.Text)
                    IUM.PerformInsert()

                    tbSatzartID.Text = ""
                    tbSatzartText.Text = ""


                    ' Reloads the grid so the inserted row appears.
                    LoadDg()
                End If
            End If

        Catch ex As Exception
            LogError(GetType(SatzartEdit), "Fehler beim Speichern", ex)
        End Try
    End Sub

    Private m_DeleteCommand As DelegateCommand(Of Object)

    Public ReadOnly Property DeleteCommand As DelegateCommand(Of Object)
        Get
            Return m_DeleteCommand
        End Get
    End Property
    Private Sub OnDeleteSatzart(param As Object)
        Try
            If MsgBox("Wollen Sie den Datensatz wirklich löschen?", vbQuestion + vbYesNo) = vbYes Then
                ' CInt throws on a non-numeric parameter, which ends in the catch and is only
                ' logged. The grid is reloaded only when the delete call reports success.
                If DBLayer.DeleteSatzartByAutoID(m_ds, CInt(param)) Then
                    MsgBox("Löschen erfolgreich", vbInformation)
                    LoadDg()
                End If
            Else
            End If
        Catch ex As Exception
            LogError(GetType(SatzartEdit), "Fehler beim Löschen der Satzart", ex)
        End Try
    End Sub
    Private Function OnCanDeleteSatzart(param As Object) As Boolean
        ' With no parameter the command stays enabled; with a row id it follows AllowWrite.
        If param IsNot Nothing Then
            If m_secPolicy.AllowWrite Then
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    Private m_SaveCommandSatzart As DelegateCommand(Of Object)

    Public ReadOnly Property SaveCommandSatzart As DelegateCommand(Of Object)
        Get
            Return m_SaveCommandSatzart
        End Get
    End Property
    ''' <summary>
    ''' The success message appears only when every modified row was updated. No message appears
    ''' when no row was modified.
    ''' </summary>
    Private Sub OnSaveSatzart(param As Object)
        Try
            Dim IsOK As Boolean
            Dim dataView As DataView = CType(dgSatzarten.ItemsSource, DataView)
            Dim dt As DataTable = dataView.Table
            ' ModifiedCurrent picks only rows edited since the table was filled; rows added or
            ' deleted in the grid are not sent.
            Dim modRowArr As DataRow() = dt.Select("", "", DataViewRowState.ModifiedCurrent)

            IsOK = modRowArr.Length > 0
            For Each dr In modRowArr
                ' Every modified row is still attempted after a failure; a failure only suppresses
                ' the success message.
                If Not DBLayer.UpdateSatzart(m_ds, dr) Then IsOK = False
            Next
            If IsOK Then MsgBox("Update erfolgreich", MsgBoxStyle.Information)
        Catch ex As Exception
            LogError(GetType(SatzartEdit), "Fehler beim Speichern der Satzart", ex)
        End Try
    End Sub
    Private Function OnCanSaveSatzart(param As Object) As Boolean
        ' Saving is enabled by the policy's AllowWrite flag alone, whatever the parameter.
        If m_secPolicy.AllowWrite Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
