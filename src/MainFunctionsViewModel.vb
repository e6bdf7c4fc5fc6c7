' Backs an invoice edit screen. The constructor fills the lookup lists from the data source, binds
' the invoice row it was given and, for a new invoice, picks a default invoice type whose default
' additional info rows are copied in. Choices in the lists write their key and a looked-up text
' back into that row, and a project change reloads the Bereich list for that project. The save,
' copy and close commands validate the row, then write the invoice and its additional info through
' DBLayer, and a successful insert moves the screen from Neu to Bearbeiten. The commands share the
' invoice row, m_Status and the copy flag, and the copy flag is set by the commands' can-execute
' predicates.
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands
Imports System.Windows
Imports ISH.XMLStructure
Imports System.IO
Imports Microsoft.Practices.Unity

Partial Public Class MainFunctionsViewModel
    Inherits RechnungMainViewModel

#Region "Member"

    ''' <summary>
    ''' Data source behind every query and DBLayer call here; it is also passed to the dialogs the
    ''' commands open.
    ''' </summary>
    Private m_ds As ISHDataSource
    ''' <summary>
    ''' Neu or Bearbeiten: decides whether saves insert or update, which company list is loaded and
    ''' whether duplicate checks and default additional info apply. A successful insert switches it
    ''' to Bearbeiten, so later saves update the same invoice.
    ''' </summary>
    Private m_Status As RechnungList.ModeEnumRechnung
    ''' <summary>
    ''' Each Select… view below feeds a selection list and the matching Selected… row holds the
    ''' current choice; several setters copy that choice into the invoice row.
    ''' </summary>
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
    Private m_SelectKostenart As DataView
    Private m_SelectJahre As DataView
    Private m_SelectedJahr As DataRowView
    Private m_Dienststellen As DataView
    Private m_Zustatzinfos As DataView

#Region "Member Berechtigung"
    Private m_UserID As Integer

    ''' <summary>
    ''' Its AllowWrite gates every editing command and is also handed to the document dialog.
    ''' </summary>
    Private m_secPolicy As Secure.Interface.ISecurityPolicy
#End Region


#Region "MemberRechnung"
    ''' <summary>
    ''' Set by OnRechnungAnzeigen; OrdnerDurchsuchen compares the middle part of file names against
    ''' it.
    ''' </summary>
    Private m_Rechnungsnr As String = ""
    Private m_RechnungGeoeffnet As Boolean = False

    Dim m_RechnungsTypeReadOnly As Boolean = False
#End Region

    ''' <summary>
    ''' Read once from the invoice's Sachbearbeiter in the constructor and used to preset the person
    ''' selector; a later selection does not update it.
    ''' </summary>
    Private m_pnr As String = ""


    ''' <summary>
    ''' WithEvents attaches m_LoadRechnung_PropertyChanged to whichever row is assigned, so
    ''' assigning through LoadRechnung moves the handler to the new row.
    ''' </summary>
    Private WithEvents m_LoadRechnung As DataRowView

    ''' <summary>
    ''' The same pair goes to CreateCategory/CreateWord in the constructor and to the document
    ''' dialog, so documents are created and opened under matching IDs.
    ''' </summary>
    Private m_CatID As Integer = 2060
    Private m_WID As Integer = 10


    Private m_PluginManager As ISH.PlugInLib.PlugInManager

    ''' <summary>
    ''' Policy inherited under the name below; its GroupLevel, compared with 500, decides whether
    ''' type defaults are applied, whether defaults may be edited and whether an existing invoice's
    ''' type stays editable.
    ''' </summary>
    Private m_SecPolicyZusatzinfoDefault As ISHPlugIn.LROOESecurityPolicy
    Public Const ProvidedNameRechnungsverwaltungAddDefaultInformation As String = "Rechnungsverwaltung_AddDefaultInformation"


#End Region


#Region "Properties"
    Private m_SaveCommand As DelegateCommand(Of Object)
    Private m_CopyCommand As DelegateCommand(Of Object)
    ''' <summary>
    ''' True makes OnSave insert a new invoice whatever the status, and makes ValidateRechnung run
    ''' the duplicate checks meant for new invoices.
    ''' </summary>
    Private m_Copy As Boolean = False

    Private m_RechnungAnzeigenCommand As DelegateCommand(Of Object)

    Private m_PersonauswahlCommand As DelegateCommand(Of Object)
    ''' <summary>
    ''' The constructor replaces this with a command that also uses OnCanCancel.
    ''' </summary>
    Private m_CommandCancel As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnCancel)
    Private m_CommandAbschliessen As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnAbschliessen, AddressOf OnCanAbschliessen)

    Private m_DeleteZusatzInfoCommand As DelegateCommand(Of Object)

    Private m_NewProjektNrCommand As DelegateCommand(Of Object)
    Private m_NewZusatzRowCommand As DelegateCommand(Of Object)
    Private m_EditZusatzDefaultCommand As DelegateCommand(Of Object)

    ''' <summary>
    ''' False only between a declined type change in UpdateZusatzInfoByRechnungsType and the
    ''' deferred revert in SelectedRechnungstyp; while False the type setter skips the default
    ''' update.
    ''' </summary>
    Private m_AllowUpdate As Boolean = True


#End Region


#Region "Properties"

    Public Property SelectProjektNr() As DataView
        Get
            Return m_selectProjektNR
        End Get
        Set(value As DataView)
            m_selectProjektNR = value
            OnPropertyChanged("SelectProjektNr")
        End Set
    End Property
    Public Property SelectedProjektNr() As DataRowView
        Get
            Return m_selectedProjektNR
        End Get
        Set(value As DataRowView)
            m_selectedProjektNR = value
            OnPropertyChanged("SelectedProjektNr")
            ' m_LoadRechnung must already be set, or a non-null selection throws here. Projektname
            ' falls back to an empty string when no project record is found.
            If value IsNot Nothing Then
                m_LoadRechnung("ProjektNr") = value("ProjektNr")
                LoadBereicheProjektstammdaten(value("ProjektNr"))

                'projektname einfügen
                Dim tProjekt As DataRow = DBLayer.GetProjektInfoByProjektnr(m_ds, m_selectedProjektNR("ProjektNr"))
                If tProjekt Is Nothing Then
                    LoadRechnung.Item("Projektname") = ""
                Else
                    LoadRechnung.Item("Projektname") = tProjekt("Projektname").ToString()
                End If
                ' Raised explicitly because columns of the row changed while the LoadRechnung
                ' property itself was not reassigned.
                OnPropertyChanged("LoadRechnung")
            End If
        End Set
    End Property
    Public Property SelectFirmen() As DataView
        Get
            Return m_SelectFirmen
        End Get
        Set(value As DataView)
            m_SelectFirmen = value
            OnPropertyChanged("SelectFirmen")
        End Set
    End Property
    Public Property SelectedFirma() As DataRowView
        Get
            Return m_SelectedFirma
        End Get
        Set(value As DataRowView)
            m_SelectedFirma = value
            OnPropertyChanged("SelectedFirma")
        End Set
    End Property
    Public Property SelectKostenart() As DataView
        Get
            Return m_SelectKostenart
        End Get
        Set(value As DataView)
            m_SelectKostenart = value
            OnPropertyChanged("SelectKostenart")
        End Set
    End Property
    Public Property SelectFirmenIntern() As DataView
        Get
            Return m_SelectFirmenIntern
        End Get
        Set(value As DataView)
            m_SelectFirmenIntern = value
            OnPropertyChanged("SelectFirmenIntern")
        End Set
    End Property
    Public Property SelectedFirmaIntern() As DataRowView
        Get
            Return m_SelectedFirmaIntern
        End Get
        Set(value As DataRowView)
            m_SelectedFirmaIntern = value
            OnPropertyChanged("SelectedFirmaIntern")
        End Set
    End Property
    Public Property SelectLiegenschaft() As DataView
        Get
            Return m_SelectLiegenschaft
        End Get
        Set(value As DataView)
            m_SelectLiegenschaft = value
            OnPropertyChanged("SelectLiegenschaft")
        End Set
    End Property
    Public Property SelectedLiegenschaft() As DataRowView
        Get
            Return m_SelectedLiegenschaft
        End Get
        Set(value As DataRowView)
            m_SelectedLiegenschaft = value
            OnPropertyChanged("SelectedLiegenschaft")
        End Set
    End Property
    Public Property SelectKostenstelle() As DataView
        Get
            Return m_SelectKostenstelle
        End Get
        Set(value As DataView)
            m_SelectKostenstelle = value
            OnPropertyChanged("SelectKostenstelle")
        End Set
    End Property
    Public Property SelectedKostenstelle() As DataRowView
        Get
            Return m_SelectedKostenstelle
        End Get
        Set(value As DataRowView)
            m_SelectedKostenstelle = value
            OnPropertyChanged("SelectedKostenstelle")

        End Set
    End Property
    Public Property SelectRechnungstypen() As DataView
        Get
            Return m_SelectRechnungstypen
        End Get
        Set(value As DataView)
            m_SelectRechnungstypen = value
            OnPropertyChanged("SelectRechnungstypen")
        End Set
    End Property
    Public Property SelectedRechnungstyp() As DataRowView
        Get
            Return m_SelectedRechnungstyp
        End Get
        Set(value As DataRowView)

            ' The previous type is kept so that a change the user declines can be undone.
            Dim oldvalue As DataRowView = m_SelectedRechnungstyp
            m_SelectedRechnungstyp = value

            If m_AllowUpdate = True Then
                UpdateZusatzInfoByRechnungsType()

                ' The revert is queued on the current dispatcher and runs after this setter
                ' returns. It assigns the old type while m_AllowUpdate is still False, so neither
                ' the update nor its prompt runs again, and only afterwards re-enables updates.
                If m_AllowUpdate = False Then
                    System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(
                        New Action(
                            Sub()
                                SelectedRechnungstyp = oldvalue
                                m_AllowUpdate = True
                            End Sub))

                End If

            End If
            OnPropertyChanged("SelectedRechnungstyp")
        End Set
    End Property
    Public Property SelectSofortmassnahmen() As DataView
        Get
            Return m_SelectSofortmassnahmen
        End Get
        Set(value As DataView)
            m_SelectSofortmassnahmen = value
            OnPropertyChanged("SelectSofortmassnahmen")
        End Set
    End Property
    Public Property SelectedSofortmassnahmen() As DataRowView
        Get
            Return m_SelectedSofortmassnahmen
        End Get
        Set(value As DataRowView)
            m_SelectedSofortmassnahmen = value
            OnPropertyChanged("SelectedSofortmassnahmen")
        End Set
    End Property
    Public Property SelectSatzarten() As DataView
        Get
            Return m_SelectSatzarten
        End Get
        Set(value As DataView)
            m_SelectSatzarten = value
            OnPropertyChanged("SelectSatzarten")
        End Set
    End Property
    Public Property SelectedSatzart() As DataRowView
        Get
            Return m_SelectedSatzart
        End Get
        Set(value As DataRowView)
            m_SelectedSatzart = value
            OnPropertyChanged("SelectedSatzart")
            ' A cleared selection leaves SatzartText as it was.
            If m_SelectedSatzart Is Nothing Then Exit Property

            'Satzarttext einfügen
            Dim tSatzart As DataRowView = DBLayer.GetSatzartenByID(m_ds, m_SelectedSatzart("SatzartID"))
            ' SatzartText joins Satzarttext and Buchungsart with one space, e.g. "A" and "B" give
            ' "A B"; no record gives an empty string.
            If tSatzart Is Nothing Then
                LoadRechnung.Item("SatzartText") = ""
            Else
                LoadRechnung.Item("SatzartText") = tSatzart("Satzarttext").ToString & " " & tSatzart("Buchungsart").ToString
            End If
            OnPropertyChanged("LoadRechnung")
        End Set
    End Property
    Public Property SelectSubkonto() As DataView
        Get
            Return m_SelectSubkonto
        End Get
        Set(value As DataView)
            m_SelectSubkonto = value
            OnPropertyChanged("SelectSubkonto")
        End Set
    End Property
    Public Property SelectedSubkonto() As DataRowView
        Get
            Return m_SelectedSubkonto
        End Get
        Set(value As DataRowView)
            m_SelectedSubkonto = value
            OnPropertyChanged("SelectedSubkonto")
        End Set
    End Property
    ''' <summary>
    ''' For a saved invoice (autoid set) each read runs the order query and rewrites auftragsnr,
    ''' including the many LoadRechnung.Item calls in this class. Each result row adds
    ''' Auftragsnummer, " - ", Kurztitel and a space: orders 1 (X) and 2 (Y) give "1 - X 2 - Y ". An
    ''' unsaved invoice or one without orders keeps its auftragsnr.
    ''' </summary>
    Public Overrides Property LoadRechnung() As DataRowView
        Get
            'aufträge zusammenbauen
            Dim tAuftrag As String = ""
            Dim sql As String = ""

            If Not m_LoadRechnung Is Nothing Then
                If Not IsDBNull(m_LoadRechnung("autoid")) Then
                    sql &= "select atv.Kurztitel as ATVKurz,atvpos.Kurztitel as POSKurz,atv.auftragsnummer as ATVAuftragsnr from ATV_Pos_Rechnung atvr" & vbNewLine
                    sql &= "left join atv_auftrag atvPos on atvr.PosID = atvpos.ID" & vbNewLine
                    sql &= "left join atv_auftrag atv on atv.id = atvpos.ParentID" & vbNewLine

                    sql &= "where atvr.rechnungsid=" & m_LoadRechnung("autoid") & vbNewLine

                    Dim tblAuftraege As DataTable = m_ds.RunQuery(sql)
                    ' One row per linked position, so an order with several positions on this
                    ' invoice appears that many times in the text.
                    For Each row As DataRow In tblAuftraege.Rows

                        tAuftrag &= row("ATVAuftragsnr") & " - " & row("ATVKurz") & " "
                    Next
                    If tAuftrag <> String.Empty Then
                        m_LoadRechnung("auftragsnr") = tAuftrag
                    End If
                End If
            End If


            Return m_LoadRechnung
        End Get
        Set(value As DataRowView)
            ' Dependent lists are not reloaded here; the constructor calls
            ' LoadBereicheProjektstammdaten and LoadZusatzinfos after assigning.
            m_LoadRechnung = value
            OnPropertyChanged("LoadRechnung")
        End Set
    End Property
    Public Property Zustatzinfos() As DataView
        Get
            Return m_Zustatzinfos
        End Get
        Set(value As DataView)
            m_Zustatzinfos = value
            OnPropertyChanged("Zustatzinfos")
        End Set
    End Property

    Public Property SelectBereiche() As DataView
        Get
            Return m_SelectBereiche
        End Get
        Set(value As DataView)
            m_SelectBereiche = value
            OnPropertyChanged("SelectBereiche")
        End Set
    End Property
    Public Property SelectedBereich() As DataRowView
        Get
            Return m_SelectedBereich
        End Get
        Set(value As DataRowView)
            m_SelectedBereich = value
            OnPropertyChanged("SelectedBereich")
            ' The chosen row must carry a projektnr column, since the description is looked up by
            ' Symbol and project. The blank first row has Symbol "", so choosing it writes an
            ' empty Bereich.
            If m_SelectedBereich IsNot Nothing Then

                'Bereichstext einfügen
                Dim tBereich As DataRow = DBLayer.GetBereichsBeschreibungByID(m_ds, m_SelectedBereich("Symbol"), value("projektnr").ToString)
                If tBereich Is Nothing Then
                    LoadRechnung.Item("Bereichtext") = ""
                Else
                    LoadRechnung.Item("Bereichtext") = tBereich("Beschreibung").ToString
                End If
                m_LoadRechnung.Item("Bereich") = m_SelectedBereich("Symbol")
                OnPropertyChanged("LoadRechnung")
            End If
        End Set
    End Property
    Public Property SelectJahre() As DataView
        Get
            Return m_SelectJahre
        End Get
        Set(value As DataView)
            m_SelectJahre = value
            OnPropertyChanged("SelectJahre")
        End Set
    End Property
    Public Property SelectedJahr() As DataRowView
        Get
            Return m_SelectedJahr
        End Get
        Set(value As DataRowView)
            m_SelectedJahr = value
            OnPropertyChanged("SelectedJahr")
        End Set
    End Property
    Public Property Dienststellen() As DataView
        Get
            Return m_Dienststellen
        End Get
        Set(value As DataView)
            m_Dienststellen = value
            OnPropertyChanged("Dienststellen")
        End Set
    End Property

    ''' <summary>
    ''' Set to True by the constructor and after saves when the defaults level is 500 or below;
    ''' nothing here sets it back to False.
    ''' </summary>
    Public Property RechnungsTypeReadOnly As Boolean
        Get
            Return m_RechnungsTypeReadOnly
        End Get
        Set(value As Boolean)
            m_RechnungsTypeReadOnly = value
            OnPropertyChanged("RechnungsTypeReadOnly")
        End Set
    End Property

#End Region

#Region "Konstruktor"


    ''' <summary>
    ''' Order matters: lookups load before the invoice is bound, so the first
    ''' LoadBereicheProjektstammdaten call, made without a row, lists all Bereiche, and the second
    ''' narrows them to the invoice's project. Additional info is loaded before the default type is
    ''' chosen, so that choice can replace those rows with the type's defaults.
    ''' </summary>
    Public Sub New(ds As ISHDataSource, Rechnung As DataRowView, status As RechnungList.ModeEnumRechnung, secPolicy As Secure.Interface.ISecurityPolicy, pluginmanager As ISH.PlugInLib.PlugInManager)
        m_ds = ds
        m_Status = status
        m_secPolicy = secPolicy
        m_PluginManager = pluginmanager

        m_PersonauswahlCommand = New DelegateCommand(Of Object)(AddressOf OnPersonauswahl, AddressOf OnCanPersonauswahl)
        m_CommandCancel = New DelegateCommand(Of Object)(AddressOf OnCancel, AddressOf OnCanCancel)

        m_RechnungAnzeigenCommand = New DelegateCommand(Of Object)(AddressOf OnRechnungAnzeigen, AddressOf OnCanRechnungAnzeigen)

        m_DeleteZusatzInfoCommand = New DelegateCommand(Of Object)(AddressOf OnDeleteZusatzInfo, AddressOf OnCanDeleteZusatzInfo)


        m_NewProjektNrCommand = New DelegateCommand(Of Object)(AddressOf OnNewProjektNrCommand, AddressOf OnCanNewProjektNrCommand)
        m_NewZusatzRowCommand = New DelegateCommand(Of Object)(AddressOf OnNewZusatzRow, AddressOf OnCanNewZusatzRow)
        m_EditZusatzDefaultCommand = New DelegateCommand(Of Object)(AddressOf OnEditZusatzDefault, AddressOf OnCanEditZusatzDefault)


        m_SecPolicyZusatzinfoDefault = ISHPlugIn.LROOESecurityProvider.GetInheritedSecPolicy(ProvidedNameRechnungsverwaltungAddDefaultInformation)


        ' Runs on every construction, before any list loads.
        ISH.BLL.FMDocuments.CreateCategory(m_ds, m_CatID, "Rechnungsverwaltung", "RECHNUNGSVERWALTUNG", "Rechnungsverwaltung")
        ISH.BLL.FMDocuments.CreateWord(m_ds, m_CatID, m_WID, "RECHNUNGSVERWALTUNG")

        LoadProjektnr()
        LoadFirmen()
        LoadFirmenIntern()
        LoadLiegenschaft()
        LoadKostenstellen()
        LoadRechnungstypen()
        LoadSatzart()
        LoadSubkonto()
        ' Runs before LoadRechnung is assigned, so it reads the constructor argument directly.
        LoadSachbearbeiter(Rechnung)
        LoadBereicheProjektstammdaten("")

        LoadDienststellen()
        LoadJahre()

        LoadSofortmassnahmen()
        LoadKostenart()


        ' Going through the property attaches the WithEvents handler and raises the change
        ' notification.
        LoadRechnung = Rechnung

        LoadBereicheProjektstammdaten("")
        LoadZusatzinfos()


        ' The configured default type is selected through the property, which also applies its
        ' defaults; without a match the first listed type is stored, so at least one invoice type
        ' must exist. Manuell is reset on the passed row.
        If m_Status = RechnungList.ModeEnumRechnung.Neu Then
            SelectDefaultRechnungsTyp()
            If SelectedRechnungstyp Is Nothing Then
                LoadRechnung.Item("Rechnungstyp") = SelectRechnungstypen(0).Item("Autoid")
            Else
                LoadRechnung.Item("Rechnungstyp") = SelectedRechnungstyp.Item("Autoid")
            End If
            Rechnung("Manuell") = False
        Else
            ' For an existing invoice a defaults level above 500 leaves the type editable; 500 or
            ' below makes it read-only.
            If m_SecPolicyZusatzinfoDefault.GroupLevel > 500 Then

            Else
                RechnungsTypeReadOnly = True
            End If

        End If

        ' Both commands run OnSave and differ only in their can-execute predicate, which clears or
        ' sets m_Copy.
        m_SaveCommand = New DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanSave)
        m_CopyCommand = New DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanCopy)

    End Sub
#End Region


    ''' <summary>
    ''' Projects by number behind a blank first entry; value and display column are both projektnr,
    ''' so the second write in InsertLeerzeileToDatatable leaves "" there instead of -1.
    ''' </summary>
    Private Sub LoadProjektnr()
        Try

            Dim sql As String = "select projektnr from t_baup_projektdaten order by projektnr"
            Dim tblProjekt As DataTable = m_ds.RunQuery(sql)

            InsertLeerzeileToDatatable(tblProjekt, "projektnr", "projektnr")

            SelectProjektNr = tblProjekt.DefaultView

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Neu and Bearbeiten call GetAlleFirmen with a different first flag; any other status binds an
    ''' empty table.
    ''' </summary>
    Private Sub LoadFirmen()
        Try
            Dim tbl As New DataTable
            If m_Status = RechnungList.ModeEnumRechnung.Neu Then
                tbl = ISH.BLL.FMFirmen.GetAlleFirmen(m_ds, True, True)
            ElseIf m_Status = RechnungList.ModeEnumRechnung.Bearbeiten Then
                tbl = ISH.BLL.FMFirmen.GetAlleFirmen(m_ds, False, True)
            End If

            SelectFirmen = tbl.DefaultView

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Sub LoadFirmenIntern()
        Try

            Dim tbl As DataTable = DBLayer.GetAlleFirmenIntern(m_ds)

            SelectFirmenIntern = tbl.DefaultView

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Sub LoadLiegenschaft()
        Try
            Dim tbl As DataTable = ISH.BLL.FMObjektLayer.GetAlleObjekteMitLiegenschaften(m_ds, True, "namegesamt")


            ' Blank first entry: RKVID -1, Wirtschaftskoerper "".
            InsertLeerzeileToDatatable(tbl, "RKVID", "Wirtschaftskoerper")
            SelectLiegenschaft = tbl.DefaultView

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Sub LoadKostenstellen()
        Try

            Dim tbl As DataTable = DBLayer.GetAlleKostenstellen(m_ds)
            InsertLeerzeileToDatatable(tbl, "ID", "KostenstelleLang")
            SelectKostenstelle = tbl.DefaultView


        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Errors are swallowed; m_pnr stays "" when Sachbearbeiter is DBNull.
    ''' </summary>
    Private Sub LoadSachbearbeiter(ByRef tRechnung As DataRowView)
        Try

            If Not IsDBNull(tRechnung("Sachbearbeiter")) Then
                m_pnr = tRechnung("Sachbearbeiter")
            End If


        Catch ex As Exception

        End Try
    End Sub
    Private Sub LoadRechnungstypen()
        Try

            ' Bound as returned, without a blank entry, so index 0 in the constructor is a real
            ' type.
            SelectRechnungstypen = DBLayer.GetAlleRechnungstypen(m_ds)

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Sub LoadSatzart()
        Try

            Dim tbl As DataTable = DBLayer.GetAlleSatzarten(m_ds)

            ' The blank entry carries SatzartID -1, which ValidateRechnung treats as no Satzart
            ' for a Baurechnung.
            InsertLeerzeileToDatatable(tbl, "SatzartID", "SatzartDisplay")

            SelectSatzarten = tbl.DefaultView

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Sub LoadSubkonto()
        Try

            Dim tbl As DataTable = DBLayerKonto.GetKontoAlle(m_ds)

            SelectSubkonto = tbl.DefaultView

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty projektnr falls back to the invoice's own project. With no invoice row all Bereiche
    ''' are listed; with a row whose ProjektNr is DBNull the list becomes Nothing even if a number
    ''' was passed; otherwise the project's Bereiche follow a blank entry.
    ''' </summary>
    Private Sub LoadBereicheProjektstammdaten(projektnr As String)
        Try
            'Wenn val = DbNull.value dann bereiche von allen ansonsten von ausgewähltem Projekt
            If projektnr = String.Empty Then
                If m_LoadRechnung IsNot Nothing Then
                    If Not IsDBNull(m_LoadRechnung("projektnr")) Then
                        projektnr = m_LoadRechnung("projektnr")
                    End If
                End If
            End If

            If m_LoadRechnung Is Nothing Then
                'Sonst alle bereiche
                Dim tbl As DataTable = DBLayer.GetAlleBereiche(m_ds, "")
                InsertLeerzeileToDatatable(tbl, "Symbol", "Symbol")
                SelectBereiche = tbl.DefaultView
            Else
                If Not IsDBNull(m_LoadRechnung("ProjektNr")) Then
                    Dim tbl As DataTable = DBLayer.GetAlleBereiche(m_ds, projektnr)
                    InsertLeerzeileToDatatable(tbl, "Symbol", "Symbol")

                    Dim sym As String = ""

                    ' The invoice's Bereich is saved before the list is swapped and written back
                    ' afterwards, so the row keeps its Bereich whatever the bound selection does
                    ' meanwhile.
                    If Not IsDBNull(m_LoadRechnung("bereich")) Then

                        sym = m_LoadRechnung("bereich")


                        SelectBereiche = tbl.DefaultView
                        m_LoadRechnung("bereich") = sym
                    Else
                        SelectBereiche = tbl.DefaultView
                    End If


                Else

                    SelectBereiche = Nothing
                End If
            End If


        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub


    ''' <summary>
    ''' 41 rows, 1990 to 2030 inclusive; Columns.Add with a name only makes a String column, so the
    ''' years are stored as text such as "1990".
    ''' </summary>
    Private Sub LoadJahre()
        Try

            Dim tbl As New DataTable
            tbl.Columns.Add("Jahr")

            For jahr As Integer = 1990 To 2030
                Dim tRow As DataRow = tbl.NewRow
                tRow("Jahr") = jahr
                tbl.Rows.Add(tRow)
            Next

            SelectJahre = tbl.DefaultView

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler beim Laden der Jahre", ex)
        End Try
    End Sub
    Private Sub LoadDienststellen()
        Try
            Dim tbl As DataTable = DBLayer.GetDienststellen(m_ds)
            ' Marks all loaded rows unchanged before binding.
            tbl.AcceptChanges()
            Dienststellen = tbl.DefaultView


        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fixed list whose text is both value and display, led by an empty entry like the blank rows
    ''' of the other lists.
    ''' </summary>
    Private Sub LoadSofortmassnahmen()
        Try
            Dim tbl As New DataTable
            tbl.Columns.Add("Sofortmassnahmen")
            'Leerzeile für die Bindung
            Dim tRow As DataRow = tbl.NewRow
            tRow("Sofortmassnahmen") = ""
            tbl.Rows.Add(tRow)


            tRow = tbl.NewRow
            tRow("Sofortmassnahmen") = "Gefahr in Verzug"
            tbl.Rows.Add(tRow)
            tRow = tbl.NewRow
            tRow("Sofortmassnahmen") = "Sofortmaßnahme"
            tbl.Rows.Add(tRow)
            tRow = tbl.NewRow
            tRow("Sofortmassnahmen") = "Gesetzl. Wartung"
            tbl.Rows.Add(tRow)
            tRow = tbl.NewRow
            tRow("Sofortmassnahmen") = "Vertrag"
            tbl.Rows.Add(tRow)
            tRow = tbl.NewRow
            tRow("Sofortmassnahmen") = "Rahmenvereinbarung"
            tbl.Rows.Add(tRow)
            SelectSofortmassnahmen = tbl.DefaultView
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Uses ID 0 while the invoice is unsaved. The handler is attached to the table that is bound,
    ''' so validation follows the table now shown; OnSave calls this again after a successful save.
    ''' </summary>
    Private Sub LoadZusatzinfos()

        Try
            Dim rechnungID As Integer = 0

            If Not IsDBNull(LoadRechnung.Row("autoid")) Then
                rechnungID = LoadRechnung.Row("autoid")
            End If

            Dim dt As DataTable = DBLayer.GetRechnungZusatzinfo(m_ds, rechnungID)

            Zustatzinfos = dt.DefaultView
            AddHandler dt.RowChanged, New DataRowChangeEventHandler(AddressOf ZusatzInfoChanged)

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try

    End Sub
    Private Sub LoadKostenart()
        Try

            Dim tbl As DataTable = DBLayer.GetKostenarten(m_ds)

            SelectKostenart = tbl.DefaultView
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on each RowChanged, including adds and AcceptChanges. Errors are cleared first, then a
    ''' live row with DBNull or empty Info is flagged. ValidateRechnung refuses to save while any
    ''' row has errors, so a blank row from OnNewZusatzRow blocks saving until filled or deleted.
    ''' </summary>
    Private Sub ZusatzInfoChanged(sender As Object, e As DataRowChangeEventArgs)

        If Not e.Row Is Nothing Then
            e.Row.ClearErrors()
            If e.Row.RowState <> DataRowState.Deleted AndAlso e.Row.RowState <> DataRowState.Detached Then
                If IsDBNull(e.Row("Info")) OrElse e.Row("Info") = "" Then
                    e.Row.SetColumnError("Info", "Die Information muss ausgefüllt sein!")
                Else

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Compares the configured name case-insensitively with RechnungsTyp and selects the first
    ''' match through the property, so the setter's default update runs. An empty setting or no
    ''' match leaves the selection empty.
    ''' </summary>
    Private Sub SelectDefaultRechnungsTyp()
        Try


            'select Default Rechnungstyp
            Dim selTyp As String = ISH.PropertyService.Get("RKVView.Rechnungsverwaltung.DefaultRechnungsTyp", "")
            If selTyp <> "" Then
                For Each drv As Object In SelectRechnungstypen
                    If drv("RechnungsTyp").ToString.ToLower = selTyp.ToLower Then
                        SelectedRechnungstyp = drv
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MainFunctionsViewModel), "Fehler" + vbNewLine + ex.Message, ex)
        End Try
    End Sub



    Public ReadOnly Property SaveCommand() As DelegateCommand(Of Object)
        Get
            Return m_SaveCommand
        End Get
    End Property
    Public ReadOnly Property CopyCommand() As DelegateCommand(Of Object)
        Get
            Return m_CopyCommand
        End Get
    End Property

    ''' <summary>
    ''' The command parameter must be this view model type; Nothing or another object throws at the
    ''' first cast and nothing is saved. Choosing the blank project, whose first column is "",
    ''' copies that empty value into projektnr.
    ''' </summary>
    Private Sub OnSave(param As Object)

        Try
            If CType(param, MainFunctionsViewModel).m_selectedProjektNR IsNot Nothing Then
                If CType(param, MainFunctionsViewModel).m_selectedProjektNR.Row.ItemArray(0) = String.Empty Then
                    m_LoadRechnung("projektnr") = CType(param, MainFunctionsViewModel).m_selectedProjektNR.Row.ItemArray(0)
                End If
            End If


            Dim boolRechnung As Boolean = False
            Dim boolResult As Boolean = False

            If m_Status = RechnungList.ModeEnumRechnung.Neu Or m_Copy = True Then
                boolRechnung = DBLayer.InsertUpdateRechnung(m_ds, LoadRechnung, RechnungList.ModeEnumRechnung.Neu)
            ElseIf m_Status = RechnungList.ModeEnumRechnung.Bearbeiten Then
                boolRechnung = DBLayer.InsertUpdateRechnung(m_ds, LoadRechnung, RechnungList.ModeEnumRechnung.Bearbeiten)

                ' Set after the update call, so it is not among the values just written.
                LoadRechnung("CHDAT") = Now
            End If

            ' Written even when the invoice write failed; each result is checked on its own and
            ' one message covers both.
            boolResult = DBLayer.InsertUpdateRechnungZusatzInfo(m_ds, Zustatzinfos.Table, LoadRechnung)

            If boolResult = True Then
                Zustatzinfos.Table.AcceptChanges()
                ' Reloads the notes, so new ones get the IDs the database gave them.
                LoadZusatzinfos()
            End If


            If boolRechnung = True And boolResult = True Then

            Else
                MsgBox("Fehler beim Speichern", vbExclamation)
            End If

            ' Once the invoice is stored, later saves update it. The copy flag is cleared after
            ' every save that did not throw.
            If boolRechnung = True Then m_Status = RechnungList.ModeEnumRechnung.Bearbeiten
            m_Copy = False
            ' Same rule as in the constructor: after any save that did not throw, a level of 500
            ' or below locks the type.
            If m_SecPolicyZusatzinfoDefault.GroupLevel > 500 Then

            Else
                RechnungsTypeReadOnly = True
            End If


        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MainFunctionsViewModel), "Fehler beim Speichern(OnSave) " + vbNewLine + ex.Message, ex)

        End Try

    End Sub
    ''' <summary>
    ''' Clears m_Copy on every evaluation, so whichever of OnCanSave and OnCanCopy ran last decides
    ''' whether OnSave inserts a copy. Validation, with its message boxes, runs only for a non-null
    ''' parameter; an exception falls through and the function returns False.
    ''' </summary>
    Private Function OnCanSave(param As Object) As Boolean

        Try
            m_Copy = False
            If m_secPolicy.AllowWrite Then

                If Not param Is Nothing Then
                    If Not ValidateRechnung(m_LoadRechnung) Then
                        Return False
                    End If
                End If

                Return True
            Else
                Return False

            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MainFunctionsViewModel), "Fehler beim Speichern(OnCanSave) " & vbNewLine & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Mirror of OnCanSave that sets m_Copy, so validation runs the duplicate checks for new
    ''' invoices.
    ''' </summary>
    Private Function OnCanCopy(param As Object) As Boolean

        Try
            m_Copy = True
            If m_secPolicy.AllowWrite Then

                If Not param Is Nothing Then
                    If Not ValidateRechnung(m_LoadRechnung) Then
                        Return False
                    End If
                End If

                Return True
            Else
                Return False

            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MainFunctionsViewModel), "Fehler beim Speichern(OnCanCopy) " & vbNewLine & ex.Message, ex)
        End Try
    End Function
    Public ReadOnly Property RechnungAnzeigen() As DelegateCommand(Of Object)
        Get
            Return m_RechnungAnzeigenCommand
        End Get
    End Property
    ''' <summary>
    ''' Only a saved invoice opens the document dialog, keyed by m_CatID, m_WID and its autoid.
    ''' Upload folder, server paths, timeout and server use come from PropertyService with fallback
    ''' defaults, and write permission controls adding and removing. The dialog is modal and
    ''' disposed when it closes.
    ''' </summary>
    Private Sub OnRechnungAnzeigen(param As Object)
        If Not IsDBNull(LoadRechnung.Row("autoid")) Then
            m_Rechnungsnr = LoadRechnung.Row("RechnungsNr")

            Dim tDoc As New ISH.BLL.LROOE.FDoc(m_ds, m_PluginManager, m_CatID, m_WID, LoadRechnung.Row("autoid"), m_secPolicy.AllowWrite, ISH.PropertyService.Get("RKVView.Rechnungsverwaltung.DokumentenUpload", "d:\Temp"))
            tDoc.DocServerPath = ISH.PropertyService.Get("RKVView.Documents.DocServerPath", "L:\RKVView_Dokumente")
            tDoc.DocServerVerifyPath = ISH.PropertyService.Get("RKVView.Documents.DocServerVerifyPath", "L:\RKVView_Dokumente\Verify")
            tDoc.DocServerTimeOut = ISH.PropertyService.Get("RKVView.Documents.Timeout", 120)
            tDoc.DocServerUse = ISH.PropertyService.Get("RKVView.Documents.UseDocServer", True)

            tDoc.ShowAddLink = m_secPolicy.AllowWrite
            tDoc.ShowEntfernenColumn = m_secPolicy.AllowWrite
            tDoc.ShowDialog()
            tDoc.Dispose()
            tDoc = Nothing

        Else
            MsgBox("Bitte Speichern Sie die Rechnung." & vbNewLine & "Erst danach kann eine Rechnung hinzugefügt werden.", vbInformation)
        End If
    End Sub
    Private Function OnCanRechnungAnzeigen(param As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Depth-first: each subfolder's files are scanned, then its own subfolders. Files in the
    ''' starting folder itself are not scanned here. If listing subfolders fails, the error is
    ''' logged and that branch is skipped.
    ''' </summary>
    Private Sub DirSearch(dirinfo As DirectoryInfo)
        Try
            Dim allDirInfo As DirectoryInfo() = dirinfo.GetDirectories

            For Each subDir As DirectoryInfo In allDirInfo

                OrdnerDurchsuchen(subDir)
                DirSearch(subDir)

            Next
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler beim Durchsuchen der Verzeichnisse", ex)
        End Try
    End Sub
    ''' <summary>
    ''' A file name split at underscores must give exactly three parts with the middle one equal to
    ''' m_Rechnungsnr: "a_4711_b.pdf" gives "a", "4711", "b.pdf" and matches invoice 4711. Each
    ''' match is started via Process and sets m_RechnungGeoeffnet; a name with more underscores
    ''' never matches.
    ''' </summary>
    Private Sub OrdnerDurchsuchen(dir1 As DirectoryInfo)
        Try

            Dim dateien() As String = Directory.GetFiles(dir1.FullName)

            For Each datei As String In dateien
                Dim info As String = Path.GetFileName(datei)
                Dim str() As String = info.Split("_"c)

#Region "Rechnungsformat"
                'rechnnungsnr allgemein Rechnungsformat '11-13_Rechnungsnr_RKV.pdf 3:--> 
                If str.Length = 3 Then
                    Dim Rechnungsnr As String = str(1)
                    If Rechnungsnr = m_Rechnungsnr Then
                        Dim prozess As New Process
                        prozess.StartInfo.FileName = datei
                        prozess.Start()
                        m_RechnungGeoeffnet = True
                    End If
                End If
            Next

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MainFunctionsViewModel), " Fehler beim Auslesen oder Öffnen der Programme " + ex.Message, ex)
        End Try
    End Sub


#End Region

#Region "Berechtigung"
    Public ReadOnly Property PersonauswahlCommand() As DelegateCommand(Of Object)
        Get
            Return m_PersonauswahlCommand
        End Get
    End Property
    ''' <summary>
    ''' The selector is preset with m_pnr plus a semicolon. On OK all semicolons are removed from
    ''' the chosen numbers, so several picks would be joined into one string. The parameter is used
    ''' late-bound and must offer GetBindingExpression for TextBox.TextProperty; its target is
    ''' refreshed to show the new value.
    ''' </summary>
    Private Sub OnPersonauswahl(param As Object)

        Dim selector As New ISH.BLL.Persons.PersonSelector(m_pnr & ";", 1, m_ds, 1, 0, 2, Nothing)
        If selector.ShowSelector(Nothing) = System.Windows.Forms.DialogResult.OK Then
            LoadRechnung("Sachbearbeiter") = selector.PNRs.Replace(";", "")

            param.GetBindingExpression(System.Windows.Controls.TextBox.TextProperty).UpdateTarget()
        End If
    End Sub
    Private Function OnCanPersonauswahl(param As Object) As Boolean
        Return True
    End Function
#End Region


    Public ReadOnly Property CancelCommand() As DelegateCommand(Of Object)
        Get
            Return m_CommandCancel
        End Get
    End Property
    Private Sub OnCancel(param As Object)
        Try
            If param <> "Save" Then
            End If
            ' Rejects all pending changes of the invoice row, then raises the closed event; errors
            ' are swallowed. OnAbschliessen closes through here after saving.
            LoadRechnung.Row.RejectChanges()
            RaiseClosedEvent()
        Catch ex As Exception

        End Try
    End Sub
    Private Function OnCanCancel(param As Object) As Boolean
        Return True
    End Function
    Public ReadOnly Property AbschliessenCommand() As DelegateCommand(Of Object)
        Get
            Return m_CommandAbschliessen
        End Get
    End Property
    ''' <summary>
    ''' Saves like OnSave but without the copy case, then closes the screen. A failed save is
    ''' reported and the screen stays open. Exceptions here are only logged.
    ''' </summary>
    Private Sub OnAbschliessen(param As Object)
        Try
            Dim boolRechnung As Boolean = False
            Dim boolResult As Boolean = False

            ' Unlike OnSave, the status switches right after a successful insert, before the
            ' additional info is written, and m_Copy is ignored.
            If m_Status = RechnungList.ModeEnumRechnung.Neu Then

                boolRechnung = DBLayer.InsertUpdateRechnung(m_ds, LoadRechnung, RechnungList.ModeEnumRechnung.Neu)
                If boolRechnung = True Then m_Status = RechnungList.ModeEnumRechnung.Bearbeiten

            ElseIf m_Status = RechnungList.ModeEnumRechnung.Bearbeiten Then
                boolRechnung = DBLayer.InsertUpdateRechnung(m_ds, LoadRechnung, RechnungList.ModeEnumRechnung.Bearbeiten)
                LoadRechnung("CHDAT") = Now
            End If

            boolResult = DBLayer.InsertUpdateRechnungZusatzInfo(m_ds, Zustatzinfos.Table, LoadRechnung)

            If boolResult = True Then
                ' No reload here, because the screen closes on success.
                Zustatzinfos.Table.AcceptChanges()
            End If


            If boolRechnung = True And boolResult Then
                ' Closing through OnCancel also rejects any changes still pending on the in-memory
                ' row.
                OnCancel(Nothing)
            Else
                MsgBox("Fehler beim Speichern", vbExclamation)
            End If


        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctions), "Fehler OnAbschliessen", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same checks as OnCanSave but m_Copy is left alone, so validation uses whatever copy flag the
    ''' last save or copy check left.
    ''' </summary>
    Private Function OnCanAbschliessen(param As Object) As Boolean
        Try

            If m_secPolicy.AllowWrite Then

                If Not param Is Nothing Then
                    If Not ValidateRechnung(m_LoadRechnung) Then
                        Return False
                    End If
                End If


                Return True
            Else
                Return False

            End If

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctions), "Fehler OnCanAbschliessen", ex)

        End Try
    End Function

    Public ReadOnly Property DeleteZusatzInfoCommand() As DelegateCommand(Of Object)
        Get
            Return m_DeleteZusatzInfoCommand
        End Get
    End Property
    ''' <summary>
    ''' The grid's new-item placeholder, whose text is "{NewItemPlaceholder}", is ignored. Errors
    ''' are cleared first because a deleted row that came from the database stays in the table until
    ''' AcceptChanges, and its errors would still make ValidateRechnung refuse to save.
    ''' </summary>
    Private Sub OnDeleteZusatzInfo(param As Object)
        Try

            If param IsNot Nothing AndAlso param.ToString.ToLower <> "{newitemplaceholder}" Then
                If MsgBox("Sind Sie sicher das Sie diesen Eintrag löschen möchten?", vbQuestion Or vbYesNo, "Rechnungsverwaltung") = vbYes Then

                    If CType(param, DataRowView).Row.HasErrors Then
                        CType(param, DataRowView).Row.ClearErrors()
                    End If

                    CType(param, DataRowView).Delete()

                End If
            End If

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler beim Löschen", ex)
        End Try
    End Sub
    Private Function OnCanDeleteZusatzInfo(param As Object) As Boolean
        If m_secPolicy.AllowWrite Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Property NewProjektNrCommand() As DelegateCommand(Of Object)
        Get
            Return m_NewProjektNrCommand
        End Get
        Set(value As DelegateCommand(Of Object))
            m_NewProjektNrCommand = value

        End Set
    End Property
    Private Sub OnNewProjektNrCommand(param As Object)
        Try

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Function OnCanNewProjektNrCommand(param As Object) As Boolean
        If m_secPolicy.AllowWrite Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Property NewZusatzRowCommand() As DelegateCommand(Of Object)
        Get
            Return m_NewZusatzRowCommand
        End Get
        Set(value As DelegateCommand(Of Object))
            m_NewZusatzRowCommand = value

        End Set
    End Property
    ''' <summary>
    ''' Adds an empty row, which ZusatzInfoChanged flags at once for its missing Info, and puts it
    ''' in edit mode. For a DataGrid parameter the row's position in Zustatzinfos is used as the
    ''' grid item index to scroll to and select; failures there are ignored and the row stays.
    ''' </summary>
    Private Sub OnNewZusatzRow(param As Object)
        Try

            Dim tRow As DataRow = Zustatzinfos.Table.NewRow
            Zustatzinfos.Table.Rows.Add(tRow)

            tRow.BeginEdit()
            Try

                If Not param Is Nothing AndAlso TypeOf param Is System.Windows.Controls.DataGrid Then

                    Dim grid As System.Windows.Controls.DataGrid = CType(param, System.Windows.Controls.DataGrid)

                    For i As Integer = 0 To Zustatzinfos.Count - 1

                        ' Assumes the grid lists its items in the same order as the Zustatzinfos
                        ' view.
                        If Zustatzinfos(i).Row Is tRow Then
                            grid.ScrollIntoView(grid.Items(i))
                            grid.SelectedItem = grid.Items(i)
                            Exit For
                        End If
                    Next

                End If
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Function OnCanNewZusatzRow(param As Object) As Boolean
        If m_secPolicy.AllowWrite Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Property EditZusatzDefaultCommand() As DelegateCommand(Of Object)
        Get
            Return m_EditZusatzDefaultCommand
        End Get
        Set(value As DelegateCommand(Of Object))
            m_EditZusatzDefaultCommand = value

        End Set
    End Property
    Private Sub OnEditZusatzDefault(param As Object)
        Try

            ' Opens the defaults dialog for the current type; with no type selected the AutoID
            ' lookup throws and is only logged.
            Dim dlg As New dZusatzInfoDefaultConfig(m_ds, SelectRechnungstypen.Table, SelectedRechnungstyp("AutoID"))
            dlg.ShowDialog()

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub
    Private Function OnCanEditZusatzDefault(param As Object) As Boolean
        ' Needs write access on both policies and a defaults level of 500 or below, the same range
        ' in which a type change applies defaults.
        If m_secPolicy.AllowWrite AndAlso m_SecPolicyZusatzinfoDefault.GroupLevel <= 500 AndAlso m_SecPolicyZusatzinfoDefault.AllowWrite Then
            Return True
        Else
            Return False
        End If
    End Function

#Region "Event"

    Private Sub m_LoadRechnung_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_LoadRechnung.PropertyChanged
        Try
            ' Reacts only to the name "ProjektNr". A DBNull project is passed as "", which again
            ' finds no project, so the Bereich list is cleared.
            If e.PropertyName = "ProjektNr" Then
                Dim PNR As String = If(IsDBNull(CType(sender, DataRowView).Row("projektnr")), "", CType(sender, DataRowView).Row("projektnr"))
                LoadBereicheProjektstammdaten(PNR)
            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MainFunctionsViewModel), "Fehler beim PropertyChanged" + vbNewLine + ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Private Function"
    ''' <summary>
    ''' Checks in a fixed order and stops at the first failure with one message: number, duplicates
    ''' for a new invoice or copy, invoice date, Vorbuchnr, Rechnungstext, Valutadatum, Satzart for
    ''' a Baurechnung, then additional info errors. Any exception is shown and yields False.
    ''' </summary>
    Private Function ValidateRechnung(tRechnung As DataRowView) As Boolean
        Try

            If Not IsDBNull(tRechnung("Rechnungsnr")) AndAlso tRechnung("Rechnungsnr") <> String.Empty Then
                ' A duplicate is another top-level invoice (ispos null) with the same number for
                ' the same company in the calendar year of Rechnungsdatum, matched by company name
                ' when filled, else FirmenID. Number 100 from one company in 2020 and 2021 passes;
                ' twice in 2021 is refused.
                If m_Status = RechnungList.ModeEnumRechnung.Neu Or m_Copy = True Then

                    Dim sql As String = ""
                    Dim tRech As DataTable
                    If Not IsDBNull(tRechnung("FirmenID")) OrElse Not IsDBNull(tRechnung("Firmenname")) Then


                        ' Converted before its own check below; an empty date throws here and ends
                        ' in the catch with False.
                        Dim Rechnungsdatum As Date = CDate(tRechnung("Rechnungsdatum"))

                        If Not IsDBNull(tRechnung("Firmenname")) AndAlso tRechnung("firmenname") <> String.Empty Then
                            sql = "select * from t_rv_rechnungen where rechnungsnr='" & tRechnung("Rechnungsnr").ToString.Replace("'", "''") & "' and firmenname='" & tRechnung("firmenname").ToString.Replace("'", "''") & "'" & vbNewLine
                            sql &= "and year(rechnungsdatum) = '" & Rechnungsdatum.Year & "'"
                        Else

                            sql = "select * from t_rv_rechnungen where rechnungsnr='" & tRechnung("Rechnungsnr").ToString.Replace("'", "''") & "' and firmenid=" & tRechnung("FirmenID") & vbNewLine

                            sql &= "and year(rechnungsdatum) = '" & Rechnungsdatum.Year & "'"
                        End If


                        sql &= "and ispos is null" + vbNewLine
                        tRech = m_ds.RunQuery(sql)

                        If tRech.Rows.Count > 0 Then
                            MsgBox("Es ist bereits eine Rechnungsnummer zu dieser Firma für das Rechnungsjahr vorhanden" & vbNewLine & "Rechnung wurde nicht gespeichert", vbInformation, "Rechnungsverwaltung")
                            Return False
                        End If
                    End If

                    ' "0" skips the lookup; any other Vorbuchnr already on record needs the user's
                    ' Yes to continue.
                    If tRechnung("vorbuchnr").ToString = "0" Then

                    Else
                        sql = "Select * from t_rv_rechnungen where vorbuchnr='" & tRechnung("vorbuchnr").ToString.Replace("'", "''") & "'"
                        sql &= "and ispos is null" + vbNewLine
                        tRech = m_ds.RunQuery(sql)

                        If tRech.Rows.Count > 0 Then
                            If MsgBox("Die Vorbuchnummer ist bereits vorhanden" & vbNewLine & "Wollen Sie trotzdem speichern?", vbYesNo Or vbQuestion, "Rechnungsverwaltung") = vbYes Then

                            Else
                                Return False
                            End If
                        End If
                    End If

                End If
            Else
                MsgBox("Rechnungsnummer muss ausgefüllt werden.", vbInformation, "Rechnungsverwaltung")
                Return False
            End If
            If IsDate(tRechnung("Rechnungsdatum")) Then

            Else
                MsgBox("Rechnungsdatum muss ausgewählt werden.", vbInformation, "Rechnungsverwaltung")
                Return False

            End If
            If Not IsDBNull(tRechnung("Vorbuchnr")) AndAlso tRechnung("Vorbuchnr") <> String.Empty Then
            Else
                MsgBox("Vorbuchnummer muss ausgefüllt werden.", vbInformation, "Rechnungsverwaltung")
                Return False
            End If
            If Not IsDBNull(tRechnung("Rechnungstext")) AndAlso tRechnung("Rechnungstext") <> String.Empty Then
            Else
                MsgBox("Rechnungstext muss aufgefüllt werden", vbInformation, "Rechnungsverwaltung")
                Return False
            End If
            If IsDate(tRechnung("Valutadatum")) Then
            Else
                MsgBox("Fälligkeitsdatum muss ausgewählt werden.", vbInformation, "Rechnungsverwaltung")
                Return False
            End If

            ' -1 is the blank Satzart entry, so choosing it counts as no Satzart.
            If tRechnung("Rechnungstyp") = EnumRechnungstyp.Baurechnung Then
                'Bei Baurechnung muss Satzart ausgewählt sein
                If IsNumeric(tRechnung("SatzartId")) AndAlso tRechnung("SatzartId") <> -1 Then

                Else
                    MsgBox("Bei Baurechnung muss die Satzart ausgewählt werden.", vbInformation, "Rechnungsverwaltung")
                    Return False
                End If
            End If

            ' These errors come from ZusatzInfoChanged.
            If Zustatzinfos.Table.HasErrors = True Then
                MsgBox("Bitte füllen Sie die Spalte Information aus." & vbNewLine & "Keine Speicherung möglich!", vbInformation, "Rechnungsverwaltung")
                Return False
            End If
            Return True
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MainFunctionsViewModel), "Fehler bei der Validierung der Daten " + vbNewLine + ex.Message, ex)
        End Try
        ' Reached only after an exception.
        Return False
    End Function

    ''' <summary>
    ''' Puts a row at position 0 with -1 in the value column and "" in the display column; when both
    ''' name the same column the second write wins and the value is "". A failure, for instance a
    ''' column that cannot take either value, is logged and the list is bound without the blank row.
    ''' </summary>
    Private Sub InsertLeerzeileToDatatable(ByRef dt As DataTable, SpaltennameValue As String, SpaltennameDisplay As String)
        Try
            'Leerzeile einfügen
            Dim tRow As DataRow = dt.NewRow
            tRow(SpaltennameValue) = -1
            tRow(SpaltennameDisplay) = ""
            dt.Rows.InsertAt(tRow, 0)
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler beim Hinzufügen der Leerzeile", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only for a new invoice with a defaults level of 500 or below. An empty table is filled
    ''' without asking; otherwise the user must confirm. On Yes, rows are removed outright (not
    ''' marked deleted) and replaced by copies of the type's defaults, Info and Sort only; a null
    ''' defaults table changes nothing. On No, m_AllowUpdate becomes False and the setter reverts
    ''' the type.
    ''' </summary>
    Private Sub UpdateZusatzInfoByRechnungsType()
        Try

            If Not m_Status = RechnungList.ModeEnumRechnung.Neu Then
                Return
            End If

            If m_SecPolicyZusatzinfoDefault.GroupLevel > 500 Then
                Return
            End If


            If (Zustatzinfos.Table.Rows.Count = 0) OrElse MsgBox("Die Zusatzinformationen werden zurückgesetzt!" & vbNewLine & "Möchten Sie fortfahren?", vbYesNo Or vbQuestion, "Rechnungsverwaltung") = vbYes Then

                ' With no type selected this throws; the error is logged and the rows stay as they
                ' were.
                Dim dt As DataTable = DBLayer.GetRechnungZusatzinfoDefault(m_ds, SelectedRechnungstyp("AutoID"))

                If dt Is Nothing Then
                    Return
                End If

                Zustatzinfos.Table.Rows.Clear()

                For Each row As DataRow In dt.Rows

                    Dim newrow As DataRow = Zustatzinfos.Table.NewRow
                    newrow("Info") = row("Info")
                    newrow("Sort") = row("Sort")
                    Zustatzinfos.Table.Rows.Add(newrow)
                Next
            Else
                m_AllowUpdate = False
                Return
            End If
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(MainFunctions), "Fehler beim Standard Zusatzinfos anlegen!", ex)
        End Try
    End Sub

#End Region



End Class
