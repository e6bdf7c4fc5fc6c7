' Drives the detail window of one invoice. The constructor receives the invoice as a DataRowView,
' fills every lookup list the window binds to, and then loads the invoice's notes and positions by
' its autoid, so the invoice row has to be set before those two loads. Selection setters and the
' row's own PropertyChanged events write choices back into that shared row, reload the area list
' for a project, and add a balancing position when the header net grows. Column edits in the
' positions table recompute net or gross and refresh the comparison of position sums with the
' header amounts. The save, copy and close commands write the header, notes and positions through
' DBLayer, and every editing command is enabled only while IsAllowedToWrite holds.
#Region "Imports"
Imports System.ComponentModel
Imports System.Windows
Imports ISH
Imports ISH.XMLStructure
Imports Rechnungsverwaltung.Core.DBLayer
Imports ISH.BLL
Imports System.Windows.Threading
Imports ISH.PlugInLib
Imports Secure.Interface
Imports Rechnungsverwaltung.Core.Interfaces
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.Practices
#End Region

Partial Public Class RechnungDetailViewModel
    Inherits RechnungMainViewModel

#Region "Variablen"
    ''' <summary>
    ''' Data source handed to the constructor; every lookup, save and ad hoc query in this class
    ''' runs through it.
    ''' </summary>
    Private m_ds As ISHDataSource
    ''' <summary>
    ''' Neu or Bearbeiten. It decides insert versus update in OnSave and OnAbschliessen, which firm
    ''' list LoadFirmen fetches, and whether ValidateRechnung runs its duplicate checks. A
    ''' successful insert switches it to Bearbeiten.
    ''' </summary>
    Private m_Status As RechnungList.ModeEnumRechnung
    Private m_selectProjektNR As DataView
    Private m_selectedProjektNR As DataRowView
    Private m_SelectFirmen As DataView
    Private m_SelectedFirma As DataRowView
    Private m_SelectFirmenIntern As DataView
    Private m_SelectedFirmaIntern As DataRowView
    Private m_SelectLiegenschaft As DataView
    Private m_SelectedLiegenschaft As DataRowView
    Private m_SelectKostenstelle As DataView
    Private m_SelectedKostenstelle As DataRowView
    Private m_SelectAuftraege As DataView
    Private m_SelectedAuftraege As DataRowView
    Private m_SelectRechnungstypen As DataView
    Private m_SelectedRechnungstyp As DataRowView
    Private m_SelectSofortmassnahmen As DataView
    Private m_SelectedSofortmassnahmen As DataRowView
    Private m_SelectSatzarten As DataView
    Private m_SelectedSatzart As DataRowView
    Private m_SelectSubkonto As DataView
    Private m_SelectedSubkonto As DataRowView
    Private m_SelectBereiche As DataView
    Private m_SelectedBereich As DataRowView
    Private m_SelectAuftrag As DataView
    ''' <summary>
    ''' Holds the id returned by the order selection forms as text; OnAddZuwAuftragsnr compares it
    ''' with 0 and converts it with CLng.
    ''' </summary>
    Private m_SelectedAuftrag As String
    Private m_SelectKostenart As DataView
    Private m_SelectJahre As DataView
    Private m_SelectedJahr As DataRowView
    Private m_Dienststellen As DataView
    Private m_Zustatzinfos As DataView
    Private m_RechPos As DataView
    Private m_AuftragNrPos As String
    Private m_UserID As Integer
    ''' <summary>
    ''' Write permission for invoices; IsAllowedToWrite combines its AllowWrite with the invoice's
    ''' acknowledgement flag.
    ''' </summary>
    Private m_secPolicy As ISecurityPolicy
    ''' <summary>
    ''' Invoice number captured in OnRechnungAnzeigen; OrdnerDurchsuchen opens files whose middle
    ''' name part equals it.
    ''' </summary>
    Private m_Rechnungsnr As String = ""
    ''' <summary>
    ''' Set once OrdnerDurchsuchen has started at least one matching file.
    ''' </summary>
    Private m_RechnungGeoeffnet As Boolean = False
    ''' <summary>
    ''' Starts True, so a new invoice's type selector stays locked until the first save unlocks it
    ''' for a group level of 500 or lower. For an existing invoice the constructor unlocks it.
    ''' </summary>
    Private m_RechnungsTypeReadOnly As Boolean = True
    ''' <summary>
    ''' Personnel number of the clerk as loaded with the invoice; OnPersonauswahl prefills the
    ''' selector with it.
    ''' </summary>
    Private m_pnr As String = ""
    ''' <summary>
    ''' Net sum of the positions rounded to cents, refreshed by
    ''' CheckRechnungPosSummenComparedToField and read by the Nettobetrag change handler to size a
    ''' balancing position.
    ''' </summary>
    Private m_SummeNettoPos As Decimal = 0
    ''' <summary>
    ''' Declared WithEvents, so m_LoadRechnung_PropertyChanged follows whichever row is assigned:
    ''' assigning a new row detaches the handler from the old one and attaches it to the new one.
    ''' </summary>
    Private WithEvents m_LoadRechnung As DataRowView
    ''' <summary>
    ''' Category and word ids, passed to the document layer in the constructor and to the document
    ''' form in OnRechnungAnzeigen.
    ''' </summary>
    Private m_CatID As Integer = 2060
    Private m_WID As Integer = 10
    ''' <summary>
    ''' Plugin manager handed on to the document form.
    ''' </summary>
    Private m_PluginManager As PlugInManager
    ''' <summary>
    ''' Policy inherited under the name below. Its group level and write flag gate the default-notes
    ''' dialog, the type selector, and the reset of notes when the type changes.
    ''' </summary>
    Private m_SecPolicyZusatzinfoDefault As ISHPlugIn.LROOESecurityPolicy
    ''' <summary>
    ''' Name under which the default-notes policy is looked up in the constructor.
    ''' </summary>
    Public Const ProvidedNameRechnungsverwaltungAddDefaultInformation As String = "Rechnungsverwaltung_AddDefaultInformation"
    ''' <summary>
    ''' Caption shown before the first sum check; CheckRechnungPosSummenComparedToField replaces it
    ''' with the formatted net and gross sums.
    ''' </summary>
    Private m_PosSumText As String = "Summe Pos.:"
    ''' <summary>
    ''' Owning window; OnSave rewrites its title with the invoice number and the last change.
    ''' </summary>
    Private m_twin As Window
    ''' <summary>
    ''' Re-entry guard for RechPosColValueChanged. Writing the computed gross or net raises
    ''' ColumnChanged again, and while this is True that nested call does nothing.
    ''' </summary>
    Private m_RejectEvent As Boolean
    ''' <summary>
    ''' True except while a declined type change is being undone; the SelectedRechnungstyp setter
    ''' only resets notes while it is True.
    ''' </summary>
    Private m_AllowUpdate As Boolean
#End Region

#Region "Properties"
    Public Property SelectProjektNr() As DataView
        Get
            Return m_selectProjektNR
        End Get
        Set(ByVal value As DataView)
            m_selectProjektNR = value
            OnPropertyChanged("SelectProjektNr")
        End Set
    End Property
    ''' <summary>
    ''' Choosing a project writes its number into the invoice row, reloads the area list for that
    ''' project and looks up its name for the Projektname field. An unknown project number leaves
    ''' the name empty. Setting Nothing only raises the change notice and leaves the row alone.
    ''' </summary>
    Public Property SelectedProjektNr() As DataRowView
        Get
            Return m_selectedProjektNR
        End Get
        Set(ByVal value As DataRowView)
            m_selectedProjektNR = value
            OnPropertyChanged("SelectedProjektNr")
            If value IsNot Nothing Then
                m_LoadRechnung("ProjektNr") = value("ProjektNr")
                LoadBereicheProjektstammdaten(CStr(value("ProjektNr")))
                Dim Projektdaten = DBLayer.GetProjektInfoByProjektnr(m_ds, CStr(m_selectedProjektNR("ProjektNr")))
                If Projektdaten Is Nothing Then
                    LoadRechnung("Projektname") = ""
                Else
                    LoadRechnung("Projektname") = Projektdaten.Item("Projektname").ToString
                End If
                ' Raised so bindings that go through LoadRechnung re-read the fields written
                ' above.
                OnPropertyChanged("LoadRechnung")
            End If
        End Set
    End Property
    Public Property SelectFirmen() As DataView
        Get
            Return m_SelectFirmen
        End Get
        Set(ByVal value As DataView)
            m_SelectFirmen = value
            OnPropertyChanged("SelectFirmen")
        End Set
    End Property
    Public Property SelectedFirma() As DataRowView
        Get
            Return m_SelectedFirma
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFirma = value
            OnPropertyChanged("SelectedFirma")
        End Set
    End Property
    Public Property SelectKostenart() As DataView
        Get
            Return m_SelectKostenart
        End Get
        Set(ByVal value As DataView)
            m_SelectKostenart = value
            OnPropertyChanged("SelectKostenart")
        End Set
    End Property
    Public Property SelectFirmenIntern() As DataView
        Get
            Return m_SelectFirmenIntern
        End Get
        Set(ByVal value As DataView)
            m_SelectFirmenIntern = value
            OnPropertyChanged("SelectFirmenIntern")
        End Set
    End Property
    Public Property SelectedFirmaIntern() As DataRowView
        Get
            Return m_SelectedFirmaIntern
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFirmaIntern = value
            OnPropertyChanged("SelectedFirmaIntern")
        End Set
    End Property
    Public Property SelectLiegenschaft() As DataView
        Get
            Return m_SelectLiegenschaft
        End Get
        Set(ByVal value As DataView)
            m_SelectLiegenschaft = value
            OnPropertyChanged("SelectLiegenschaft")
        End Set
    End Property
    Public Property SelectedLiegenschaft() As DataRowView
        Get
            Return m_SelectedLiegenschaft
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedLiegenschaft = value
            OnPropertyChanged("SelectedLiegenschaft")
        End Set
    End Property
    Public Property SelectKostenstelle() As DataView
        Get
            Return m_SelectKostenstelle
        End Get
        Set(ByVal value As DataView)
            m_SelectKostenstelle = value
            OnPropertyChanged("SelectKostenstelle")
        End Set
    End Property
    Public Property SelectAuftraege() As DataView
        Get
            Return m_SelectAuftraege
        End Get
        Set(ByVal value As DataView)
            m_SelectAuftraege = value
            OnPropertyChanged("SelectAuftraege")
        End Set
    End Property
    Public Property SelectedKostenstelle() As DataRowView
        Get
            Return m_SelectedKostenstelle
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedKostenstelle = value
            OnPropertyChanged("SelectedKostenstelle")
        End Set
    End Property
    Public Property SelectRechnungstypen() As DataView
        Get
            Return m_SelectRechnungstypen
        End Get
        Set(ByVal value As DataView)
            m_SelectRechnungstypen = value
            OnPropertyChanged("SelectRechnungstypen")
        End Set
    End Property
    ''' <summary>
    ''' Keeps the previous type in tmp. While m_AllowUpdate is True, a type change lets
    ''' UpdateZusatzInfoByRechnungsType replace the notes with the new type's defaults; if the user
    ''' declines, that method clears m_AllowUpdate and the old type is put back.
    ''' </summary>
    Public Property SelectedRechnungstyp() As DataRowView
        Get
            Return m_SelectedRechnungstyp
        End Get
        Set(ByVal value As DataRowView)
            Dim tmp As DataRowView = m_SelectedRechnungstyp
            m_SelectedRechnungstyp = value
            If m_AllowUpdate Then
                UpdateZusatzInfoByRechnungsType()
                If Not m_AllowUpdate Then
                    ' The old value is restored through the dispatcher, so it is applied after the
                    ' current set and its binding update have finished. During that restoring set
                    ' m_AllowUpdate is still False, so the notes are not touched again; only
                    ' afterwards is the flag set back to True.
                    Dim d = System.Windows.Threading.Dispatcher.CurrentDispatcher
                    d.BeginInvoke(Sub()
                                      SelectedRechnungstyp = tmp
                                      m_AllowUpdate = True
                                  End Sub)
                End If
            End If

            OnPropertyChanged("SelectedRechnungstyp")
        End Set
    End Property
    Public Property SelectSofortmassnahmen() As DataView
        Get
            Return m_SelectSofortmassnahmen
        End Get
        Set(ByVal value As DataView)
            m_SelectSofortmassnahmen = value
            OnPropertyChanged("SelectSofortmassnahmen")
        End Set
    End Property
    Public Property SelectedSofortmassnahmen() As DataRowView
        Get
            Return m_SelectedSofortmassnahmen
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedSofortmassnahmen = value
            OnPropertyChanged("SelectedSofortmassnahmen")
        End Set
    End Property
    Public Property SelectSatzarten() As DataView
        Get
            Return m_SelectSatzarten
        End Get
        Set(ByVal value As DataView)
            m_SelectSatzarten = value
            OnPropertyChanged("SelectSatzarten")
        End Set
    End Property
    Public Property SelectSubkonto() As DataView
        Get
            Return m_SelectSubkonto
        End Get
        Set(ByVal value As DataView)
            m_SelectSubkonto = value
            OnPropertyChanged("SelectSubkonto")
        End Set
    End Property
    Public Property SelectedSubkonto() As DataRowView
        Get
            Return m_SelectedSubkonto
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedSubkonto = value
            OnPropertyChanged("SelectedSubkonto")
        End Set
    End Property
    Public Property SelectAuftrag() As DataView
        Get
            Return m_SelectAuftrag
        End Get
        Set(ByVal value As DataView)
            m_SelectAuftrag = value
            OnPropertyChanged("SelectAuftrag")
        End Set
    End Property
    ''' <summary>
    ''' Text id from the order selection forms, assigned after each dialog whatever its result.
    ''' </summary>
    Public Property SelectedAuftrag() As String
        Get
            Return m_SelectedAuftrag
        End Get
        Set(ByVal value As String)
            m_SelectedAuftrag = value
            OnPropertyChanged("SelectedAuftrag")
            If value IsNot Nothing Then
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overrides the base property. The row it returns is the shared record that the selection
    ''' setters, the validation and every save path read and write.
    ''' </summary>
    Public Overrides Property LoadRechnung() As DataRowView
        Get
            Return m_LoadRechnung
        End Get
        Set(ByVal value As DataRowView)
            m_LoadRechnung = value
            OnPropertyChanged("LoadRechnung")
        End Set
    End Property
    Public Property AuftragNrPos() As String
        Get
            Return m_AuftragNrPos
        End Get
        Set(ByVal value As String)
            m_AuftragNrPos = value
            OnPropertyChanged("AuftragNrPos")
        End Set
    End Property
    Public Property Zustatzinfos() As DataView
        Get
            Return m_Zustatzinfos
        End Get
        Set(ByVal value As DataView)
            m_Zustatzinfos = value
            OnPropertyChanged("Zustatzinfos")
        End Set
    End Property
    Public Property RechPos() As DataView
        Get
            Return m_RechPos
        End Get
        Set(ByVal value As DataView)
            m_RechPos = value
            OnPropertyChanged("RechPos")
        End Set
    End Property
    Public Property SelectBereiche() As DataView
        Get
            Return m_SelectBereiche
        End Get
        Set(ByVal value As DataView)
            m_SelectBereiche = value
            OnPropertyChanged("SelectBereiche")
        End Set
    End Property
    Public Property SelectedBereich() As DataRowView
        Get
            Return m_SelectedBereich
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedBereich = value
            OnPropertyChanged("SelectedBereich")

            ' When an area is chosen, its description is fetched by symbol and by the row's
            ' projektnr column and stored in Bereichtext, or an empty text when nothing is found;
            ' the symbol itself goes into the invoice's Bereich field.
            If m_SelectedBereich IsNot Nothing Then
                Dim tBereich As DataRow
                tBereich = DBLayer.GetBereichsBeschreibungByID(m_ds, CStr(m_SelectedBereich("Symbol")), value("projektnr").ToString)
                If tBereich Is Nothing Then
                    LoadRechnung("Bereichtext") = ""
                Else
                    LoadRechnung("Bereichtext") = tBereich.Item("Beschreibung").ToString
                End If
                m_LoadRechnung("Bereich") = m_SelectedBereich("Symbol")
                OnPropertyChanged("LoadRechnung")
            End If
        End Set
    End Property
    Public Property SelectJahre() As DataView
        Get
            Return m_SelectJahre
        End Get
        Set(ByVal value As DataView)
            m_SelectJahre = value
            OnPropertyChanged("SelectJahre")
        End Set
    End Property
    Public Property SelectedJahr() As DataRowView
        Get
            Return m_SelectedJahr
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedJahr = value
            OnPropertyChanged("SelectedJahr")
        End Set
    End Property
    Public Property Dienststellen() As DataView
        Get
            Return m_Dienststellen
        End Get
        Set(ByVal value As DataView)
            m_Dienststellen = value
            OnPropertyChanged("Dienststellen")
        End Set
    End Property
    ''' <summary>
    ''' Bound to the type selector's read-only state; see m_RechnungsTypeReadOnly for when it is
    ''' cleared.
    ''' </summary>
    Public Property RechnungsTypeReadOnly() As Boolean
        Get
            Return m_RechnungsTypeReadOnly
        End Get
        Set(ByVal value As Boolean)
            m_RechnungsTypeReadOnly = value
            OnPropertyChanged("RechnungsTypeReadOnly")
        End Set
    End Property
    ''' <summary>
    ''' Sum caption for the positions grid, set only by CheckRechnungPosSummenComparedToField, which
    ''' also raises its change notice.
    ''' </summary>
    Public ReadOnly Property PosSumText As String
        Get
            Return m_PosSumText
        End Get

    End Property
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal ds As ISHDataSource, ByVal Rechnung As DataRowView, ByVal status As RechnungList.ModeEnumRechnung, ByVal secPolicy As ISecurityPolicy, ByVal pluginmanager As PlugInManager, ByVal twin As Window)

        ' Commands are created before any data loads, because the loads below call
        ' RaiseCanExecuteChanged on them; LoadRechPos does so for AddZuwAuftragsnrPosCommand.
        m_CommandCancel = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnCancel)
        m_CommandAbschliessen = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAbschliessen, AddressOf OnCanAbschliessen)
        ' Allows the first type selection, including the default chosen for a new invoice, to
        ' reset the notes.
        m_AllowUpdate = True
        m_ds = ds
        m_Status = status
        m_secPolicy = secPolicy
        m_PluginManager = pluginmanager
        m_twin = twin

        m_PersonauswahlCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnPersonauswahl, AddressOf OnCanPersonauswahl)
        m_CommandCancel = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnCancel, AddressOf OnCanCancel)

        m_RechnungAnzeigenCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnRechnungAnzeigen, AddressOf OnCanRechnungAnzeigen)
        m_DeleteZusatzInfoCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnDeleteZusatzInfo, AddressOf OnCanDeleteZusatzInfo)
        m_NewProjektNrCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnNewProjektNrCommand, AddressOf OnCanNewProjektNrCommand)
        m_NewZusatzRowCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnNewZusatzRow, AddressOf OnCanNewZusatzRow)
        m_EditZusatzDefaultCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnEditZusatzDefault, AddressOf OnCanEditZusatzDefault)
        m_DeleteRechnungsPositionCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnDeleteRechnungsPosition, AddressOf OnCanDeleteRechnungsPos)
        m_NewRechnungPositionCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnNewRechnungPos, AddressOf OnCanNewRechnungPos)
        m_AddZuwAuftragsnr = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAddZuwAuftragsnr, AddressOf OnCanAddZuwAuftragsnr)
        m_AddZuwAuftragsnrPosCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf ONAddZuwAuftragsNrPos, AddressOf OnCanAddZuwAuftragsnrPos)

        ' Save and Copy run the same OnSave and differ only in their can-execute function, which
        ' sets m_Copy to False or True and so makes OnSave update the invoice or insert a new one.
        m_SaveCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanSave)
        m_CopyCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanCopy)
        m_ShowAuftragCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnShowAuftrag, AddressOf OnCanShowAuftrag)

        ' Policy read once here; its group level decides, below and in OnSave, whether the type
        ' may be changed.
        m_SecPolicyZusatzinfoDefault = ISHPlugIn.LROOESecurityProvider.GetInheritedSecPolicy(ProvidedNameRechnungsverwaltungAddDefaultInformation)
        ' Calls the document layer with the category and word ids that are later passed to the
        ' document form.
        ISH.BLL.FMDocuments.CreateCategory(m_ds, m_CatID, "Rechnungsverwaltung", "RECHNUNGSVERWALTUNG", "Rechnungsverwaltung")
        ISH.BLL.FMDocuments.CreateWord(m_ds, m_CatID, m_WID, "RECHNUNGSVERWALTUNG")

        ' Lookup lists are filled first. None of them reads the invoice row except the area list,
        ' which sees no row yet and loads the areas for an empty project number.
        LoadProjektnr()
        LoadFirmen()
        LoadFirmenIntern()
        LoadLiegenschaft()
        LoadKostenstellen()
        LoadRechnungstypen()
        LoadSatzart()
        LoadSubkonto()
        ' Only remembers the clerk number for the person selector; the row is not changed.
        LoadSachbearbeiter(Rechnung)
        LoadBereicheProjektstammdaten("")
        LoadDienststellen()
        LoadJahre()
        LoadSofortmassnahmen()
        LoadKostenart()
        ' A stored invoice gets its order assignment text rebuilt from the database, replacing
        ' whatever the row held in that field.
        If Not IsDBNull(Rechnung("autoid")) Then
            Rechnung("auftragsnr") = DBLayer.GetAuftragNummerTextFromRechnungId(ds, Rechnung("autoid"))

        End If
        ' A missing manual flag is set to False, so bound check boxes and later saves see a
        ' Boolean.
        If IsDBNull(Rechnung("manuell")) Then
            Rechnung("manuell") = False
        End If

        ' Must come before the next three calls: the area list now uses the invoice's project, and
        ' notes and positions are loaded by the invoice's autoid.
        LoadRechnung = Rechnung
        LoadBereicheProjektstammdaten("")
        LoadZusatzinfos()
        LoadRechPos()

        ' For a new invoice the default type from the settings is selected. Because the notes are
        ' already loaded and m_AllowUpdate is True, this selection can already replace them with
        ' that type's defaults. Without a matching default, the first listed type's id is stored.
        If m_Status = RechnungList.ModeEnumRechnung.Neu Then
            SelectDefaultRechnungsTyp()
            If SelectedRechnungstyp Is Nothing Then
                LoadRechnung("Rechnungstyp") = SelectRechnungstypen(0)("Autoid")
            Else
                LoadRechnung("Rechnungstyp") = SelectedRechnungstyp("Autoid")
            End If
            ' Rechnung and LoadRechnung are the same row here, so this sets the header's manual
            ' flag to False for every new invoice.
            Rechnung("Manuell") = False

        Else
            ' An existing invoice unlocks the type selector when the default-notes policy has a
            ' group level of 500 or lower; a new one stays locked until its first save.
            If m_SecPolicyZusatzinfoDefault.GroupLevel <= 500 Then
                RechnungsTypeReadOnly = False
            End If
        End If
    End Sub
#End Region

#Region "Fill Datasets"
    ''' <summary>
    ''' Project list showing number plus name, ordered by number, with a blank first row. On any
    ''' failure the error is logged and the list keeps its previous value.
    ''' </summary>
    Private Sub LoadProjektnr()
        Try
            Dim sqlquery As String = "select projektnr,projektnr + ' / ' + projektname as SelectProjektMitBez from t_baup_projektdaten order by projektnr"
            Dim lstResult As DataTable = m_ds.RunQuery(sqlquery)

            InsertLeerzeileToDatatable(lstResult, "projektnr", "projektnr")

            SelectProjektNr = lstResult.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Firms for the firm selector. A new invoice and an edited one ask GetAlleFirmen with a
    ''' different first flag; any other status keeps the empty table, so the selector shows nothing.
    ''' </summary>
    Private Sub LoadFirmen()
        Try
            Dim FirmenDatatable As New DataTable
            If m_Status = RechnungList.ModeEnumRechnung.Neu Then
                FirmenDatatable = ISH.BLL.FMFirmen.GetAlleFirmen(m_ds, True, True)
            ElseIf m_Status = RechnungList.ModeEnumRechnung.Bearbeiten Then
                FirmenDatatable = ISH.BLL.FMFirmen.GetAlleFirmen(m_ds, False, True)
            End If

            SelectFirmen = FirmenDatatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Internal firms, bound as returned.
    ''' </summary>
    Private Sub LoadFirmenIntern()
        Try
            Dim FirmenDatatable As DataTable = DBLayer.GetAlleFirmenIntern(m_ds)
            SelectFirmenIntern = FirmenDatatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Properties with their objects, given a blank row whose key is -1 and sorted by the combined
    ''' name.
    ''' </summary>
    Private Sub LoadLiegenschaft()
        Try
            Dim LiegenschaftDatatable As DataTable = FMObjektLayer.GetAlleObjekteMitLiegenschaftenMitAllenObjekten(m_ds, True)
            InsertLeerzeileToDatatable(LiegenschaftDatatable, "RKVID", "Wirtschaftskoerper")
            LiegenschaftDatatable.DefaultView.Sort = "namegesamt"
            SelectLiegenschaft = LiegenschaftDatatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Cost centres with a blank first row keyed -1.
    ''' </summary>
    Private Sub LoadKostenstellen()
        Try
            Dim KostenstellenDatatable As DataTable = DBLayer.GetAlleKostenstellen(m_ds)
            InsertLeerzeileToDatatable(KostenstellenDatatable, "ID", "KostenstelleLang")
            SelectKostenstelle = KostenstellenDatatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Sub LoadAuftraege()
        Try
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reads the clerk number from the invoice row into m_pnr. A DBNull keeps the empty default,
    ''' and any error is ignored.
    ''' </summary>
    Private Sub LoadSachbearbeiter(ByRef tRechnung As DataRowView)
        Try
            If Not IsDBNull(tRechnung("Sachbearbeiter")) Then
                m_pnr = tRechnung("Sachbearbeiter")
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Invoice types as returned by DBLayer. No blank row is added, so index 0 is a real type,
    ''' which the constructor uses for its fallback.
    ''' </summary>
    Private Sub LoadRechnungstypen()
        Try
            SelectRechnungstypen = DBLayer.GetAlleRechnungstypen(m_ds)
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Record types with a blank row whose SatzartID is -1; ValidateRechnung treats -1 as no record
    ''' type chosen for a construction invoice.
    ''' </summary>
    Private Sub LoadSatzart()
        Try
            Dim SatzartDatatable As DataTable = DBLayer.GetAlleSatzarten(m_ds)
            InsertLeerzeileToDatatable(SatzartDatatable, "SatzartID", "SatzartDisplay")
            SelectSatzarten = SatzartDatatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Accounts for the sub-account selector, bound as returned.
    ''' </summary>
    Private Sub LoadSubkonto()
        Try
            Dim SubkontoDatatable As DataTable = DBLayerKonto.GetKontoAlle(m_ds)
            SelectSubkonto = SubkontoDatatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the areas that can be chosen for a project. An empty projektnr is replaced by the
    ''' invoice's own project number when there is one. Without an invoice row, all areas are loaded
    ''' with an empty project filter.
    ''' </summary>
    Private Sub LoadBereicheProjektstammdaten(ByVal projektnr As String)
        Try
            If projektnr = String.Empty AndAlso m_LoadRechnung IsNot Nothing AndAlso Not IsDBNull(m_LoadRechnung("projektnr")) Then
                projektnr = m_LoadRechnung("projektnr")
            End If
            If m_LoadRechnung Is Nothing Then
                Dim BereicheDatatable As DataTable = DBLayer.GetAlleBereiche(m_ds, "")
                InsertLeerzeileToDatatable(BereicheDatatable, "Symbol", "Symbol")
                SelectBereiche = BereicheDatatable.DefaultView
            Else

                ' The project check reads the row, not the argument, so a DBNull project in the
                ' row clears the list to Nothing even when a number was passed.
                If Not IsDBNull(m_LoadRechnung("ProjektNr")) Then
                    Dim BereicheDatatable As DataTable = DBLayer.GetAlleBereiche(m_ds, projektnr)
                    InsertLeerzeileToDatatable(BereicheDatatable, "Symbol", "Symbol")
                    Dim bereichWert As String = ""
                    ' The stored area is read before the list is replaced and written back after,
                    ' so the invoice keeps its area even if a bound selector changes the field
                    ' when its item source changes.
                    If Not IsDBNull(m_LoadRechnung("bereich")) Then
                        bereichWert = m_LoadRechnung("bereich")
                        SelectBereiche = BereicheDatatable.DefaultView
                        m_LoadRechnung("bereich") = bereichWert
                    Else
                        SelectBereiche = BereicheDatatable.DefaultView
                    End If


                Else
                    SelectBereiche = Nothing
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fixed year list from 1990 through 2030, 41 rows. The column is added without a type, so it
    ''' holds the years as text.
    ''' </summary>
    Private Sub LoadJahre()
        Try
            Dim Datatable As New DataTable
            Datatable.Columns.Add("Jahr")
            For index = 1990 To 2030
                Dim row As DataRow
                row = Datatable.NewRow
                row("Jahr") = index
                Datatable.Rows.Add(row)
            Next
            SelectJahre = Datatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler beim Laden der Jahre", ex)
        End Try
    End Sub
    ''' <summary>
    ''' AcceptChanges marks the loaded rows unchanged, so they carry no pending additions.
    ''' </summary>
    Private Sub LoadDienststellen()
        Try
            Dim DienststelleDatatable As DataTable = DBLayer.GetDienststellen(m_ds)
            DienststelleDatatable.AcceptChanges()
            Dienststellen = DienststelleDatatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed choices for the immediate-measure field: a blank entry first, then five named kinds.
    ''' </summary>
    Private Sub LoadSofortmassnahmen()
        Try
            Dim Datatable As New DataTable
            Dim row As DataRow
            Datatable.Columns.Add("Sofortmassnahmen")
            row = Datatable.NewRow
            row("Sofortmassnahmen") = ""
            Datatable.Rows.Add(row)
            row = Datatable.NewRow
            row("Sofortmassnahmen") = "Gefahr in Verzug"
            Datatable.Rows.Add(row)

            row = Datatable.NewRow
            row("Sofortmassnahmen") = "Sofortmaßnahme"
            Datatable.Rows.Add(row)
            row = Datatable.NewRow
            row("Sofortmassnahmen") = "Gesetzl. Wartung"
            Datatable.Rows.Add(row)
            row = Datatable.NewRow
            row("Sofortmassnahmen") = "Vertrag"
            Datatable.Rows.Add(row)
            row = Datatable.NewRow
            row("Sofortmassnahmen") = "Rahmenvereinbarung"
            Datatable.Rows.Add(row)

            SelectSofortmassnahmen = Datatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try


    End Sub
    ''' <summary>
    ''' Notes of the invoice, fetched by its autoid; an unsaved invoice with a DBNull autoid asks
    ''' for id 0. Each new table gets ZusatzInfoChanged, so every added or edited note is checked.
    ''' </summary>
    Private Sub LoadZusatzinfos()
        Try
            Dim RechnungID As Integer = 0
            If Not IsDBNull(LoadRechnung.Row("autoid")) Then
                RechnungID = LoadRechnung.Row("autoid")
            End If
            Dim infoDataTable As DataTable = DBLayer.GetRechnungZusatzinfo(m_ds, RechnungID)
            Zustatzinfos = infoDataTable.DefaultView
            AddHandler infoDataTable.RowChanged, AddressOf ZusatzInfoChanged
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Cost types as returned, without a blank row.
    ''' </summary>
    Private Sub LoadKostenart()
        Try
            Dim Datatable As DataTable = DBLayer.GetKostenarten(m_ds)
            SelectKostenart = Datatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Positions of the invoice by autoid, or 0 when unsaved. RowChanging checks the invoice number
    ''' per row, and ColumnChanged keeps net and gross in step. The sums are then compared with the
    ''' header and the position order command is re-evaluated. OnSave calls this again after saving,
    ''' so the view then shows the stored positions.
    ''' </summary>
    Private Sub LoadRechPos()
        Try
            Dim RechnungID As Integer = 0
            If Not IsDBNull(LoadRechnung.Row("autoid")) Then
                RechnungID = LoadRechnung.Row("autoid")
            End If
            Dim RechPosDatatable As DataTable = DBLayer.GetPositionenByRechnungsID(m_ds, RechnungID)
            RechPos = RechPosDatatable.DefaultView
            AddHandler RechPosDatatable.RowChanging, AddressOf RechPosChanged
            AddHandler RechPosDatatable.ColumnChanged, AddressOf RechPosColValueChanged
            CheckRechnungPosSummenComparedToField()
            AddZuwAuftragsnrPosCommand.RaiseCanExecuteChanged()
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Orders and their positions for selection, bound to SelectAuftrag.
    ''' </summary>
    Private Sub LoadAuftrag()
        Try
            Dim AuftragDatatable As DataTable = ISH.BLL.FMAuftragsverwaltung.GetAuftragAndPositionsForSelection(m_ds)
            SelectAuftrag = AuftragDatatable.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub

#End Region

#Region "RowChanged Events and Validate"
    ''' <summary>
    ''' Runs after each note row change. Errors are cleared first, then a live row with an empty or
    ''' DBNull Info gets a column error; ValidateRechnung refuses to save while any note row has
    ''' one. Deleted and detached rows are skipped because their current values cannot be read.
    ''' </summary>
    Private Sub ZusatzInfoChanged(sender As Object, e As DataRowChangeEventArgs)
        If e.Row IsNot Nothing Then
            e.Row.ClearErrors()
            If Not e.Row.RowState = DataRowState.Deleted AndAlso Not e.Row.RowState = DataRowState.Detached Then
                If IsDBNull(e.Row("Info")) OrElse e.Row("Info") = "" Then
                    e.Row.SetColumnError("Info", "Die Information muss ausgefüllt sein!")
                End If

            End If

        End If


    End Sub
    ''' <summary>
    ''' Runs before a position row change is committed. Errors are cleared, then a live row with an
    ''' empty or DBNull RechnungsNr gets a column error on that field.
    ''' </summary>
    Private Sub RechPosChanged(sender As Object, e As DataRowChangeEventArgs)
        If e.Row IsNot Nothing Then
            e.Row.ClearErrors()
            If Not e.Row.RowState = DataRowState.Deleted AndAlso Not e.Row.RowState = DataRowState.Detached Then
                If IsDBNull(e.Row("RechnungsNr")) OrElse e.Row("RechnungsNr") = "" Then
                    e.Row.SetColumnError("RechnungsNr", "Die Rechnungsnummer muss ausgefüllt sein!")
                End If

            End If

        End If
    End Sub
    ''' <summary>
    ''' Keeps a position's net and gross consistent with its VAT rate after a column changes. The
    ''' changed column's new value comes from ProposedValue and the other two from the row; DBNull
    ''' counts as 0.
    ''' </summary>
    Private Sub RechPosColValueChanged(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        If m_RejectEvent = False Then
            m_RejectEvent = True
            Dim cntNetto As String = "nettobetrag"
            Dim cntBrutto As String = "bruttobetrag"
            Dim cntMwSt As String = "mwst"
            Try
                Dim vNetto As Decimal = 0
                Dim vBrutto As Decimal = 0
                Dim vMwSt As Decimal = 0
                Dim gueltig As Boolean = True
                ' The changed column is not read from the row here, because its new value is taken
                ' from ProposedValue below.
                If Not e.Column.ColumnName.ToLower = cntNetto Then
                    If Not IsDBNull(e.Row(cntNetto)) Then
                        gueltig = Decimal.TryParse(e.Row(cntNetto), vNetto)
                    End If
                Else
                    gueltig = Decimal.TryParse(e.ProposedValue.ToString, vNetto)
                End If

                If Not e.Column.ColumnName.ToLower = cntBrutto Then
                    If Not IsDBNull(e.Row(cntBrutto)) Then
                        gueltig = Decimal.TryParse(e.Row(cntBrutto), vBrutto)
                    End If
                Else
                    gueltig = Decimal.TryParse(e.ProposedValue.ToString, vBrutto)
                End If
                If Not e.Column.ColumnName.ToLower = cntMwSt Then
                    If Not IsDBNull(e.Row(cntMwSt)) Then
                        gueltig = Decimal.TryParse(e.Row(cntMwSt), vMwSt)
                    End If
                Else
                    gueltig = Decimal.TryParse(e.ProposedValue.ToString, vMwSt)
                End If

                ' If net or VAT changed: gross = round(net × (1 + VAT/100), 2), so net 100 at 20
                ' gives 120.00. If gross changed: net = round(gross / (1 + VAT/100), 2), so gross
                ' 110 at 10 gives 100.00. Any other column only refreshes the sums.
                If gueltig Then
                    Select Case e.Column.ColumnName.ToLower
                        Case cntNetto, cntMwSt
                            e.Row(cntBrutto) = Math.Round(vNetto * (1 + vMwSt / 100), 2)
                        Case cntBrutto
                            e.Row(cntNetto) = Math.Round(vBrutto / (1 + vMwSt / 100), 2)

                    End Select
                End If
                ' Sums are refreshed after every column edit, also when the values could not be
                ' parsed.
                CheckRechnungPosSummenComparedToField()
            Catch ex As Exception

            End Try
            ' Cleared outside the try, so an exception in the calculation does not leave later
            ' edits without recalculation.
            m_RejectEvent = False
        End If

    End Sub
    ''' <summary>
    ''' Visibility of the sum mismatch warning; Hidden until a check finds a difference.
    ''' </summary>
    Public Property CheckRechnungPosSummenComparedToFieldVisible As Visibility = Visibility.Hidden
    ''' <summary>
    ''' Adds net and gross over all non-deleted positions, rounds the sums and header amounts to
    ''' cents, and shows the warning when either header amount differs from its sum by more than one
    ''' cent per visible position. Example: three positions summing to 99.96 net against a header
    ''' net of 100.00 give 0.04, above the allowed 0.03, so the warning appears.
    ''' </summary>
    Private Sub CheckRechnungPosSummenComparedToField()
        Dim cntNetto As String = "nettobetrag"
        Dim cntBrutto As String = "bruttobetrag"
        Dim summeNetto, summeBrutto, rechnungBrutto, rechnungNetto As Decimal
        Dim temp As Decimal = 0
        For Each memRow In m_RechPos.Table.Rows
            ' A deleted position cannot be read and no longer counts.
            If memRow.RowState = DataRowState.Deleted Then Continue For
            temp = 0
            If Not IsDBNull(memRow(cntNetto)) Then
                ' Values that do not parse are left out of the sum instead of failing the check.
                If Decimal.TryParse(memRow(cntNetto), temp) Then
                    summeNetto = summeNetto + temp
                End If
            End If
            temp = 0
            If Not IsDBNull(memRow(cntBrutto)) Then
                If Decimal.TryParse(memRow(cntBrutto), temp) Then
                    summeBrutto = summeBrutto + temp
                End If
            End If
        Next
        ' An empty header net parses as failed and leaves rechnungNetto at 0, so it is compared
        ' as 0.
        Decimal.TryParse(LoadRechnung(cntNetto).ToString, rechnungNetto)
        ' A DBNull header gross leaves rechnungBrutto at 0.
        If Not IsDBNull(LoadRechnung(cntBrutto)) Then
            Decimal.TryParse(LoadRechnung(cntBrutto), rechnungBrutto)
        End If
        ' Rounding both sides to cents means only differences of a cent or more are compared.
        summeNetto = Math.Round(summeNetto, 2)
        summeBrutto = Math.Round(summeBrutto, 2)
        rechnungNetto = Math.Round(rechnungNetto, 2)
        rechnungBrutto = Math.Round(rechnungBrutto, 2)

        ' Kept for the header net change handler, which uses it to size a balancing position.
        m_SummeNettoPos = summeNetto

        CheckRechnungPosSummenComparedToFieldVisible = Visibility.Hidden
        ' m_RechPos.Count counts the rows the view shows, so with no positions the tolerance is 0
        ' and any non-zero header amount shows the warning.
        If Math.Abs(rechnungNetto - summeNetto) > m_RechPos.Count / 100 Then
            CheckRechnungPosSummenComparedToFieldVisible = Visibility.Visible
        End If
        If Math.Abs(rechnungBrutto - summeBrutto) > m_RechPos.Count / 100 Then
            CheckRechnungPosSummenComparedToFieldVisible = Visibility.Visible
        End If
        OnPropertyChanged("CheckRechnungPosSummenComparedToFieldVisible")
        ' N2 uses the current culture's separators; sums of 1234.5 and 1481.4 read "Summe:
        ' 1,234.50 | 1,481.40" under an English culture.
        m_PosSumText = String.Format("Summe: {0} | {1}", summeNetto.ToString("N2"), summeBrutto.ToString("N2"))
        OnPropertyChanged("PosSumText")
    End Sub

    ''' <summary>
    ''' Selects the type whose RechnungsTyp matches the configured default name, ignoring case. An
    ''' empty setting or no match leaves the selection unchanged. The assignment goes through the
    ''' SelectedRechnungstyp setter, so a match can reset the notes.
    ''' </summary>
    Private Sub SelectDefaultRechnungsTyp()
        Try
            Dim DefaultRechnungstype = ISH.PropertyService.Get(Of String)("RKVView.Rechnungsverwaltung.DefaultRechnungsTyp", "")
            If DefaultRechnungstype = "" Then Return

            For Each rtyp In SelectRechnungstypen
                If rtyp("RechnungsTyp").ToString.ToLower = DefaultRechnungstype.ToLower Then
                    SelectedRechnungstyp = rtyp
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogHandler.ShowError(GetType(RechnungDetailViewModel), "Fehler" & vbNewLine & ex.Message, ex)
        End Try

    End Sub
#End Region

#Region "Commands"

#Region "Save Command"
    Private m_SaveCommand As Prism.Commands.DelegateCommand(Of Object)
    Public ReadOnly Property SaveCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_SaveCommand
        End Get
    End Property
    Private m_CopyCommand As Prism.Commands.DelegateCommand(Of Object)
    Public ReadOnly Property CopyCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CopyCommand
        End Get
    End Property
    ''' <summary>
    ''' Set by OnCanSave to False and by OnCanCopy to True. OnSave reads it to insert a copy instead
    ''' of updating, hands it to the position save, and clears it at the end.
    ''' </summary>
    Private m_Copy As Boolean = False
    ''' <summary>
    ''' Set only when header, notes and positions all saved; exposed read-only through Saved.
    ''' </summary>
    Private m_Saved As Boolean = False
    Public ReadOnly Property Saved() As Boolean
        Get
            Return m_Saved
        End Get
    End Property
    ''' <summary>
    ''' Expects the view model itself as its parameter. Inserts the header when the invoice is new
    ''' or a copy is being saved, and updates it otherwise, then saves notes and positions against
    ''' the same header row. Only when all four DBLayer calls report success is m_Saved set;
    ''' otherwise a message is shown.
    ''' </summary>
    Private Sub OnSave(ByVal param As Object)
        Try
            ' If the chosen project row's first column is an empty string, that value is copied
            ' into the invoice's project number.
            If DirectCast(param, RechnungDetailViewModel).m_selectedProjektNR IsNot Nothing AndAlso DirectCast(param, RechnungDetailViewModel).m_selectedProjektNR.Row.ItemArray(0) = String.Empty Then
                m_LoadRechnung("projektnr") = DirectCast(param, RechnungDetailViewModel).m_selectedProjektNR.Row.ItemArray(0)
            End If
            Dim returnValue As Boolean = False
            Dim returnValue2 As Boolean = False
            Dim returnValue3 As Boolean = False
            Dim returnValue4 As Boolean = False
            ' Or evaluates both sides; a copy is inserted even when the window was opened for
            ' editing.
            If m_Status = RechnungList.ModeEnumRechnung.Neu Or m_Copy Then
                returnValue = DBLayer.InsertUpdateRechnung(m_ds, LoadRechnung, RechnungList.ModeEnumRechnung.Neu)
            ElseIf m_Status = RechnungList.ModeEnumRechnung.Bearbeiten Then
                returnValue = DBLayer.InsertUpdateRechnung(m_ds, LoadRechnung, RechnungList.ModeEnumRechnung.Bearbeiten)

                ' The local change date is set to now after an update, for the title line below.
                LoadRechnung("CHDAT") = Now
            End If
            ' Notes are saved on insert and on update; on success their change state is accepted,
            ' so the same rows are not written again.
            returnValue2 = DBLayer.InsertUpdateRechnungZusatzInfo(m_ds, Zustatzinfos.Table, LoadRechnung)
            If returnValue2 Then

                Zustatzinfos.Table.AcceptChanges()
                ' Reloads the notes, so new ones get the IDs the database gave them.
                LoadZusatzinfos()
            End If
            returnValue3 = DBLayer.InsertUpdateRechnungPosition(m_ds, RechPos.Table, LoadRechnung, m_Copy)
            If returnValue3 Then
                RechPos.Table.AcceptChanges()
            End If
            returnValue4 = DBLayer.InsertUpdateRechnungPos(m_ds, RechPos.Table, LoadRechnung)
            If returnValue3 Then
                RechPos.Table.AcceptChanges()
            End If
            If returnValue = True AndAlso returnValue2 = True AndAlso returnValue3 = True AndAlso returnValue4 = True Then
                m_Saved = True
            Else
                MsgBox("Fehler beim Speichern", MsgBoxStyle.Exclamation)
            End If
            ' Once the invoice is stored, any further save must update it rather than insert it
            ' again.
            If returnValue = True Then m_Status = RechnungList.ModeEnumRechnung.Bearbeiten
            ' Positions are reloaded from the database, which also attaches the change handlers to
            ' the new table and recomputes the sums.
            LoadRechPos()
            ' The title shows the invoice number and, when both are known, who changed it last and
            ' when.
            m_twin.Title = "Rechnungsnr.: " + LoadRechnung("rechnungsnr").ToString
            If Not IsDBNull(LoadRechnung("letzteAenderungVon")) AndAlso Not IsDBNull(LoadRechnung("chdat")) Then
                m_twin.Title &= "                  letzte Änderung von " & LoadRechnung("letzteAenderungVon") & " am " & BLL.FMCommon.FromX8Date(LoadRechnung("chdat"))
            End If
            ' Processes pending window messages before continuing.
            System.Windows.Forms.Application.DoEvents()
            m_Copy = False
            ' After a save the type selector is unlocked for a group level of 500 or lower; this
            ' is how a new invoice gets it.
            If m_SecPolicyZusatzinfoDefault.GroupLevel <= 500 Then
                RechnungsTypeReadOnly = False
            End If

            ' Re-evaluated because the positions were reloaded.
            AddZuwAuftragsnrPosCommand.RaiseCanExecuteChanged()
        Catch ex As Exception
            LogHandler.ShowError(GetType(RechnungDetailViewModel), "Fehler beim Speichern(OnSave) " & vbNewLine & ex.Message, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Clears m_Copy, so a following OnSave updates the existing invoice. Without write access it
    ''' returns False. With a parameter it also runs ValidateRechnung, whose message boxes therefore
    ''' appear whenever the command is evaluated with that parameter. After an exception is shown,
    ''' the function returns its default False.
    ''' </summary>
    Private Function OnCanSave(ByVal param As Object) As Boolean
        Try
            m_Copy = False
            If IsAllowedToWrite() = True Then
                If param IsNot Nothing Then
                    If ValidateRechnung(m_LoadRechnung) = False Then
                        Return False
                    End If
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(RechnungDetailViewModel), "Fehler beim Speichern(OnCanSave) " & vbNewLine & ex.Message, ex)
        End Try

    End Function
    ''' <summary>
    ''' Same as OnCanSave but sets m_Copy, so OnSave inserts a new invoice and ValidateRechnung runs
    ''' its duplicate checks even in edit mode.
    ''' </summary>
    Private Function OnCanCopy(ByVal param As Object) As Boolean
        Try
            m_Copy = True
            If IsAllowedToWrite() = True Then
                If param IsNot Nothing Then
                    If ValidateRechnung(m_LoadRechnung) = False Then
                        Return False
                    End If
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(RechnungDetailViewModel), "Fehler beim Speichern(OnCanCopy) " & vbNewLine & ex.Message, ex)
        End Try

    End Function
#End Region

#Region "Rechnung anzeigen"
    Private m_RechnungAnzeigenCommand As Prism.Commands.DelegateCommand(Of Object)
    Public ReadOnly Property RechnungAnzeigen() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_RechnungAnzeigenCommand
        End Get
    End Property
    ''' <summary>
    ''' Opens the document form for a stored invoice with the document ids, the invoice autoid,
    ''' write access and the configured upload folder; paths, timeout and server use come from
    ''' settings with built-in defaults. Linking and removing documents are offered only with write
    ''' access. An unsaved invoice only gets a hint to save first, since it has no autoid to attach
    ''' documents to.
    ''' </summary>
    Private Sub OnRechnungAnzeigen(ByVal param As Object)

        If Not IsDBNull(LoadRechnung.Row("autoid")) Then
            m_Rechnungsnr = LoadRechnung.Row("RechnungsNr")
            Dim frm As New LROOE.FDoc(m_ds, m_PluginManager, m_CatID, m_WID, LoadRechnung.Row("autoid"), IsAllowedToWrite(), ISH.PropertyService.Get(Of String)("RKVView.Rechnungsverwaltung.DokumentenUpload", "d:\Temp"))
            frm.DocServerPath = ISH.PropertyService.Get(Of String)("RKVView.Documents.DocServerPath", "L:\RKVView_Dokumente")
            frm.DocServerVerifyPath = ISH.PropertyService.Get(Of String)("RKVView.Documents.DocServerVerifyPath", "L:\RKVView_Dokumente\Verify")
            frm.DocServerTimeOut = ISH.PropertyService.Get(Of Integer)("RKVView.Documents.Timeout", 120)
            frm.DocServerUse = ISH.PropertyService.Get(Of Boolean)("RKVView.Documents.UseDocServer", True)
            frm.ShowAddLink = IsAllowedToWrite()
            frm.ShowEntfernenColumn = IsAllowedToWrite()
            frm.ShowDialog()
            ' The form is modal, so it is disposed as soon as it closes.
            frm.Dispose()
            frm = Nothing
        Else
            MsgBox("Bitte Speichern Sie die Rechnung." + vbNewLine + "Erst danach kann eine Rechnung hinzugefügt werden.", MsgBoxStyle.Information)
        End If
    End Sub
    Private Function OnCanRechnungAnzeigen(ByVal param As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Walks the tree below dirinfo depth first and searches each subdirectory's files; files
    ''' directly in dirinfo are not searched. An error while listing one directory is logged and
    ''' skips only that directory's subtree.
    ''' </summary>
    Private Sub DirSearch(dirinfo As IO.DirectoryInfo)
        Try
            Dim sdirinfo() As IO.DirectoryInfo = dirinfo.GetDirectories()
            For Each subDir As IO.DirectoryInfo In sdirinfo
                OrdnerDurchsuchen(subDir)
                DirSearch(subDir)
            Next
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler beim Durchsuchen der Verzeichnisse", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Opens every file in dir1 whose name splits at underscores into exactly three parts with the
    ''' middle part equal to m_Rechnungsnr. Example with number R-100: "scan_R-100_1.pdf" gives
    ''' "scan", "R-100" and "1.pdf" and is opened; "R-100.pdf" has one part and is not.
    ''' </summary>
    Private Sub OrdnerDurchsuchen(dir1 As IO.DirectoryInfo)
        Try
            Dim strDateien() As String
            strDateien = IO.Directory.GetFiles(dir1.FullName)
            For Each strdatei As String In strDateien
                Dim sDateiname As String = System.IO.Path.GetFileName(strdatei)
                Dim tDateiname() As String = sDateiname.Split("_"c)
                If tDateiname.Length = 3 Then
                    Dim tempNAme As String = tDateiname(1)
                    If tempNAme = m_Rechnungsnr Then
                        ' Each match is started as its own process with the file as its target, so
                        ' several matches open several programs.
                        Dim myProcess As New Process
                        myProcess.StartInfo.FileName = strdatei
                        myProcess.Start()
                        m_RechnungGeoeffnet = True
                    End If
                End If
            Next
        Catch ex As Exception
            LogHandler.ShowError(GetType(RechnungDetailViewModel), " Fehler beim Auslesen oder Öffnen der Programme " & ex.Message, ex)
        End Try

    End Sub
#End Region

#Region "Personauswahl"
    Private m_PersonauswahlCommand As Prism.Commands.DelegateCommand(Of Object)
    Public ReadOnly Property PersonauswahlCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_PersonauswahlCommand
        End Get
    End Property
    ''' <summary>
    ''' Shows the person selector for a single personnel number, prefilled with m_pnr followed by a
    ''' semicolon. On OK the number is stored in Sachbearbeiter without semicolons, and param, which
    ''' must be the bound TextBox, re-reads the row. m_pnr is not updated here.
    ''' </summary>
    Private Sub OnPersonauswahl(ByVal param As Object)
        Dim selector As BLL.Persons.PersonSelector

        selector = New BLL.Persons.PersonSelector(m_pnr + ";", 1, m_ds, BLL.Persons.PersonSelector.FormContent.PNR_Single, BLL.Persons.PersonSelector.FormInitialState.Default, BLL.Persons.PersonSelector.ExternalActions.Standard, Nothing)
        If selector.ShowSelector(Nothing) = DialogResult.OK Then
            LoadRechnung("Sachbearbeiter") = selector.PNRs.Replace(";", "")

            param.GetBindingExpression(System.Windows.Controls.TextBox.TextProperty).UpdateTarget()
        End If
    End Sub
    Private Function OnCanPersonauswahl(ByVal param As Object) As Boolean
        Return True
    End Function
#End Region

#Region "Cancel"
    Private m_CommandCancel As Prism.Commands.DelegateCommand(Of Object)
    Public ReadOnly Property CancelCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandCancel
        End Get

    End Property
    ''' <summary>
    ''' Reverts unsaved edits of the header row with RejectChanges and then raises the closed event.
    ''' OnAbschliessen also calls it, with Nothing, after a save. Any exception is swallowed.
    ''' </summary>
    Private Sub OnCancel(ByVal param As Object)
        Try
            If param <> "Save" Then

            End If
            LoadRechnung.Row.RejectChanges()
            RaiseClosedEvent()
        Catch ex As Exception

        End Try
    End Sub
    Private Function OnCanCancel(ByVal param As Object) As Boolean
        Return True
    End Function
#End Region

#Region "Abschliessen"

    Private m_CommandAbschliessen As Prism.Commands.DelegateCommand(Of Object)
    Public ReadOnly Property AbschliessenCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandAbschliessen
        End Get

    End Property
    ''' <summary>
    ''' Saves only the header and the notes, not the positions, then closes through OnCancel. A
    ''' failed save is reported and the screen stays open.
    ''' </summary>
    Private Sub OnAbschliessen(ByVal param As Object)
        Try
            Dim returnValue As Boolean = False
            Dim returnValue2 As Boolean = False
            ' A new invoice switches to Bearbeiten as soon as its insert succeeds, so a retry
            ' after a failed notes save updates it instead of inserting it again.
            If m_Status = RechnungList.ModeEnumRechnung.Neu Then
                returnValue = DBLayer.InsertUpdateRechnung(m_ds, LoadRechnung, RechnungList.ModeEnumRechnung.Neu)
                If returnValue = True Then m_Status = RechnungList.ModeEnumRechnung.Bearbeiten
            ElseIf m_Status = RechnungList.ModeEnumRechnung.Bearbeiten Then
                returnValue = DBLayer.InsertUpdateRechnung(m_ds, LoadRechnung, RechnungList.ModeEnumRechnung.Bearbeiten)
                LoadRechnung("CHDAT") = Now
            End If
            returnValue2 = DBLayer.InsertUpdateRechnungZusatzInfo(m_ds, Zustatzinfos.Table, LoadRechnung)
            If returnValue2 Then
                Zustatzinfos.Table.AcceptChanges()
            End If
            ' Set before OnCancel closes the window, so the list's Closing handler reloads.
            If returnValue = True AndAlso returnValue2 = True Then
                m_Saved = True
                OnCancel(Nothing)
            End If
            If returnValue = True AndAlso returnValue2 = True Then

            Else
                MsgBox("Fehler beim Speichern", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler OnAbschliessen", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same checks as OnCanSave. OnAbschliessen never saves a copy, so m_Copy is cleared as in
    ''' OnCanSave and the duplicate check does not find the invoice itself.
    ''' </summary>
    Private Function OnCanAbschliessen(ByVal param As Object) As Boolean
        Try
            m_Copy = False
            If IsAllowedToWrite() = True Then
                If param IsNot Nothing Then
                    If ValidateRechnung(m_LoadRechnung) = False Then
                        Return False
                    End If
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler OnCanAbschliessen", ex)
        End Try

    End Function
#End Region

#Region "Zusatzinfos"
    Private m_DeleteZusatzInfoCommand As Prism.Commands.DelegateCommand(Of Object)
    Public ReadOnly Property DeleteZusatzInfoCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_DeleteZusatzInfoCommand
        End Get
    End Property
    ''' <summary>
    ''' Deletes the note passed as a DataRowView after a confirmation; Nothing and the grid's
    ''' new-item placeholder, recognised by its text, are ignored. Errors are cleared first, so a
    ''' deleted row, which stays in the table until changes are accepted, does not keep the notes
    ''' table reporting errors to ValidateRechnung.
    ''' </summary>
    Private Sub OnDeleteZusatzInfo(ByVal param As Object)
        Try
            If (Not param Is Nothing) AndAlso (Not param.ToString.ToLower = "{newitemplaceholder}") Then
                If MsgBox("Sind Sie sicher das Sie diesen Eintrag löschen möchten?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Rechnungsverwaltung") = MsgBoxResult.Yes Then
                    If DirectCast(param, DataRowView).Row.HasErrors Then DirectCast(param, DataRowView).Row.ClearErrors()
                    DirectCast(param, DataRowView).Delete()
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler beim Löschen", ex)
        End Try
    End Sub
    Private Function OnCanDeleteZusatzInfo(ByVal param As Object) As Boolean
        If IsAllowedToWrite() = True Then
            Return True
        Else
            Return False

        End If
    End Function
#End Region

#Region "Projektnr"
    Private m_NewProjektNrCommand As Prism.Commands.DelegateCommand(Of Object)
    Public Property NewProjektNrCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_NewProjektNrCommand
        End Get
        Set(ByVal value As Prism.Commands.DelegateCommand(Of Object))
            m_NewProjektNrCommand = value
        End Set
    End Property
    Private Sub OnNewProjektNrCommand(ByVal param As Object)
        Try

        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Function OnCanNewProjektNrCommand(ByVal param As Object) As Boolean
        If IsAllowedToWrite() = True Then
            Return True
        Else
            Return False

        End If
    End Function
#End Region

#Region "NewZusatzrow"
    Private m_NewZusatzRowCommand As Prism.Commands.DelegateCommand(Of Object)
    Public Property NewZusatzRowCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_NewZusatzRowCommand
        End Get
        Set(ByVal value As Prism.Commands.DelegateCommand(Of Object))
            m_NewZusatzRowCommand = value
        End Set
    End Property
    ''' <summary>
    ''' Adds an empty note and opens it for editing. Adding raises RowChanged, so the empty Info is
    ''' flagged at once, and saving is refused until it is filled or the row is deleted. When param
    ''' is the grid, the new row is scrolled to and selected by using its view index as the grid
    ''' item index; errors there are ignored and the row stays added.
    ''' </summary>
    Private Sub OnNewZusatzRow(ByVal param As Object)
        Try

            Dim neueZeile As DataRow = Zustatzinfos.Table.NewRow
            Zustatzinfos.Table.Rows.Add(neueZeile)
            neueZeile.BeginEdit()
            Try

                If param IsNot Nothing AndAlso TypeOf param Is System.Windows.Controls.DataGrid Then
                    Dim grid As System.Windows.Controls.DataGrid = param
                    For index = 0 To Zustatzinfos.Count - 1
                        If Zustatzinfos(index).Row Is neueZeile Then
                            grid.ScrollIntoView(grid.Items(index))

                            grid.SelectedItem = grid.Items(index)
                            Exit For
                        End If

                    Next
                End If
            Catch ex As Exception

            End Try


        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Function OnCanNewZusatzRow(ByVal param As Object) As Boolean
        If IsAllowedToWrite() = True Then
            Return True
        Else
            Return False

        End If
    End Function
#End Region

    Private m_EditZusatzDefaultCommand As Prism.Commands.DelegateCommand(Of Object)
    Public Property EditZusatzDefaultCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_EditZusatzDefaultCommand
        End Get
        Set(ByVal value As Prism.Commands.DelegateCommand(Of Object))
            m_EditZusatzDefaultCommand = value
        End Set
    End Property
    ''' <summary>
    ''' Opens the default-notes configuration for the types table and the currently selected type;
    ''' with no type selected, the id lookup fails and the error is logged.
    ''' </summary>
    Private Sub OnEditZusatzDefault(ByVal param As Object)
        Try
            Dim dialog As dZusatzInfoDefaultConfig = New dZusatzInfoDefaultConfig(m_ds, SelectRechnungstypen.Table, SelectedRechnungstyp("AutoID"))
            dialog.ShowDialog()
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Needs write access to the invoice, plus write access and a group level of 500 or lower on
    ''' the default-notes policy.
    ''' </summary>
    Private Function OnCanEditZusatzDefault(ByVal param As Object) As Boolean
        If IsAllowedToWrite() = True AndAlso m_SecPolicyZusatzinfoDefault.GroupLevel <= 500 AndAlso m_SecPolicyZusatzinfoDefault.AllowWrite = True Then
            Return True
        Else
            Return False

        End If
    End Function

#Region "NewRechnungsPosrow"
    Private m_DeleteRechnungsPositionCommand As Prism.Commands.DelegateCommand(Of Object)
    Public ReadOnly Property DeleteRechnungsPositionCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_DeleteRechnungsPositionCommand
        End Get
    End Property
    ''' <summary>
    ''' Same confirmation, placeholder check and error clearing as for notes, applied to a position
    ''' row.
    ''' </summary>
    Private Sub OnDeleteRechnungsPosition(ByVal param As Object)
        Try
            If (Not param Is Nothing) AndAlso (Not param.ToString.ToLower = "{newitemplaceholder}") Then
                If MsgBox("Sind Sie sicher das Sie diesen Eintrag löschen möchten?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Rechnungsverwaltung") = MsgBoxResult.Yes Then
                    If DirectCast(param, DataRowView).Row.HasErrors Then DirectCast(param, DataRowView).Row.ClearErrors()
                    DirectCast(param, DataRowView).Delete()
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler beim Löschen", ex)
        End Try
    End Sub
    Private Function OnCanDeleteRechnungsPos(ByVal param As Object) As Boolean
        If IsAllowedToWrite() = True Then
            Return True
        Else
            Return False

        End If
    End Function
#End Region
#Region "NewRechnungsPos"
    Private m_NewRechnungPositionCommand As Prism.Commands.DelegateCommand(Of Object)
    Public Property NewRechnungPositionCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_NewRechnungPositionCommand
        End Get
        Set(ByVal value As Prism.Commands.DelegateCommand(Of Object))
            m_NewRechnungPositionCommand = value
        End Set
    End Property
    ''' <summary>
    ''' Adds an empty position and opens it for editing. Grid selection works as for notes, and the
    ''' position order command is re-evaluated afterwards.
    ''' </summary>
    Private Sub OnNewRechnungPos(ByVal param As Object)
        Try

            Dim neueZeile As DataRow = RechPos.Table.NewRow
            RechPos.Table.Rows.Add(neueZeile)
            neueZeile.BeginEdit()
            Try

                If param IsNot Nothing AndAlso TypeOf param Is System.Windows.Controls.DataGrid Then
                    Dim grid As System.Windows.Controls.DataGrid = param
                    For index = 0 To RechPos.Count - 1
                        If RechPos(index).Row Is neueZeile Then
                            grid.ScrollIntoView(grid.Items(index))

                            grid.SelectedItem = grid.Items(index)
                            Exit For
                        End If

                    Next
                End If
            Catch ex As Exception

            End Try
            AddZuwAuftragsnrPosCommand.RaiseCanExecuteChanged()

        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Function OnCanNewRechnungPos(ByVal param As Object) As Boolean
        If IsAllowedToWrite() = True Then
            Return True
        Else
            Return False

        End If
    End Function
#End Region

#Region "Auftragsnr-Zuw"

    Private m_AddZuwAuftragsnr As Prism.Commands.DelegateCommand(Of Object)
    Public Property AddZuwAuftragsnrCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_AddZuwAuftragsnr
        End Get
        Set(ByVal value As Prism.Commands.DelegateCommand(Of Object))
            m_AddZuwAuftragsnr = value
        End Set
    End Property
    Private m_AddZuwAuftragsnrPosCommand As Prism.Commands.DelegateCommand(Of Object)
    Public Property AddZuwAuftragsnrPosCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_AddZuwAuftragsnrPosCommand
        End Get
        Set(ByVal value As Prism.Commands.DelegateCommand(Of Object))
            m_AddZuwAuftragsnrPosCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Links the whole invoice to one order position chosen in the selection form. OK removes any
    ''' existing link and, for an id above 0, stores the new one and rebuilds the display text.
    ''' Ignore, offered through ShowButtonZuweisungEntfernen, only removes the link and clears the
    ''' text; any other result leaves the database alone. The insert needs the invoice's autoid, so
    ''' for an unsaved invoice the conversion fails and the error is logged.
    ''' </summary>
    Private Sub OnAddZuwAuftragsnr(ByVal param As Object)
        Try
            Dim dtSpalten As New dtSpalten
            dtSpalten.AddNeueSpalte("colAuftragsnummer", "Auftragsnummer", "sort", 120, DataGridViewAutoSizeColumnMode.None)
            dtSpalten.AddNeueSpalte("colAuftragsKurztitel", "Auftragstitel", "kurztitel", 200, DataGridViewAutoSizeColumnMode.Fill)
            dtSpalten.AddNeueSpalte("colAuftragsnrIntern", "Auftragsnummer-Intern", "auftragsnummer", 100, DataGridViewAutoSizeColumnMode.None)
            dtSpalten.AddNeueSpalte("colAuftragsnrintern", "Nummer-Intern", "NummerIntern", 100, DataGridViewAutoSizeColumnMode.None)
            Dim dt As DataTable = ISH.BLL.FMAuftragsverwaltung.GetAuftragAndPositionsForSelection(m_ds)
            Dim frm As New FAuswahl(m_ds, "Auswahl Auftrag", My.Resources.PlugInIcon, "Auftragsauswahl", dt, dtSpalten, "id")
            frm.ShowButtonZuweisungEntfernen = True
            frm.StartPosition = FormStartPosition.CenterParent
            frm.Icon = Icon.FromHandle(My.Resources.PlugInIcon.GetHicon)
            frm.ShowDialog()
            SelectedAuftrag = frm.AuswahlID
            If frm.DialogResult = DialogResult.OK Then
                ' The old link is removed before the new one is written, so the new selection
                ' replaces it.
                DBLayer.DelAuftragRechnungsZuweisung(m_ds, m_LoadRechnung("autoid"))
                Dim sqlquery As String = ""
                ' SelectedAuftrag is text compared with the number 0, so VB converts it; an id of
                ' 0 leaves the invoice without a link after the removal above.
                If SelectedAuftrag > 0 Then
                    sqlquery = "insert into atv_pos_rechnung(posid,rechnungsid) values " & vbNewLine

                    sqlquery &= "(" & CLng(SelectedAuftrag) & "," & CLng(m_LoadRechnung("autoid")) & ")"

                    m_ds.ExcecuteNonQuery(sqlquery)
                    ' The display text is rebuilt from the stored links rather than from the
                    ' selection, joining each linked position to its parent order.
                    sqlquery = "select atv.Kurztitel as ATVKurz,atvpos.Kurztitel as POSKurz,atv.auftragsnummer as ATVAuftragsnr from ATV_Pos_Rechnung atvr" & vbNewLine
                    sqlquery &= "left join atv_auftrag atvPos on atvr.PosID = atvpos.ID" & vbNewLine
                    sqlquery &= "left join atv_auftrag atv on atv.id = atvpos.ParentID" & vbNewLine
                    sqlquery &= "where atvr.rechnungsid=" & CLng(m_LoadRechnung("autoid")) & vbNewLine
                    Dim resultDataTable As DataTable = m_ds.RunQuery(sqlquery)
                    Dim AuftragsBez As String = ""
                    ' Rows are appended without a separator; with one link the text reads order
                    ' number - order title - position title.
                    For Each temp As DataRow In resultDataTable.Rows
                        AuftragsBez &= temp("ATVAuftragsnr") & " - " & temp("ATVKurz") & " - " & temp("poskurz")
                    Next
                    If Not AuftragsBez = String.Empty Then
                        m_LoadRechnung("auftragsnr") = AuftragsBez
                    End If
                End If
                OnPropertyChanged("LoadRechnung")
            ElseIf frm.DialogResult = DialogResult.Ignore Then
                DBLayer.DelAuftragRechnungsZuweisung(m_ds, m_LoadRechnung("autoid"))
                m_LoadRechnung("auftragsnr") = ""
                OnPropertyChanged("LoadRechnung")
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler beim laden der Auftragsauswahl." & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Links one saved position, passed as its DataRowView, to an order chosen in the selection
    ''' form; a position whose AutoID is DBNull is ignored. On OK the order id goes into AuftragID
    ''' and "number-title" into AuftragName, and EndEdit commits the row edit.
    ''' </summary>
    Private Sub ONAddZuwAuftragsNrPos(ByVal param As Object)
        Try
            If param IsNot Nothing AndAlso Not IsDBNull(param("AutoID")) Then
                Dim posRow As DataRowView = param
                Dim dtSpalten As New dtSpalten
                dtSpalten.AddNeueSpalte("colAuftragsnummer", "Auftragsnummer", "sort", 120, DataGridViewAutoSizeColumnMode.None)
                dtSpalten.AddNeueSpalte("colAuftragsKurztitel", "Auftragstitel", "kurztitel", 200, DataGridViewAutoSizeColumnMode.Fill)
                dtSpalten.AddNeueSpalte("colAuftragsnrIntern", "Auftragsnummer-Intern", "auftragsnummer", 100, DataGridViewAutoSizeColumnMode.None)
                dtSpalten.AddNeueSpalte("colAuftragsnrintern", "Nummer-Intern", "NummerIntern", 100, DataGridViewAutoSizeColumnMode.None)
                dtSpalten.AddNeueSpalte("colPositionsID", "PosID", "parentID", 50, DataGridViewAutoSizeColumnMode.None)

                Dim dt As DataTable = ISH.BLL.FMAuftragsverwaltung.GetAuftragAndPositionsForSelection(m_ds)
                Dim frm As New FAuswahl(m_ds, "Auswahl Auftrag", My.Resources.PlugInIcon, "Auftragsauswahl", dt, dtSpalten, "ID")
                frm.StartPosition = FormStartPosition.CenterParent
                frm.Icon = Icon.FromHandle(My.Resources.PlugInIcon.GetHicon)
                frm.ShowDialog()
                SelectedAuftrag = frm.AuswahlID
                If frm.DialogResult = DialogResult.OK Then

                    Dim sqlquery As String = "select Kurztitel, Auftragsnummer from ATV_Auftrag" & vbNewLine
                    sqlquery &= "where ID= " & CLng(SelectedAuftrag) & vbNewLine
                    Dim resultDataTable As DataTable = m_ds.RunQuery(sqlquery)
                    posRow("AuftragID") = SelectedAuftrag
                    Dim AuftragsBez As String = ""
                    For Each temp As DataRow In resultDataTable.Rows
                        AuftragsBez &= temp("Auftragsnummer") & "-" & temp("Kurztitel")
                    Next
                    If Not AuftragsBez = String.Empty Then
                        posRow("AuftragName") = AuftragsBez
                    End If
                    posRow.EndEdit()
                    OnPropertyChanged("RechPos")
                End If
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Function OnCanAddZuwAuftragsnr(ByVal param As Object) As Boolean
        If IsAllowedToWrite() = True Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function OnCanAddZuwAuftragsnrPos(ByVal param As Object) As Boolean
        If IsAllowedToWrite() = True Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Show Auftrag"

    Private m_ShowAuftragCommand As Prism.Commands.DelegateCommand(Of Object)
    Public Property ShowAuftragCommand() As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_ShowAuftragCommand
        End Get
        Set(ByVal value As Prism.Commands.DelegateCommand(Of Object))
            m_ShowAuftragCommand = value
        End Set
    End Property
    ''' <summary>
    ''' Does not open the order itself. It sets session values naming the order module to bring
    ''' forward and the order id to edit. Anything other than a DataRowView is ignored.
    ''' </summary>
    Private Sub OnShowAuftrag(ByVal param As Object)
        Try
            'test ob param richtiger typ
            Dim tRow As DataRowView = TryCast(param, DataRowView)
            If tRow IsNot Nothing Then
                ISH.SessionService.Set("RKVView_Plugin_Foreground", "Auftragsverwaltung")
                ISH.SessionService.Set("Auftrag_SetAuftragEdit", tRow("auftragid").ToString)
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler beim anzeigen des Auftrages.", ex)
        End Try
    End Sub
    Private Function OnCanShowAuftrag(ByVal param As Object) As Boolean
        Return True
    End Function

#End Region

#End Region

#Region "Event LoadRechnung PropertyChanged"

    ''' <summary>
    ''' Reacts to field changes of the invoice row. A new project number reloads the area list. A
    ''' header net larger than the current position net sum adds a position for the difference at
    ''' VAT 10. Example: header 500 and positions 450 give a new position with net 50; its
    ''' ColumnChanged handler first sets gross to 50, then to 55.00 once the rate is set.
    ''' </summary>
    Private Sub m_LoadRechnung_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_LoadRechnung.PropertyChanged
        Try
            If e.PropertyName = "Bauschaden" Then

            ElseIf e.PropertyName = "ProjektNr" Then
                ' A DBNull project becomes an empty string, which LoadBereicheProjektstammdaten
                ' replaces with the row's own project when there is one.
                Dim Projektnr As String = If(IsDBNull(DirectCast(sender, DataRowView).Row("projektnr")), "", DirectCast(sender, DataRowView).Row("projektnr"))
                LoadBereicheProjektstammdaten(Projektnr)
            ElseIf e.PropertyName = "Nettobetrag" Then
                If m_LoadRechnung("Nettobetrag") > m_SummeNettoPos Then
                    Dim neueZeile As DataRow = RechPos.Table.NewRow
                    RechPos.Table.Rows.Add(neueZeile)
                    neueZeile("Nettobetrag") = m_LoadRechnung("Nettobetrag") - m_SummeNettoPos
                    neueZeile("MWST") = 10

                End If

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(RechnungDetailViewModel), "Fehler beim PropertyChanged " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Validate Fields of Datasource"
    ''' <summary>
    ''' Checks the header before saving and shows a message for the first failure. Number, date,
    ''' Vorbuchnr, text and type are required. A construction invoice needs a record type other than
    ''' -1, and no note may carry an error. After an exception is shown, the function returns its
    ''' default False.
    ''' </summary>
    Private Function ValidateRechnung(ByVal tRechnung As DataRowView) As Boolean

        Try

            If Not IsDBNull(tRechnung("Rechnungsnr")) AndAlso tRechnung("Rechnungsnr") <> String.Empty Then


                ' Duplicate checks run only when a new record will be inserted, that is for a new
                ' invoice or while m_Copy is set.
                If m_Status = RechnungList.ModeEnumRechnung.Neu Or m_Copy Then

                    Dim sqlquery As String = ""
                    Dim res As DataTable
                    ' With neither firm id nor firm name there is nothing to match, so the number
                    ' check is skipped. Otherwise the firm is matched by name when one is given
                    ' and by id when not.
                    If Not IsDBNull(tRechnung("FirmenID")) OrElse Not IsDBNull(tRechnung("Firmenname")) Then
                        ' The year of the invoice date limits the match, so the same number may
                        ' appear again for the same firm in another year. Only rows whose ispos is
                        ' null are counted.
                        Dim datum As Date = tRechnung("Rechnungsdatum")
                        If Not IsDBNull(tRechnung("Firmenname")) AndAlso tRechnung("firmenname") <> String.Empty Then
                            ' Quotes in the values are doubled so they stay inside the SQL string
                            ' literals.
                            sqlquery = "select * from t_rv_rechnungen where rechnungsnr='" & tRechnung("Rechnungsnr").ToString.Replace("'", "''") & "' and firmenname='" & tRechnung("firmenname").ToString.Replace("'", "''") & "'" & vbNewLine
                            sqlquery = sqlquery & "and year(rechnungsdatum) = '" & datum.Year & "'"
                        Else
                            sqlquery = "select * from t_rv_rechnungen where rechnungsnr='" & tRechnung("Rechnungsnr").ToString.Replace("'", "''") & "' and firmenid=" & CLng(tRechnung("FirmenID")) & vbNewLine
                            sqlquery = sqlquery & "and year(rechnungsdatum) = '" & datum.Year & "'"
                        End If

                        sqlquery = sqlquery & "and ispos is null" & vbNewLine
                        res = m_ds.RunQuery(sqlquery)
                        If res.Rows.Count > 0 Then
                            MsgBox("Es ist bereits eine Rechnungsnummer zu dieser Firma für das Rechnungsjahr vorhanden" & vbNewLine & "Rechnung wurde nicht gespeichert", MsgBoxStyle.Information, "Rechnungsverwaltung")
                            Return False
                        End If
                    End If
                    ' A Vorbuchnr of "0" is not checked. Any other Vorbuchnr that already exists
                    ' only warns, and answering Yes saves anyway.
                    If tRechnung("vorbuchnr").ToString = "0" Then
                    Else
                        sqlquery = "Select * from t_rv_rechnungen where vorbuchnr='" & tRechnung("vorbuchnr").ToString.Replace("'", "''") & "'"
                        sqlquery = sqlquery & "and ispos is null" & vbNewLine
                        res = m_ds.RunQuery(sqlquery)
                        If res.Rows.Count > 0 Then
                            If MsgBox("Die Vorbuchnummer ist bereits vorhanden" & vbNewLine & "Wollen Sie trotzdem speichern?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Rechnungsverwaltung") <> MsgBoxResult.Yes Then
                                Return False
                            End If
                        End If
                    End If
                End If

            Else
                MsgBox("Rechnungsnummer muss ausgefüllt werden.", MsgBoxStyle.Information, "Rechnungsverwaltung")
                Return False
            End If
            ' IsDate also accepts text that parses as a date.
            If IsDate(tRechnung("Rechnungsdatum")) Then
            Else
                MsgBox("Rechnungsdatum muss ausgewählt werden.", MsgBoxStyle.Information, "Rechnungsverwaltung")
                Return False
            End If
            If Not IsDBNull(tRechnung("Vorbuchnr")) AndAlso tRechnung("Vorbuchnr") <> String.Empty Then
            Else
                MsgBox("Vorbuchnummer muss ausgefüllt werden.", MsgBoxStyle.Information, "Rechnungsverwaltung")
                Return False
            End If
            If Not IsDBNull(tRechnung("Rechnungstext")) AndAlso tRechnung("Rechnungstext") <> String.Empty Then
            Else
                MsgBox("Rechnungstext muss aufgefüllt werden", MsgBoxStyle.Information, "Rechnungsverwaltung")
                Return False
            End If
            If Not IsDBNull(tRechnung("Rechnungstyp")) Then
                ' The stored type id is compared with EnumRechnungstyp.Baurechnung; only that type
                ' demands a record type.
                If tRechnung("Rechnungstyp") = EnumRechnungstyp.Baurechnung Then
                    If IsNumeric(tRechnung("SatzartId")) AndAlso tRechnung("SatzartId") <> -1 Then
                    Else
                        MsgBox("Bei Baurechnung muss die Satzart ausgewählt werden.", MsgBoxStyle.Information, "Rechnungsverwaltung")
                        Return False
                    End If
                End If
            Else
                MsgBox("Art muss ausgewählt werden.", MsgBoxStyle.Information, "Rechnungsverwaltung")
                Return False
            End If
            ' Reads the errors set by ZusatzInfoChanged; position row errors are not part of this
            ' check.
            If Zustatzinfos.Table.HasErrors Then
                MsgBox("Bitte füllen Sie die Spalte Information aus." & vbNewLine & "Keine Speicherung möglich!", MsgBoxStyle.Information, "Rechnungsverwaltung")
                Return False
            End If
            Return True
        Catch ex As Exception
            LogHandler.ShowError(GetType(RechnungDetailViewModel), "Fehler bei der Validierung der Daten " & vbNewLine & ex.Message, ex)
        End Try

    End Function
    ''' <summary>
    ''' Puts a blank choice at index 0, with -1 in the value column and an empty display text. If
    ''' writing a column fails, for example because it does not exist, the error is logged before
    ''' InsertAt runs, so the table stays as it was.
    ''' </summary>
    Private Sub InsertLeerzeileToDatatable(ByRef dt As DataTable, ByVal SpaltennameValue As String, ByVal SpaltennameDisplay As String)
        Try
            Dim row As DataRow
            row = dt.NewRow
            row(SpaltennameValue) = -1
            row(SpaltennameDisplay) = ""
            dt.Rows.InsertAt(row, 0)

        Catch ex As Exception
            LogHandler.LogError(GetType(RechnungDetailViewModel), "Fehler beim Hinzufügen der Leerzeile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the notes with the defaults of the selected type, only for a new invoice and a
    ''' group level of 500 or lower. Without notes it goes ahead at once; otherwise it asks, and a
    ''' No clears m_AllowUpdate so the type setter restores the previous type. If no defaults come
    ''' back, the current notes stay.
    ''' </summary>
    Private Sub UpdateZusatzInfoByRechnungsType()
        Try
            If m_Status = RechnungList.ModeEnumRechnung.Neu AndAlso m_SecPolicyZusatzinfoDefault.GroupLevel <= 500 Then
                If Zustatzinfos.Table.Rows.Count = 0 OrElse MsgBox("Die Zusatzinformationen werden zurückgesetzt!" & vbNewLine & "Möchten Sie fortfahren?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Rechnungsverwaltung") = MsgBoxResult.Yes Then
                    Dim dtDefaultInfos As DataTable = DBLayer.GetRechnungZusatzinfoDefault(m_ds, SelectedRechnungstyp("AutoID"))
                    If Not dtDefaultInfos Is Nothing Then
                        ' Rows.Clear removes the rows outright instead of marking them deleted.
                        ' Each copied default keeps its Info and Sort, and ZusatzInfoChanged flags
                        ' any default whose Info is empty.
                        Zustatzinfos.Table.Rows.Clear()
                        For Each tmp As DataRow In dtDefaultInfos.Rows
                            Dim newLine As DataRow = Zustatzinfos.Table.NewRow
                            newLine("Info") = tmp("Info")
                            newLine("Sort") = tmp("Sort")
                            Zustatzinfos.Table.Rows.Add(newLine)
                        Next
                    End If
                Else
                    m_AllowUpdate = False
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(MainFunctions), "Fehler beim Standard Zusatzinfos anlegen!", ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Editing is allowed with write permission as long as the invoice is not acknowledged, meaning
    ''' IsQuittiert is DBNull or False. The can-execute checks of the save, copy, close and editing
    ''' commands and the document form's write mode use this.
    ''' </summary>
    Private Function IsAllowedToWrite() As Boolean
        Return m_secPolicy.AllowWrite AndAlso (IsDBNull(LoadRechnung.Item("IsQuittiert")) OrElse Not LoadRechnung.Item("IsQuittiert"))
    End Function


End Class
