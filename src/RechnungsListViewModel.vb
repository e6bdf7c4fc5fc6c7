' View model for an invoice list screen that loads the filter option lists, rebuilds the invoice
' list through DBLayer whenever a filter selection changes, and opens the windows for creating,
' editing, deleting and reporting on invoices. Each Selected* setter calls LoadFilteredList, which
' replaces Rechnungsliste with a fresh query result and then calls FilterRechnungen to apply the
' free-text row filter, the session sort and the row count. The security policies are read in the
' constructor before any filter list loads, because LoadFilterLiegenschaft and the CanExecute
' handlers read them. m_ds is passed to every query and child window. tWin holds the most recent
' window that CloseThis will close.
Imports Microsoft.Practices.Prism.Commands
Imports ISH.PlugInLib
Imports System.ComponentModel
Imports System.Linq
Imports System.Text
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' The commands and filter lists are built once in the constructor; after that the view reloads
''' only through the selection setters, the commands and the windows' close handlers.
''' </summary>
Public Class RechnungsListViewModel
    Inherits RechnungViewModelBase
    ''' <summary>
    ''' Data source handed to every DBLayer call and to each dialog or detail view opened from here.
    ''' </summary>
    Private m_ds As ISH.XMLStructure.ISHDataSource
    ''' <summary>
    ''' Replaced as a whole on each reload, so any RowFilter or sort must be applied again
    ''' afterwards; FilterRechnungen does this.
    ''' </summary>
    Private m_Rechnungsliste As DataView
    Private m_FilterRechnung As DataView
    ''' <summary>
    ''' Each of the Selected* fields below is written only through its property, and every property
    ''' setter starts a new query.
    ''' </summary>
    Private m_SelectedFilterRechnung As DataRowView
    Private m_FilterVorbuchnrJahr As DataView
    Private m_SelectedFilterVorbuchnrJahr As DataRowView
    Private m_FilterLiegenschaft As DataView
    Private m_SelectedFilterLiegenschaft As DataRowView
    Private m_PluginManager As ISH.PlugInLib.PlugInManager
    Private m_FilterRechnungstyp As DataView
    Private m_SelectedFilterRechnungstyp As DataRowView
    Private m_FilterSatzart As DataView
    Private m_SelectedFilterSatzart As DataRowView
    Private m_FilterInterneFirma As DataView
    Private m_SelectedFilterInterneFirma As DataRowView
    Private m_FilterFirmenName As DataView
    Private m_SelectedFilterFirmenname As DataRowView
    Private m_FilterSofortmassnahmen As DataView
    Private m_SelectedFilterSofortmassnahmen As DataRowView
    Private m_FilterQuittiert As DataView
    Private m_SelectedFilterQuittiert As DataRowView
    ''' <summary>
    ''' Policy for the whole invoice module; its AllowWrite gates new, delete and Satzarten editing,
    ''' and its GroupLevel decides whether properties are pruned by read rights.
    ''' </summary>
    Private m_secPolicy As Secure.Interface.ISecurityPolicy
    ''' <summary>
    ''' Separate policy used only for the Bereich editing command.
    ''' </summary>
    Private m_secPolicyBereich As Secure.Interface.ISecurityPolicy
    ''' <summary>
    ''' Display text such as "Anzahl: 42", set at the end of FilterRechnungen.
    ''' </summary>
    Private m_RowCount As String
    ''' <summary>
    ''' Passed unchanged as the last argument of every GetRechnungenByFilter call; it stays empty
    ''' unless outside code assigns it.
    ''' </summary>
    Public m_VorbuchNr As String = ""
    ''' <summary>
    ''' Window shared by OnNeueRechnung, the old-mask branch of OnBearbeitenRechnung and
    ''' OnSatzartenEdit; CloseThis closes whichever of these was opened last.
    ''' </summary>
    Private tWin As Window


#Region "Properites"
    Public Property Rechnungsliste() As DataView
        Get
            Return m_Rechnungsliste
        End Get
        Set(ByVal value As DataView)
            m_Rechnungsliste = value
            OnPropertyChanged("Rechnungsliste")
        End Set
    End Property

    Public Property FilterRechnung() As DataView
        Get
            Return m_FilterRechnung
        End Get
        Set(ByVal value As DataView)
            m_FilterRechnung = value
            OnPropertyChanged("FilterRechnung")
        End Set
    End Property

    ''' <summary>
    ''' Setting this, including to Nothing, runs LoadFilteredList at once, so assigning several
    ''' selections in a row runs one query per assignment.
    ''' </summary>
    Public Property SelectedFilterRechnung() As DataRowView
        Get
            Return m_SelectedFilterRechnung
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilterRechnung = value
            OnPropertyChanged("SelectedFilterRechnung")
            LoadFilteredList()
        End Set
    End Property

    Public Property FilterVorbuchnrJahr() As DataView
        Get
            Return m_FilterVorbuchnrJahr
        End Get
        Set(ByVal value As DataView)
            m_FilterVorbuchnrJahr = value
            OnPropertyChanged("FilterVorbuchnrJahr")
        End Set
    End Property

    Public Property SelectedFilterVorbuchnrJahr() As DataRowView
        Get
            Return m_SelectedFilterVorbuchnrJahr
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilterVorbuchnrJahr = value
            OnPropertyChanged("SelectedFilterVorbuchnrJahr")
            LoadFilteredList()
        End Set
    End Property


    Public Property FilterLiegenschaft() As DataView
        Get
            Return m_FilterLiegenschaft
        End Get
        Set(ByVal value As DataView)
            m_FilterLiegenschaft = value
            OnPropertyChanged("FilterLiegenschaft")
        End Set
    End Property

    Public Property SelectedFilterLiegenschaft() As DataRowView
        Get
            Return m_SelectedFilterLiegenschaft
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilterLiegenschaft = value
            OnPropertyChanged("SelectedFilterLiegenschaft")
            LoadFilteredList()
        End Set
    End Property

    Public Property FilterRechnungstyp() As DataView
        Get
            Return m_FilterRechnungstyp
        End Get
        Set(ByVal value As DataView)
            m_FilterRechnungstyp = value
            OnPropertyChanged("FilterRechnungstyp")
        End Set
    End Property

    Public Property SelectedFilterRechnungstyp() As DataRowView
        Get
            Return m_SelectedFilterRechnungstyp
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilterRechnungstyp = value
            OnPropertyChanged("SelectedFilterRechnungstyp")
            LoadFilteredList()
        End Set
    End Property

    Public Property FilterSatzart() As DataView
        Get
            Return m_FilterSatzart
        End Get
        Set(ByVal value As DataView)
            m_FilterSatzart = value
            OnPropertyChanged("FilterSatzart")
        End Set
    End Property

    Public Property SelectedFilterSatzart() As DataRowView
        Get
            Return m_SelectedFilterSatzart
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilterSatzart = value
            OnPropertyChanged("SelectedFilterSatzart")
            LoadFilteredList()
        End Set
    End Property


    Public Property FilterInterneFirma() As DataView
        Get
            Return m_FilterInterneFirma
        End Get
        Set(ByVal value As DataView)
            m_FilterInterneFirma = value
            OnPropertyChanged("FilterInterneFirma")
        End Set
    End Property

    Public Property SelectedFilterInterneFirma() As DataRowView
        Get
            Return m_SelectedFilterInterneFirma
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilterInterneFirma = value
            OnPropertyChanged("SelectedFilterInterneFirma")
            LoadFilteredList()
        End Set
    End Property


    Public Property FilterFirmenName() As DataView
        Get
            Return m_FilterFirmenName
        End Get
        Set(ByVal value As DataView)
            m_FilterFirmenName = value
            OnPropertyChanged("FilterFirmenName")
        End Set
    End Property

    Public Property SelectedFilterFirmenname() As DataRowView
        Get
            Return m_SelectedFilterFirmenname
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilterFirmenname = value
            OnPropertyChanged("SelectedFilterFirmenname")
            LoadFilteredList()
        End Set
    End Property


    Public Property FilterSofortmassnahmen() As DataView
        Get
            Return m_FilterSofortmassnahmen
        End Get
        Set(ByVal value As DataView)
            m_FilterSofortmassnahmen = value
            OnPropertyChanged("FilterSofortmassnahmen")
        End Set
    End Property

    Public Property FilterQuittiert() As DataView
        Get
            Return m_FilterQuittiert
        End Get
        Set(ByVal value As DataView)
            m_FilterQuittiert = value
            OnPropertyChanged("FilterQuittiert")
        End Set
    End Property
    Public Property SelectedFilterSofortmassnahmen() As DataRowView
        Get
            Return m_SelectedFilterSofortmassnahmen
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilterSofortmassnahmen = value
            OnPropertyChanged("SelectedFilterSofortmassnahmen")
            LoadFilteredList()
        End Set
    End Property

    Public Property SelectedFilterQuittiert() As DataRowView
        Get
            Return m_SelectedFilterQuittiert
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilterQuittiert = value
            OnPropertyChanged("SelectedFilterQuittiert")
            LoadFilteredList()
        End Set
    End Property

    Public Property RowCount() As String
        Get
            Return m_RowCount
        End Get
        Set(value As String)
            m_RowCount = value
            OnPropertyChanged("RowCount")
        End Set
    End Property

    ''' <summary>
    ''' Loads every invoice with empty filter arguments and then reapplies the text filter.
    ''' </summary>
    Private Sub LoadList()
        Rechnungsliste = DBLayer.GetAlleRechnungen(m_ds, "", "", "")
        FilterRechnungen()
    End Sub

    ''' <summary>
    ''' Reads every selected filter row into plain values and picks the GetRechnungenByFilter
    ''' variant from the invoice-kind selection. Any unselected filter keeps its default: "-1" for
    ''' the year, "" for text filters, 0 for Satzart and -1 for company and acknowledgement.
    ''' </summary>
    Public Sub LoadFilteredList()
        Try
            Dim VorbuchNrJahr As String = "-1"
            Dim LiegenschaftFilter As String = ""
            Dim RechnungstypFilter As String = ""
            Dim FilterSatzartId As Integer = 0
            Dim FirmenName As String = ""
            Dim FirmenID As Integer = -1
            Dim FilterSofortmassnahmen As String = ""
            Dim FilterQuittiert As Integer = -1

            If m_SelectedFilterVorbuchnrJahr IsNot Nothing Then
                VorbuchNrJahr = m_SelectedFilterVorbuchnrJahr("VorbuchNrJahr").ToString()
            End If
            If (SelectedFilterLiegenschaft IsNot Nothing) Then
                ' The property row whose liegID is "-1" counts as no restriction, so
                ' LiegenschaftFilter stays "" for it.
                If SelectedFilterLiegenschaft("liegID") <> "-1" Then
                    LiegenschaftFilter = SelectedFilterLiegenschaft("liegID")
                End If
            End If
            If SelectedFilterRechnungstyp IsNot Nothing Then
                RechnungstypFilter = SelectedFilterRechnungstyp("rechnungstyp")
            End If

            If SelectedFilterSatzart IsNot Nothing Then
                FilterSatzartId = SelectedFilterSatzart("satzartid")
            End If

            If SelectedFilterInterneFirma IsNot Nothing Then
                FirmenName = SelectedFilterInterneFirma("FirmaIntern")
            End If

            If SelectedFilterFirmenname IsNot Nothing Then
                FirmenID = SelectedFilterFirmenname("FirmenID")
            End If

            If SelectedFilterSofortmassnahmen IsNot Nothing Then
                FilterSofortmassnahmen = SelectedFilterSofortmassnahmen("Sofortmassnahmen")
            End If

            If SelectedFilterQuittiert IsNot Nothing Then
                ' The column holds text; "0", "1" or "2" is converted to Integer here, so the
                ' empty entry reaches the query as 0, unlike the -1 sent when nothing is selected.
                FilterQuittiert = SelectedFilterQuittiert("Quittiert")
            End If

            ' The Wert values come from LoadFilterRechnung as strings and are compared with
            ' integers by late binding. 1 and 2 choose Baurechnung or Rechnung. 3 and 4 set the
            ' first flag (open), 5 and 6 set the second (closed), and -1 ("Alle") sets the third.
            ' Any other value matches no branch and keeps the previous list.
            If m_SelectedFilterRechnung IsNot Nothing Then
                If m_SelectedFilterRechnung("wert") = 1 Then
                    ' Baurechnung
                    Rechnungsliste = DBLayer.GetRechnungenByFilter(m_ds, VorbuchNrJahr, EnumRechnungstyp.Baurechnung, False, False, False, LiegenschaftFilter, RechnungstypFilter, FilterSatzartId, FirmenName, FilterSofortmassnahmen, FirmenID, FilterQuittiert, m_VorbuchNr)
                ElseIf m_SelectedFilterRechnung("wert") = 2 Then
                    ' Rechnung
                    Rechnungsliste = DBLayer.GetRechnungenByFilter(m_ds, VorbuchNrJahr, EnumRechnungstyp.Rechnung, False, False, False, LiegenschaftFilter, RechnungstypFilter, FilterSatzartId, FirmenName, FilterSofortmassnahmen, FirmenID, FilterQuittiert, m_VorbuchNr)
                ElseIf m_SelectedFilterRechnung("wert") = 3 Then
                    Rechnungsliste = DBLayer.GetRechnungenByFilter(m_ds, VorbuchNrJahr, EnumRechnungstyp.Baurechnung, True, False, False, LiegenschaftFilter, RechnungstypFilter, FilterSatzartId, FirmenName, FilterSofortmassnahmen, FirmenID, FilterQuittiert, m_VorbuchNr)
                ElseIf m_SelectedFilterRechnung("wert") = 4 Then
                    Rechnungsliste = DBLayer.GetRechnungenByFilter(m_ds, VorbuchNrJahr, EnumRechnungstyp.Rechnung, True, False, False, LiegenschaftFilter, RechnungstypFilter, FilterSatzartId, FirmenName, FilterSofortmassnahmen, FirmenID, FilterQuittiert, m_VorbuchNr)
                ElseIf m_SelectedFilterRechnung("wert") = 5 Then
                    Rechnungsliste = DBLayer.GetRechnungenByFilter(m_ds, VorbuchNrJahr, EnumRechnungstyp.Baurechnung, False, True, False, LiegenschaftFilter, RechnungstypFilter, FilterSatzartId, FirmenName, FilterSofortmassnahmen, FirmenID, FilterQuittiert, m_VorbuchNr)
                ElseIf m_SelectedFilterRechnung("wert") = 6 Then
                    Rechnungsliste = DBLayer.GetRechnungenByFilter(m_ds, VorbuchNrJahr, EnumRechnungstyp.Rechnung, False, True, False, LiegenschaftFilter, RechnungstypFilter, FilterSatzartId, FirmenName, FilterSofortmassnahmen, FirmenID, FilterQuittiert, m_VorbuchNr)
                ElseIf m_SelectedFilterRechnung("wert") = -1 Then
                    Rechnungsliste = DBLayer.GetRechnungenByFilter(m_ds, VorbuchNrJahr, EnumRechnungstyp.Baurechnung, False, False, True, LiegenschaftFilter, RechnungstypFilter, FilterSatzartId, FirmenName, FilterSofortmassnahmen, FirmenID, FilterQuittiert, m_VorbuchNr)
                End If
            Else
                ' With no invoice kind selected, the query is the same as for "Alle". If no year
                ' is selected either, the literal "Alle" is passed instead of the "-1" default.
                If m_SelectedFilterVorbuchnrJahr Is Nothing Then
                    Rechnungsliste = DBLayer.GetRechnungenByFilter(m_ds, "Alle", EnumRechnungstyp.Baurechnung, False, False, True, LiegenschaftFilter, RechnungstypFilter, FilterSatzartId, FirmenName, FilterSofortmassnahmen, FirmenID, FilterQuittiert, m_VorbuchNr)
                Else

                    ' Because VorbuchNrJahr was read from this same row, both branches pass the
                    ' same year text here; a selected "Alle" row yields "Alle" either way.
                    If m_SelectedFilterVorbuchnrJahr("VorbuchNrJahr").ToString() = "Alle" Then
                        Rechnungsliste = DBLayer.GetRechnungenByFilter(m_ds, "Alle", EnumRechnungstyp.Baurechnung, False, False, True, LiegenschaftFilter, RechnungstypFilter, FilterSatzartId, FirmenName, FilterSofortmassnahmen, FirmenID, FilterQuittiert, m_VorbuchNr)
                    Else
                        Rechnungsliste = DBLayer.GetRechnungenByFilter(m_ds, VorbuchNrJahr, EnumRechnungstyp.Baurechnung, False, False, True, LiegenschaftFilter, RechnungstypFilter, FilterSatzartId, FirmenName, FilterSofortmassnahmen, FirmenID, FilterQuittiert, m_VorbuchNr)
                    End If
                End If
            End If
            ' The new DataView has no RowFilter yet, so the free-text filter and the row count are
            ' applied again.
            FilterRechnungen()
        Catch ex As Exception
            ' Errors are shown, so the user knows that the list does not match the filter.
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler " & vbNewLine & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Commands are created before any list is loaded. The two policies are read before the filter
    ''' loaders because LoadFilterLiegenschaft reads m_secPolicy.GroupLevel.
    ''' </summary>
    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal Pluginmanager As PlugInManager)
        m_ds = ds
        m_PluginManager = Pluginmanager
        m_NeueRechnungCommand = New DelegateCommand(Of Object)(AddressOf OnNeueRechnung, AddressOf OnCanNeueRechnung)
        m_BearbeitenCommand = New DelegateCommand(Of Object)(AddressOf OnBearbeitenRechnung, AddressOf OnCanBearbeitenRechnung)
        m_DeleteCommand = New DelegateCommand(Of Object)(AddressOf OnDeleteRechnung, AddressOf OnCanDeleteRechnung)
        m_SatzartenEdit = New DelegateCommand(Of Object)(AddressOf OnSatzartenEdit, AddressOf OnCanSatzartenEdit)
        m_BereichEdit = New DelegateCommand(Of Object)(AddressOf OnBereichEdit, AddressOf OnCanBereichEdit)
        m_SpecialReportsCommand = New DelegateCommand(Of Object)(AddressOf OnSpecialReports, AddressOf OnCanSpecialReports)
        m_secPolicy = ISHPlugIn.LROOESecurityProvider.GetInheritedSecPolicy("Rechnungsverwaltung")
        m_secPolicyBereich = ISHPlugIn.LROOESecurityProvider.GetInheritedSecPolicy("RechnungsverwaltungBereicheVerwalten")
        ' This command has no CanExecute delegate, so it is always enabled.
        m_ReloadListCommand = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnReloadList)

        ' LoadFilterVorbuchnrJahr preselects the current year, or loads all years where there is
        ' none; either runs the first query. The filter lists loaded after it still have no
        ' selection at that point, so the query uses the defaults.
        Me.LoadFilterRechnung()
        Me.LoadFilterVorbuchnrJahr()
        Me.LoadFilterLiegenschaft()
        Me.LoadFilterRechnungstyp()
        Me.LoadFilterInterneFirma()
        Me.LoadFilterFirmenname()
        Me.LoadFiltersatzart()
        Me.LoadFilterSofortmassnahmen()
        LoadFilterQuittiert()
    End Sub

    ''' <summary>
    ''' Builds the fixed invoice-kind choices; Columns.Add with only a name creates String columns,
    ''' so Wert holds "-1", "1" and so on as text.
    ''' </summary>
    Private Sub LoadFilterRechnung()
        Try
            Dim dtCompList As New DataTable
            dtCompList.Columns.Add("Wert")
            dtCompList.Columns.Add("Eintrag")

            DTAddRow(dtCompList, "-1", "Alle")
            DTAddRow(dtCompList, "1", "Baurechnungen")
            DTAddRow(dtCompList, "2", "Rechnungen")
            DTAddRow(dtCompList, "3", "offene Baurechnungen")
            DTAddRow(dtCompList, "4", "offene Rechnungen")
            DTAddRow(dtCompList, "5", "geschlossene Baurechnungen")
            DTAddRow(dtCompList, "6", "geschlossene Rechnungen")
            FilterRechnung = dtCompList.DefaultView
        Catch ex As Exception
            ' A failure leaves FilterRechnung as Nothing; the constructor then carries on with the
            ' remaining loaders.
            ISH.LogHandler.ShowError(GetType(RechnungList), "Fehler beim Laden des Filter", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Appends one row with the given Wert and Eintrag texts to a table that has both columns.
    ''' </summary>
    Private Sub DTAddRow(ByRef dt As DataTable, ByVal colValueWert As String, ByVal colEintragWert As String)
        Dim row As DataRow = dt.NewRow()
        row("Wert") = colValueWert
        row("Eintrag") = colEintragWert
        dt.Rows.Add(row)
    End Sub

    ''' <summary>
    ''' Preselects the row matching the current year. If several rows match, the last one wins and
    ''' each match triggers a reload. If none match, nothing is selected and the list loads all
    ''' years.
    ''' </summary>
    Private Sub LoadFilterVorbuchnrJahr()
        Try
            FilterVorbuchnrJahr = DBLayer.GetVorbuchnrJahrFilter(m_ds)

            ' Assigning through SelectedFilterVorbuchnrJahr rather than the field is what triggers
            ' the reload for a match.
            For Each dr As DataRowView In FilterVorbuchnrJahr

                If dr("vorbuchnrjahr").ToString() = Now.Year.ToString Then
                    SelectedFilterVorbuchnrJahr = dr
                End If
            Next
            If SelectedFilterVorbuchnrJahr Is Nothing Then LoadFilteredList()

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler beim Befüllen der Vorbuchnummerfilterbox", ex)
        End Try
    End Sub

    Private Sub LoadFilterRechnungstyp()
        Try
            ' If this query fails, FilterRechnungstyp stays Nothing, the error is shown and
            ' construction continues; the same holds for the three loaders below.
            FilterRechnungstyp = DBLayer.GetRechnungstypen(m_ds)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler beim Befüllen der Rechnungstypen", ex)
        End Try
    End Sub

    Private Sub LoadFilterInterneFirma()
        Try
            FilterInterneFirma = DBLayer.GetInterneFirmen(m_ds)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler beim Befüllen der Internen Firmen", ex)
        End Try
    End Sub

    Private Sub LoadFilterFirmenname()
        Try
            FilterFirmenName = DBLayer.GetFirmenNamen(m_ds)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler beim Befüllen der Firmennamen", ex)
        End Try
    End Sub

    Private Sub LoadFiltersatzart()
        Try
            FilterSatzart = DBLayer.GetSatzarten(m_ds)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler beim Befüllen der Satzart(Filter)", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the fixed list of immediate-measure categories in memory instead of querying them.
    ''' </summary>
    Private Sub LoadFilterSofortmassnahmen()
        Try
            Dim dt As New DataTable
            dt.Columns.Add("Sofortmassnahmen")

            Dim dr As DataRow
            dr = dt.NewRow
            ' The blank first entry produces "", the same value LoadFilteredList uses when nothing
            ' is selected, so choosing it removes this restriction.
            dr("Sofortmassnahmen") = ""
            dt.Rows.Add(dr)

            dr = dt.NewRow
            dr("Sofortmassnahmen") = "Gefahr in Verzug"
            dt.Rows.Add(dr)

            dr = dt.NewRow
            dr("Sofortmassnahmen") = "Sofortmaßnahme"
            dt.Rows.Add(dr)

            dr = dt.NewRow
            dr("Sofortmassnahmen") = "Gesetzl. Wartung"
            dt.Rows.Add(dr)

            dr = dt.NewRow
            dr("Sofortmassnahmen") = "Vertrag"
            dt.Rows.Add(dr)

            FilterSofortmassnahmen = dt.DefaultView
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler beim Befüllen der Sofortmassnahmen(Filter)", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the three acknowledgement choices. This loader has no Try, so an exception here
    ''' escapes the constructor.
    ''' </summary>
    Private Sub LoadFilterQuittiert()
        Dim dt As New DataTable
        dt.Columns.Add("Quittiert")
        dt.Columns.Add("Quittiert_Value")

        Dim dr As DataRow
        dr = dt.NewRow
        dr("Quittiert") = 0
        dr("Quittiert_Value") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("Quittiert") = 1
        dr("Quittiert_Value") = "Nur Quittierte"
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("Quittiert") = 2
        dr("Quittiert_Value") = "Nicht Quittierte"
        dt.Rows.Add(dr)

        FilterQuittiert = dt.DefaultView
    End Sub


    Private Sub LoadFilterLiegenschaft()
        Try
            Dim dt As DataTable = ISH.BLL.FMLiegenschaftsLayer.GetAlleLiegenschaften(m_ds, "Wirtschaftskoerper")
            'Check ob Rolle Rechnungsverwaltung >100 ist --> dann filtern, sonst brauch ich nicht filtern, da er eh alles sehen darf
            Dim secPolicy As Secure.Interface.ISecurityPolicy

            ' Pruning applies only above level 100; at 100 or below every property stays in the
            ' list.
            If m_secPolicy.GroupLevel > 100 Then


                Dim dtLöschDataRows As New ArrayList

                ' Rows to drop are collected first and removed after the loop, because removing
                ' rows from dt.Rows while enumerating it would raise InvalidOperationException.
                For Each dr As DataRow In dt.Rows
                    ' If the policy lookup throws for a row, that row is kept.
                    Try
                        secPolicy = ISHPlugIn.LROOESecurityProvider.GetInheritedSecPolicyProjectDependend("Rechnungsverwaltung", dr("LIEGID").ToString())
                        If Not secPolicy.AllowRead Then
                            dtLöschDataRows.Add(dr) ' Wenn nicht lesend,merken
                        End If
                    Catch
                    End Try

                Next


                ' --- nicht lesend rows, löschen
                For Each dr As DataRow In dtLöschDataRows
                    dt.Rows.Remove(dr)
                Next

            End If

            ' Called after pruning, so the row it adds is not subject to the read-right check.
            ISH.BLL.FMCommon.InsertLeerzeileToDatatable(dt, "liegid", "wirtMitLiegID", "")
            FilterLiegenschaft = dt.DefaultView
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler beim Befüllen der Liegenschaften " & ex.Message, ex)
        End Try


    End Sub


    ''' <summary>
    ''' Returns the AutoIDs of visible rows whose Report column is true, comma separated.
    ''' Enumerating the DataView yields only rows that pass the current RowFilter. For example,
    ''' flagged rows 7 and 9 give "7,9,", which is trimmed to "7,9". With none flagged the result is
    ''' "".
    ''' </summary>
    Public Function GetReportIds() As String
        Dim sReportIDs As New StringBuilder()

        For Each row As Object In Rechnungsliste
            ' A DBNull Report value turns into "" and is skipped before CBool could fail on it.
            If row("Report").ToString() <> String.Empty AndAlso CBool(row("Report")) Then
                sReportIDs.Append(row("AutoID").ToString() + ",")
            End If
        Next

        Return sReportIDs.ToString.TrimEnd(","c)
    End Function

#End Region

#Region "Neue Rechnung"
    ''' <summary>
    ''' Backing field for NeuRechnungCommand, assigned in the constructor.
    ''' </summary>
    Private m_NeueRechnungCommand As DelegateCommand(Of Object)
    ''' <summary>
    ''' Nothing in this class assigns this field, so FilterVorbuchNr returns Nothing.
    ''' </summary>
    Private m_FilterVorbuchNr As DelegateCommand(Of Object)
    Public ReadOnly Property NeuRechnungCommand() As DelegateCommand(Of Object)
        Get
            Return m_NeueRechnungCommand
        End Get
    End Property

    Public ReadOnly Property FilterVorbuchNr() As DelegateCommand(Of Object)
        Get
            Return m_FilterVorbuchNr
        End Get
    End Property

    Private Sub OnNeueRechnung(ByVal param As Object)
        Try
            ' AddNew appends a pending row to the current view; it is passed to the detail view as
            ' the record to fill, with Vorbuchnr preset to 0.
            Dim newRow As DataRowView = Rechnungsliste.AddNew()
            newRow.Item("Vorbuchnr") = 0

            ' The ShowAlteMaske setting, read as text with "False" as the default, chooses the
            ' older MainFunctions form instead of RechnungDetail.
            If ISH.PropertyService.Get(Of String)("RKVView.Rechnungsverwaltung.ShowAlteMaske", "False") = "True" Then
                Dim MF As New MainFunctions(m_ds, newRow, RechnungList.ModeEnumRechnung.Neu, m_secPolicy, m_PluginManager)
                AddHandler MF.CloseWindow, AddressOf Me.CloseThis
                tWin = New Window()
                tWin.Content = MF
                tWin.Width = MF.Width + 10
                tWin.Height = MF.Height + 62
            Else

                tWin = New Window()
                ' RechnungDetail also receives the window it is placed in.
                Dim DetailView As New RechnungDetail(m_ds, newRow, RechnungList.ModeEnumRechnung.Neu, m_secPolicy, m_PluginManager, tWin)
                AddHandler DetailView.CloseWindow, AddressOf Me.CloseThis
                tWin.Content = DetailView
                tWin.Width = DetailView.Width + 10
                tWin.Height = DetailView.Height + 42
            End If

            tWin.Title = "Neue Rechnung erstellen"
            tWin.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
            tWin.SizeToContent = SizeToContent.WidthAndHeight
            Dim helper As New System.Windows.Interop.WindowInteropHelper(tWin)
            ' Makes the first open WinForms form the owner so the dialog stays in front of the
            ' host. If no form is open, the index throws and the catch below reports it.
            helper.Owner = System.Windows.Forms.Application.OpenForms(0).Handle
            ' Blocks until the dialog closes; the list is then reloaded whether or not anything
            ' was saved.
            tWin.ShowDialog()

            LoadFilteredList()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler OnNeueRechnung " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creating invoices requires write permission on the module policy.
    ''' </summary>
    Private Function OnCanNeueRechnung(ByVal param As Object) As Boolean

        If m_secPolicy.AllowWrite Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Closes tWin, then reloads unless the content is a RechnungDetail whose
    ''' RechnungDetailViewModel reports Saved as False. An unsaved detail view therefore keeps the
    ''' list as it is, while MainFunctions and SatzartEdit always cause a reload. After a new
    ''' invoice, OnNeueRechnung reloads once more when ShowDialog returns.
    ''' </summary>
    Private Sub CloseThis()
        tWin.Close()

        If TypeOf tWin.Content Is RechnungDetail AndAlso TypeOf DirectCast(tWin.Content, RechnungDetail).DataContext Is RechnungDetailViewModel AndAlso Not DirectCast(DirectCast(tWin.Content, RechnungDetail).DataContext, RechnungDetailViewModel).Saved Then
        Else

            LoadFilteredList()
        End If
    End Sub

#End Region

#Region "RechnungBearbeiten"
    Private m_BearbeitenCommand As DelegateCommand(Of Object)
    Public ReadOnly Property BearbeitenCommand() As DelegateCommand(Of Object)
        Get
            Return m_BearbeitenCommand
        End Get
    End Property


    Private Sub OnBearbeitenRechnung(ByVal param As Object)

        Try
            ' param is the selected row, indexed by late binding, and its invoice number becomes
            ' the window title.
            Dim tabName As Object = "Rechnungsnr.: " & param("Rechnungsnr")
            ' The old mask opens modally in tWin; the new detail view opens modelessly in a
            ' separate window per call, so several invoices can be edited at once.
            If ISH.PropertyService.Get(Of String)("RKVView.Rechnungsverwaltung.ShowAlteMaske", "False") = "True" Then
                Dim MF As New MainFunctions(m_ds, param, RechnungList.ModeEnumRechnung.Bearbeiten, m_secPolicy, m_PluginManager)
                tWin = New Window()
                AddHandler MF.CloseWindow, AddressOf Me.CloseThis
                tWin.Content = MF
                tWin.Width = MF.Width + 10
                tWin.Height = MF.Height + 62
                tWin.Title = tabName
                tWin.SizeToContent = SizeToContent.WidthAndHeight
                tWin.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
                tWin.ShowDialog()
            Else
                Dim bwin As New Window()
                Dim DetailView As New RechnungDetail(m_ds, param, RechnungList.ModeEnumRechnung.Bearbeiten, m_secPolicy, m_PluginManager, bwin)
                ' The last-change text is added only when both the user and the change date are
                ' present, with the date converted by FromX8Date.
                If Not IsDBNull(param("letzteAenderungVon")) AndAlso Not IsDBNull(param("chdat")) Then
                    tabName &= "                  letzte Änderung von " & param("letzteAenderungVon") & " am " & ISH.BLL.FMCommon.FromX8Date(param("chdat"))
                End If

                ' Closes the window that hosts the view raising the event, so each modeless window
                ' closes itself instead of going through tWin.
                AddHandler DetailView.CloseWindow, Sub(sender, eventArgs)
                                                       Dim rd As RechnungDetail = CType(sender, RechnungDetail)

                                                       If TypeOf (rd.Parent) Is Window Then
                                                           CType(rd.Parent, Window).Close()
                                                       End If

                                                   End Sub

                ' Closing also fires when the user closes the window directly, so the list is
                ' reloaded only when the view model reports a save.
                AddHandler bwin.Closing, Sub(sender, eventargs)

                                             Dim RechnungFenster As RechnungDetail = CType(CType(sender, Window).Content, RechnungDetail)

                                             Dim rvm As RechnungDetailViewModel = TryCast(RechnungFenster.DataContext, RechnungDetailViewModel)

                                             If Not rvm Is Nothing Then
                                                 If rvm.Saved Then
                                                     LoadFilteredList()
                                                 End If
                                             End If


                                         End Sub
                bwin.Content = DetailView
                ' Fixed size for the modeless detail window; unlike the other windows it is not
                ' sized from its content.
                bwin.Width = 915
                bwin.Height = 820
                bwin.Title = tabName
                bwin.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
                ' Needed so a modeless WPF window opened from a WinForms host receives keyboard
                ' input.
                Forms.Integration.ElementHost.EnableModelessKeyboardInterop(bwin)
                bwin.Show()
            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler beim Bearbeiten " & vbCrLf & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Editing is always allowed here; the detail view receives m_secPolicy for its own checks.
    ''' </summary>
    Private Function OnCanBearbeitenRechnung(ByVal param As Object) As Boolean
        Return True
    End Function
#End Region

#Region "Löschen"
    Private m_DeleteCommand As DelegateCommand(Of Object)
    Public ReadOnly Property DeleteCommand() As DelegateCommand(Of Object)
        Get
            Return m_DeleteCommand
        End Get
    End Property


    ''' <summary>
    ''' param is the AutoID handed to DeleteRechnungByAutoID. The list is reloaded only when that
    ''' call returns True; on False no message appears.
    ''' </summary>
    Private Sub OnDeleteRechnung(ByVal param As Object)

        Try
            'Sicherheitsabfrage
            If MsgBox("Wollen Sie die Rechnung wirklich löschen?", vbQuestion + vbYesNo, "Rechnungsverwaltung") = MsgBoxResult.Yes Then
                If DBLayer.DeleteRechnungByAutoID(m_ds, param) Then

                    MsgBox("Löschen erfolgreich", vbInformation, "Rechnungsverwaltung")
                    LoadFilteredList()
                End If
            End If
        Catch ex As Exception
            ' Errors are only logged here, not shown as the other handlers do.
            ISH.LogHandler.LogError(GetType(RechnungsListViewModel), "Fehler beim Löschen", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Deleting requires write permission on the module policy.
    ''' </summary>
    Private Function OnCanDeleteRechnung(ByVal param As Object) As Boolean
        If m_secPolicy.AllowWrite Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Satzarten"
    Private m_SatzartenEdit As DelegateCommand(Of Object)
    Public ReadOnly Property SatzartCommand() As DelegateCommand(Of Object)
        Get
            Return m_SatzartenEdit
        End Get
    End Property

    ''' <summary>
    ''' Opens the Satzart editor modally in tWin. When it raises CloseWindow, CloseThis reloads the
    ''' invoice list because its content is not a RechnungDetail.
    ''' </summary>
    Private Sub OnSatzartenEdit(ByVal param As Object)

        Dim SL As New SatzartEdit(m_ds)
        AddHandler SL.CloseWindow, AddressOf Me.CloseThis

        tWin = New Window()
        tWin.Content = SL
        tWin.Title = "Satzarten bearbeiten"
        tWin.Width = SL.Width + 10
        tWin.Height = SL.Height + 30
        tWin.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        tWin.ShowDialog()
    End Sub

    ''' <summary>
    ''' Satzart editing requires write permission on the module policy.
    ''' </summary>
    Private Function OnCanSatzartenEdit(ByVal param As Object) As Boolean
        If m_secPolicy.AllowWrite Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "ReloadList"

    Private m_ReloadListCommand As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    ''' <summary>
    ''' The setter lets the bound command be replaced, but it does not raise PropertyChanged.
    ''' </summary>
    Public Property ReloadList() As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get

            Return m_ReloadListCommand
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            m_ReloadListCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Reruns the query with the current selections and reapplies the text filter.
    ''' </summary>
    Private Sub OnReloadList(ByVal param As Object)

        LoadFilteredList()

    End Sub
#End Region


#Region "Bereich Command"
    Private m_BereichEdit As DelegateCommand(Of Object)
    Public ReadOnly Property BereichEditCommand() As DelegateCommand(Of Object)
        Get
            Return m_BereichEdit
        End Get
    End Property

    ''' <summary>
    ''' Opens the WinForms Bereich editor modally; the invoice list is not reloaded afterwards.
    ''' </summary>
    Private Sub OnBereichEdit(ByVal param As Object)
        Try
            Dim FBE As New FBereichEdit(m_ds)
            FBE.StartPosition = Windows.Forms.FormStartPosition.CenterParent
            FBE.Text = "Bereiche/Kontodaten verwalten"
            FBE.ShowDialog()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler " & vbCrLf & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Checked against the separate Bereich policy, not the module policy.
    ''' </summary>
    Private Function OnCanBereichEdit(ByVal param As Object) As Boolean
        If m_secPolicyBereich.AllowWrite Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "SpecialReports"
    Private m_SpecialReportsCommand As DelegateCommand(Of Object)
    Public ReadOnly Property SpecialReportsCommand() As DelegateCommand(Of Object)
        Get
            Return m_SpecialReportsCommand
        End Get
    End Property

    ''' <summary>
    ''' Collects the AutoIDs of every invoice whose ispos is null, independent of the current
    ''' filters, and passes them together with GetReportIds' flagged visible rows to the report
    ''' form.
    ''' </summary>
    Private Sub OnSpecialReports(ByVal param As Object)
        Try

            Dim sReportAutoIDs As New StringBuilder()
            Dim sReportAutoIDsNotPos As String = ""


            'Where ql. NICHT genau "Rechnungstyp in Variable", da diese ja vom aufgeklappten Dropdown bestimmt wird
            Dim query1 = "select autoid from t_rv_rechnungen where ispos is null" & vbCrLf

            Dim dteditRows As DataTable = m_ds.RunQuery(query1)

            For Each editrow As DataRow In dteditRows.Rows
                ' For example, rows with autoid 3 and 5 give "3,5," and then "3,5" after the
                ' trailing comma is trimmed.
                sReportAutoIDs.Append(editrow("autoid") & ",")
            Next
            sReportAutoIDsNotPos = sReportAutoIDs.ToString.TrimEnd(","c)

            ' When the query returns no rows, only the information message is shown and no report
            ' form opens.
            If sReportAutoIDsNotPos <> String.Empty Then
                Dim reportAutoIDs As String = GetReportIds()
                Dim FReport As New FReport(m_ds, sReportAutoIDsNotPos, reportAutoIDs)
                FReport.StartPosition = Windows.Forms.FormStartPosition.CenterParent
                FReport.ShowDialog()
            Else
                MsgBox("Bitte ändern sie den Filter. Es sind keine Rechnungen ausgewählt.", MsgBoxStyle.Information, "Liegenschaftskurzinfo...")
            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RechnungsListViewModel), "Fehler " & vbCrLf & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reports are always enabled.
    ''' </summary>
    Private Function OnCanSpecialReports(ByVal param As Object) As Boolean
        Return True
    End Function
#End Region

#Region "Filter"
    Private m_FilterText As String
    ''' <summary>
    ''' The setter applies the filter before raising PropertyChanged, so bindings see the filtered
    ''' view as soon as they are notified.
    ''' </summary>
    Public Property FilterText As String
        Get
            Return m_FilterText
        End Get
        Set(ByVal value As String)
            m_FilterText = value
            FilterRechnungen()
            OnPropertyChanged("FilterText")
        End Set
    End Property

    ''' <summary>
    ''' Reapplies the filter only for a change named "Filter" and ignores other property names.
    ''' </summary>
    Private Sub OnFilterChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Filter" Then
            FilterRechnungen()
        End If
    End Sub

    ''' <summary>
    ''' Makes user text literal inside a DataView LIKE pattern: wildcard and bracket characters are
    ''' wrapped in brackets, and single quotes are doubled. For example, "50%'x" becomes "50[%]''x".
    ''' </summary>
    Private Shared Function EscapeLikeValue(ByVal value As String) As String
        Dim sb As New StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "*"c, "%"c, "["c, "]"c
                    sb.Append("[").Append(c).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the RowFilter for Rechnungsliste, applies the session sort if one is stored, and
    ''' updates RowCount. The semicolon steps turn a list such as "a;;b" into "a AND b"; here
    ''' sFilter starts empty.
    ''' </summary>
    Private Sub FilterRechnungen()
        Dim sFilter As String = ""
        sFilter = sFilter.Trim(";"c)
        Do While (sFilter.Contains(";;"))
            sFilter = sFilter.Replace(";;", ";")
        Loop
        sFilter = sFilter.Replace(";", " AND ")


        ' In VB, Nothing equals String.Empty, so before FilterText is first set no text condition
        ' is added.
        If FilterText <> String.Empty Then
            Dim sText As String = ""
            Dim sSuchText As String = EscapeLikeValue(FilterText)

            ' Builds one OR term per String, Int32, Double or DateTime column, converting
            ' non-string columns to text first; columns of any other type are not searched. For
            ' example, Rechnungsnr (String) and Betrag (Double) with the text "12" give
            ' "Rechnungsnr Like '*12*' OR CONVERT(Betrag,System.String) Like '*12*' OR ".
            For Each col As DataColumn In Rechnungsliste.Table.Columns
                If (col.DataType.FullName = GetType(String).FullName) Then
                    sText = sText & col.ColumnName & " Like '*" & sSuchText & "*' OR "
                ElseIf (col.DataType.FullName = GetType(Int32).FullName OrElse col.DataType.FullName = GetType(Double).FullName) Then
                    sText = sText & "CONVERT(" & col.ColumnName & ",System.String)" & " Like '*" & sSuchText & "*' OR "
                ElseIf (col.DataType.FullName = GetType(DateTime).FullName) Then
                    sText = sText & "CONVERT(" & col.ColumnName & ",System.String)" & " Like '*" & sSuchText & "*' OR "
                End If
            Next

            ' Drops the trailing "OR " and leaves a harmless trailing space.
            sText = sText.Substring(0, sText.Length - 3)


            If sFilter = String.Empty Then
                sFilter = sText
            Else
                ' Parentheses keep the OR chain from binding to the other conditions.
                sFilter = "(" & sFilter & ") AND (" & sText & ")"
            End If
        End If

        Rechnungsliste.RowFilter = sFilter

        ' The sort column name and direction come from the session keys Rechnungsfilter and
        ' RechnungsfilterDir, and are applied to the default collection view so the chosen sort
        ' survives a reload.
        If ISH.SessionService.Get("Rechnungsfilter") <> String.Empty Then
            Dim view = CType(CollectionViewSource.GetDefaultView(Rechnungsliste), CollectionView)
            view.SortDescriptions.Clear()
            view.SortDescriptions.Add(New ComponentModel.SortDescription(CType(ISH.SessionService.Get("Rechnungsfilter"), String), CType(ISH.SessionService.Get("RechnungsfilterDir"), ComponentModel.ListSortDirection)))
            view.Refresh()
        End If

        ' Count includes only rows that pass the RowFilter just set.
        RowCount = "Anzahl: " & Rechnungsliste.Count


    End Sub

#End Region


End Class
