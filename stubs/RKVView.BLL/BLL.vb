' Stand-ins for the host's business layer (namespace ISH.BLL). FMCommon, the query helpers and the
' saved list views do their work on the host tables; the selection dialogs (FAuswahl,
' PersonSelector) are small WinForms dialogs; documents and energy management are plain.
Imports System.Globalization
Imports ISH.XMLStructure

Namespace ISH.BLL
    Public Class FMCommon
        Public Shared Function GetMaxAutoIDFromTable(ds As ISHDataSource, table As String, column As String) As Integer
            Return CInt(ds.GetFirstRow("select max(" & column & ") from " & table)(0))
        End Function

        ''' <summary>Puts a first row with the value -1 and the given display text.</summary>
        Public Shared Sub InsertLeerzeileToDatatable(dt As DataTable, valueColumn As String, displayColumn As String, text As String)
            Dim dr As DataRow = dt.NewRow
            dr(valueColumn) = -1
            dr(displayColumn) = text
            dt.Rows.InsertAt(dr, 0)
        End Sub

        ''' <summary>A date stored as yyyyMMdd text, or a date itself.</summary>
        Public Shared Function FromX8Date(value As Object) As Date
            If TypeOf value Is Date Then Return CDate(value).Date
            Return Date.ParseExact(value.ToString.Substring(0, 8), "yyyyMMdd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A time stored as yyyyMMddHHmmss text, or a date itself.</summary>
        Public Shared Function FromX14Date(value As Object) As Date
            If TypeOf value Is Date Then Return CDate(value)
            Return Date.ParseExact(value.ToString.Substring(0, 14), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        End Function

        Public Shared Sub AddTextboxColumnToDG(dg As DataGridView, name As String, header As String, dataPropertyName As String,
                                               fillWeight As Integer, width As Integer, autoSizeMode As DataGridViewAutoSizeColumnsMode,
                                               [readOnly] As Boolean, visible As Boolean, format As String,
                                               alignment As DataGridViewContentAlignment, cellStyle As DataGridViewCellStyle)
            Dim col As New DataGridViewTextBoxColumn With {.Name = name, .HeaderText = header, .DataPropertyName = dataPropertyName,
                .FillWeight = fillWeight, .Width = width, .AutoSizeMode = CType(CInt(autoSizeMode), DataGridViewAutoSizeColumnMode),
                .ReadOnly = [readOnly], .Visible = visible}
            If cellStyle IsNot Nothing Then col.DefaultCellStyle = cellStyle
            col.DefaultCellStyle.Format = format
            col.DefaultCellStyle.Alignment = alignment
            dg.Columns.Add(col)
        End Sub

        Public Shared Sub AddDeleteColumnToDG(dg As DataGridView)
            dg.Columns.Add(New DataGridViewButtonColumn With {.Name = "colDelete", .HeaderText = "", .Text = "X",
                .UseColumnTextForButtonValue = True, .Width = 30})
        End Sub
    End Class

    Public Class FMFirmen
        Public Shared Function GetAlleFirmen(ds As ISHDataSource, nurAktive As Boolean, mitLeerzeile As Boolean) As DataTable
            Dim sql As String = "select *, AutoId as FirmenID from T_FIRMENVERWALTUNG"
            If nurAktive Then sql &= " where isnull(Geloescht, 0) = 0"
            Dim dt As DataTable = ds.RunQuery(sql & " order by Firma")
            If mitLeerzeile Then FMCommon.InsertLeerzeileToDatatable(dt, "FirmenID", "Firma", "")
            Return dt
        End Function
    End Class

    Public Class FMObjektLayer
        Private Const Objekte As String = "select o.LIEGID + '-' + o.OBJID as RKVID, l.Wirtschaftskoerper, l.Wirtschaftskoerper + ' / ' + o.BEZ as namegesamt from T_OBJEKT o inner join T_LIEGENSCHAFT l on l.LIEGID = o.LIEGID"
        Private Const Liegenschaften As String = "select LIEGID as RKVID, Wirtschaftskoerper, Wirtschaftskoerper as namegesamt from T_LIEGENSCHAFT"

        Public Shared Function GetAlleObjekteMitLiegenschaften(ds As ISHDataSource, mitLiegenschaften As Boolean, sort As String) As DataTable
            Return ds.RunQuery("select * from (" & Objekte & If(mitLiegenschaften, " union all " & Liegenschaften, "") & ") x order by " & sort)
        End Function

        Public Shared Function GetAlleObjekteMitLiegenschaftenMitAllenObjekten(ds As ISHDataSource, mitLiegenschaften As Boolean) As DataTable
            Return GetAlleObjekteMitLiegenschaften(ds, mitLiegenschaften, "namegesamt")
        End Function
    End Class

    Public Class FMLiegenschaftsLayer
        Public Shared Function GetAlleLiegenschaften(ds As ISHDataSource, sort As String) As DataTable
            Return ds.RunQuery("select *, Wirtschaftskoerper + ' (' + LIEGID + ')' as wirtMitLiegID from T_LIEGENSCHAFT order by " & sort)
        End Function
    End Class

    Public Class FMAuftragsverwaltung
        Public Shared Function GetAuftragAndPositionsForSelection(ds As ISHDataSource) As DataTable
            Return ds.RunQuery("select a.*, isnull(p.Auftragsnummer + '.', '') + a.Auftragsnummer as sort from ATV_AUFTRAG a left join ATV_AUFTRAG p on p.ID = a.ParentID order by sort")
        End Function
    End Class

    Public Class FMDocuments
        Public Shared Sub CreateCategory(ds As ISHDataSource, categoryId As Integer, providedName As String, name As String, providedName2 As String)
        End Sub

        Public Shared Sub CreateWord(ds As ISHDataSource, categoryId As Integer, wordId As Integer, name As String)
        End Sub
    End Class

    ''' <summary>Saved list views: one value per plug-in, list, user, column header and key in T_LISTENANSICHT.</summary>
    Public Class FMWPFLayer
        Private Const Ansicht As String = " from T_LISTENANSICHT where PlugIn = @plugIn and Liste = @liste and UserID = @userId"

        Private Shared Function Parameters(ds As ISHDataSource, plugIn As String, liste As String, userId As Integer, ParamArray more As Object()) As Common.DbParameter()
            Dim list As New List(Of Common.DbParameter) From {ds.GetNewParameter("plugIn", plugIn), ds.GetNewParameter("liste", liste), ds.GetNewParameter("userId", userId)}
            For i As Integer = 0 To more.Length - 1 Step 2
                list.Add(ds.GetNewParameter(CStr(more(i)), more(i + 1)))
            Next
            Return list.ToArray
        End Function

        Public Shared Sub SaveListenansicht(ds As ISHDataSource, plugIn As String, liste As String, userId As Integer, column As String, key As String, value As Object)
            ds.ExcecuteNonQuery("delete" & Ansicht & " and Spalte = @spalte and Schluessel = @schluessel",
                                Parameters(ds, plugIn, liste, userId, "spalte", column, "schluessel", key))
            ds.ExcecuteNonQuery("insert into T_LISTENANSICHT (PlugIn, Liste, UserID, Spalte, Schluessel, Wert) values (@plugIn, @liste, @userId, @spalte, @schluessel, @wert)",
                                Parameters(ds, plugIn, liste, userId, "spalte", column, "schluessel", key, "wert", Convert.ToString(value, CultureInfo.InvariantCulture)))
        End Sub

        ''' <summary>
        ''' Sets Width and DisplayIndex of each column whose header has stored values, now and again
        ''' when the grid generates its columns, each time as last saved.
        ''' </summary>
        Public Shared Sub ApplyListenansicht(ds As ISHDataSource, plugIn As String, liste As String, userId As Integer, dg As System.Windows.Controls.DataGrid)
            Dim apply As Action =
                Sub()
                    Dim stored As DataTable = ds.RunQuery("select Spalte, Schluessel, Wert" & Ansicht, Parameters(ds, plugIn, liste, userId))
                    ' Widths first, then the positions in ascending order, so that each move keeps the earlier ones.
                    For Each row As DataRow In stored.Rows.Cast(Of DataRow).OrderBy(Function(r) If(r("Schluessel").ToString = "Index", Double.Parse(r("Wert").ToString, CultureInfo.InvariantCulture), -1.0))
                        Dim col As System.Windows.Controls.DataGridColumn = dg.Columns.FirstOrDefault(Function(c) String.Equals(TryCast(c.Header, String), row("Spalte").ToString))
                        If col Is Nothing Then Continue For
                        Dim wert As Double = Double.Parse(row("Wert").ToString, CultureInfo.InvariantCulture)
                        If row("Schluessel").ToString = "Width" Then
                            col.Width = New System.Windows.Controls.DataGridLength(wert)
                        ElseIf row("Schluessel").ToString = "Index" AndAlso wert < dg.Columns.Count Then
                            col.DisplayIndex = CInt(wert)
                        End If
                    Next
                End Sub
            apply()
            AddHandler dg.AutoGeneratedColumns, Sub(sender, e) apply()
        End Sub
    End Class

    Public Class FMEnergiemanagement
        Public Shared Function GetBezugsgroesseByAutoid(ds As ISHDataSource, typ As Integer, autoid As Object, period As Date) As Double
            Return 0
        End Function
    End Class

    Public Class dtSpalten
        Inherits List(Of DataGridViewColumn)

        Public Sub AddNeueSpalte(name As String, header As String, dataPropertyName As String, width As Integer, autoSizeMode As DataGridViewAutoSizeColumnMode)
            Add(New DataGridViewTextBoxColumn With {.Name = name, .HeaderText = header, .DataPropertyName = dataPropertyName, .Width = width, .AutoSizeMode = autoSizeMode})
        End Sub
    End Class

    ''' <summary>
    ''' The host's selection dialog: a grid over the table handed in with the given columns. OK sets
    ''' AuswahlID to the chosen row's id column; with ShowButtonZuweisungEntfernen a third button
    ''' closes with Ignore. An AuswahlID set before it opens preselects that row.
    ''' </summary>
    Public Class FAuswahl
        Inherits Form

        Private ReadOnly m_Grid As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False, .ReadOnly = True, .MultiSelect = False,
            .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False}
        Private ReadOnly m_Entfernen As New Button With {.Text = "Zuweisung entfernen", .AutoSize = True, .DialogResult = DialogResult.Ignore, .Visible = False}
        Private ReadOnly m_IdColumn As String

        Public Property AuswahlID As String = ""

        Public Property ShowButtonZuweisungEntfernen As Boolean

        Public Sub New(ds As ISHDataSource, title As String, icon As Bitmap, name As String, dt As DataTable, spalten As dtSpalten, idColumn As String)
            Text = title
            Me.Name = name
            Size = New Size(640, 420)
            m_IdColumn = idColumn
            m_Grid.Columns.AddRange(spalten.ToArray)
            m_Grid.DataSource = dt
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim abbrechen As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel}
            AddHandler ok.Click, Sub() If m_Grid.CurrentRow IsNot Nothing Then AuswahlID = CType(m_Grid.CurrentRow.DataBoundItem, DataRowView)(m_IdColumn).ToString
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
            buttons.Controls.AddRange({abbrechen, ok, m_Entfernen})
            Controls.Add(m_Grid)
            Controls.Add(buttons)
            AcceptButton = ok
            CancelButton = abbrechen
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            m_Entfernen.Visible = ShowButtonZuweisungEntfernen
            For Each row As DataGridViewRow In m_Grid.Rows
                If CType(row.DataBoundItem, DataRowView)(m_IdColumn).ToString = AuswahlID Then m_Grid.CurrentCell = row.Cells(0)
            Next
        End Sub
    End Class
End Namespace

Namespace ISH.BLL.Persons
    ''' <summary>
    ''' The host's person picker over T_FMS_PERSON (first employment): OK gives PNRs as the chosen
    ''' PNR followed by ";". The PNRs handed in preselect their first person.
    ''' </summary>
    Public Class PersonSelector
        Public Enum FormContent
            PNR_Single = 1
        End Enum
        Public Enum FormInitialState
            [Default] = 0
        End Enum
        Public Enum ExternalActions
            Standard = 2
        End Enum

        Private ReadOnly m_ds As ISHDataSource

        Public ReadOnly Property PNRs As String

        Public Sub New(pnrs As String, mode As Integer, ds As ISHDataSource, content As FormContent, initialState As FormInitialState, actions As ExternalActions, owner As Object)
            Me.PNRs = pnrs
            m_ds = ds
        End Sub

        Public Function ShowSelector(owner As Object) As DialogResult
            Dim spalten As New dtSpalten
            spalten.AddNeueSpalte("colPNR", "PNR", "PNR", 80, DataGridViewAutoSizeColumnMode.None)
            spalten.AddNeueSpalte("colNachname", "Nachname", "Nachname", 200, DataGridViewAutoSizeColumnMode.Fill)
            spalten.AddNeueSpalte("colVorname", "Vorname", "Vorname", 200, DataGridViewAutoSizeColumnMode.Fill)
            Dim dt As DataTable = m_ds.RunQuery("select PNR, Nachname, Vorname from T_FMS_PERSON where DVERNR = 1 order by Nachname, Vorname")
            Using frm As New FAuswahl(m_ds, "Personenauswahl", Nothing, "Personenauswahl", dt, spalten, "PNR") With {.AuswahlID = PNRs.Split(";"c)(0)}
                frm.StartPosition = FormStartPosition.CenterParent
                Dim result As DialogResult = frm.ShowDialog(TryCast(owner, IWin32Window))
                If result = DialogResult.OK Then _PNRs = frm.AuswahlID & ";"
                Return result
            End Using
        End Function
    End Class
End Namespace

Namespace ISH.BLL.LROOE
    ''' <summary>The host's document dialog: an empty form.</summary>
    Public Class FDoc
        Inherits Form

        Public Property DocServerPath As String
        Public Property DocServerVerifyPath As String
        Public Property DocServerTimeOut As Integer
        Public Property DocServerUse As Boolean
        Public Property ShowAddLink As Boolean
        Public Property ShowEntfernenColumn As Boolean

        Public Sub New(ds As ISHDataSource, pluginManager As PlugInLib.PlugInManager, categoryId As Integer, wordId As Integer, id As Object, allowWrite As Boolean, uploadPath As String)
        End Sub
    End Class

    Public Enum ReportWindowStyle
        Window
    End Enum

    Public Enum EnumReportAusgabe
        Bildschirm
    End Enum

    Public Class UpdateReportDataSetEventArgs
        Inherits EventArgs

        Public Property ReportName As String
        Public Property DataSetName As String
        Public Property Data As DataTable
        Public Property UpdatedData As DataTable
    End Class

    ''' <summary>The host's report viewer: it shows and prints nothing.</summary>
    Public Class FReports
        Public Enum FilterScope
            Rechnung
        End Enum

        Public Property Filter As FilterScope
        Public ReadOnly Property SQLParameters As New Dictionary(Of String, Object)
        Public Property SelectedReport As String
        Public Property SelectReportEnabled As Boolean

        Public Event UpdateReportDataSetEvent(sender As Object, e As UpdateReportDataSetEventArgs)

        Public Sub New(path As String, name As String, modulFilter As String(), connection As Common.DbConnection, user As String, application As String, style As ReportWindowStyle, ausgabe As EnumReportAusgabe)
        End Sub

        Public Sub Show()
        End Sub

        Public Sub RunReport()
        End Sub
    End Class
End Namespace

Namespace DatenExport
    ''' <summary>Writes the table as CSV to a file in the temp folder and logs its path.</summary>
    Public Class ExcelExport
        Private ReadOnly m_Table As DataTable

        Public Sub New(table As DataTable)
            m_Table = table
        End Sub

        Public Function ExportData() As String
            Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "Export_" & Guid.NewGuid.ToString("N") & ".csv")
            Dim lines As New List(Of String) From {String.Join(";", m_Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))}
            For Each row As DataRow In m_Table.Rows
                lines.Add(String.Join(";", row.ItemArray.Select(Function(v) v.ToString)))
            Next
            IO.File.WriteAllLines(path, lines)
            Console.Error.WriteLine("ExcelExport: " & path)
            Return path
        End Function
    End Class
End Namespace
